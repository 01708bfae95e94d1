// Stand-in for the maker's SharePoint library (Pelvera.SharePoint.Core): the enums its callers use, with the values they use.
namespace Pelvera.SharePoint.Core
{
    /// <summary>Sign-in modes; the credential dialog casts its drop-down index to this type, so the first values follow its items.</summary>
    public enum SPAuthenticationMode
    {
        CloudIdentity = 0, Cloud = 0, Office365 = 0, MsOnline = 0, M365 = 0, SAML_Login = 0,
        Federated = 1, Claims = 1, ClaimsBased = 1, ADFS = 1, WebLogin = 1,
        Windows = 2, Default = 2, AD_Authentication = 2, Basic = 2,
        OAuth = 3, OnlineJobTask = 3,
        Forms = 4, FormsBased = 4, Form_Based_Authentication = 4,
    }

    /// <summary>The archive's list details show the name (ToString), so each base type a list can have keeps one.</summary>
    public enum SPBaseType
    {
        GenericList = 0,
        DocumentLibrary = 1,
        Library = 1,
        DiscussionBoard = 3,
        Survey = 4,
        Issue = 5,
    }

    public enum SPListTemplateType
    {
        GenericList = 100,
        Announcements = 104,
        Events = 106,
        Tasks = 107,
        DiscussionBoard = 108,
        DiscussionForum = 108,
        XMLForm = 115,
        WebPageLibrary = 119,
        MicroFeed = 544,
    }

    public enum SPUserQueryResultStatus { Success = 0, Found = 0, NotFound = 1, Failed = 2 }

    /// <summary>How the library talks to the server: over REST (the form the archive files keep) or SOAP/client object model; callers use several names for each.</summary>
    public enum WebApiHandlerType
    {
        Rest = 0, AtmosphereRest = 0, ServerSideApi = 0,
        Soap = 1, SharePointClientObjectModel = 1, ClientSideApi = 1,
    }

    public enum SPPrincipalType
    {
        User = 1,
        SharePointGroup = 8,
        UnresolvedUser = 16,
    }

    /// <summary>Callers compare the number (above 2: later than SharePoint 2010), so every version keeps its place.</summary>
    public enum SPVersionFamily { SP2003, SharePoint2003 = SP2003, SP2007, SharePoint2007 = SP2007, SP2010, SP2013, SP2016, SP2019, ThreeSixtyFive }
}
