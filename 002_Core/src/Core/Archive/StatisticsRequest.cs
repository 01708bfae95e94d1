/*
 * Bundles what a statistics lookup needs about one archive source: the claims context, the
 * source's GUID, its URLs and object type, and for Teams sources also the team context and channel
 * ID. Instances come only from the two Create overloads. Every property has a private setter, so
 * values stay fixed once built.
 */
namespace Core.Archive
{
    /// <summary>
    /// StatisticsRequest
    /// </summary>
    public class StatisticsRequest
    {
        /// <summary>
        /// Non-team form: ChannelID and TeamContext are left null.
        /// </summary>
        private StatisticsRequest(Pelvera.SharePoint.Core.SPClaimsContext c, Models.ArchiveSource d)
        {
            Context = c;
            // new Guid(string) throws if the ID is null or not in a GUID format, so Create fails
            // instead of returning a half-filled request.
            ID = new System.Guid(d.ID);
            SourceUrl = d.Url;
            SourceWebUrl = d.WebUrl;
            SharePointObjectType = d.Type;
        }

        private StatisticsRequest(Pelvera.SharePoint.Core.SPClaimsContext c, Pelvera.SharePoint.Core.Teams.TeamContext d, Models.ArchiveSource e)
        {
            TeamContext = d;
            Context = c;
            // Here ID comes from the team's ID, not the source's own ID. Both e.Team and
            // e.Team.Channel must be non-null.
            ID = new System.Guid(e.Team.ID);
            ChannelID = e.Team.Channel.ID;
            SourceUrl = e.Url;
            SourceWebUrl = e.WebUrl;
            SharePointObjectType = e.Type;
        }

        /// <summary>
        /// Create
        /// </summary>
        public static StatisticsRequest Create(Pelvera.SharePoint.Core.SPClaimsContext context, Models.ArchiveSource source)
        {
            return new StatisticsRequest(context, source);
        }

        public static StatisticsRequest Create(Pelvera.SharePoint.Core.SPClaimsContext context, Pelvera.SharePoint.Core.Teams.TeamContext teamContext, Models.ArchiveSource source)
        {
            return new StatisticsRequest(context, teamContext, source);
        }

        public string ChannelID
        {
            get;
            private set;
        }

        public System.Guid ID
        {
            get;
            private set;
        }

        public string SourceUrl
        {
            get;
            private set;
        }

        public string SourceWebUrl
        {
            get;
            private set;
        }

        public string SharePointObjectType
        {
            get;
            private set;
        }

        public Pelvera.SharePoint.Core.SPClaimsContext Context
        {
            get;
            private set;
        }

        public Pelvera.SharePoint.Core.Teams.TeamContext TeamContext
        {
            get;
            private set;
        }

    }
}
