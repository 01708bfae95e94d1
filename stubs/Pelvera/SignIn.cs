// Stand-in for the maker's SharePoint library's sign-in helper (MsOnlineClaimsHelper): a plain sign-in (any credentials for a site the model holds). Saved profiles are Core.Utilities.CredentialProvider.
using System;
using System.Net;

namespace Pelvera.SharePoint.Core
{
    /// <summary>Signs a user in to Microsoft 365 for a site: its cookie container carries the sign-in cookie.</summary>
    public class MsOnlineClaimsHelper
    {
        public MsOnlineClaimsHelper(string url, string userName, string password)
        {
            CookieContainer = new CookieContainer();
            CookieContainer.Add(SPClaimsContext.SignInCookie(url, userName));
        }

        public CookieContainer CookieContainer { get; }
    }
}
