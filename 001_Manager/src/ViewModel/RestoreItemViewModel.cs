/*
 * Wraps a RestoreItem for display by copying its source and target values into bindable
 * properties; those values are read from the item only in the constructor. RefreshStatsCommand is
 * built on first read and, when run, loads the SharePoint web at Url through the current claims
 * context. It then writes a summary into StatsText. List and File sources are counted by looking
 * up the list whose id is UniqueId. Web sources are counted with an EnumeratorCountViewModel page
 * whose completion callback formats the totals.
 */
namespace Manager.ViewModel
{
    using Core.Extensions;
    using Core.Restore.Models;
    using Core.Utilities;
    using Core.ViewModel;
    using System;
    using System.Windows.Input;
    using Pelvera.SharePoint.Core;

    public sealed class RestoreItemViewModel : ViewModelBase<RestoreItem>
    {
        private string title;
        private string archiveName;
        private string archiveSourceUrl;
        private string restoreTargetUrl;
        private string profileName;
        private Guid uniqueId;
        private string url;
        private RestoreSourceType type;
        private string description;
        private SPWebInformation stats;
        private string statsText;
        private DateTime snapTime;
        private string snapDisplayName;
        private DateTime lastModifiedOn;
        private RelayCommand refreshStatsCommand;

        public RestoreItemViewModel(RestoreItem item)
            : base(item)
        {
            this.title = item.Source.ItemName;
            this.archiveName = item.Source.RepoName;
            this.archiveSourceUrl = item.Source.Url;
            this.restoreTargetUrl = item.Target.Url;
            // ProfileName is the target profile's name, except that a Federated authentication
            // mode replaces it with the literal "Federated".
            this.profileName = item.Target.Profile.Name;

            if (item.Target.Profile.AuthenticationMode == SPAuthenticationMode.Federated)
            {
                this.profileName = "Federated";
            }

            this.url = item.Source.Url;
            // List and File sources keep their type, so the refresh command counts their list;
            // any other source type is shown as Web.
            this.type = item.Source.Type == RestoreSourceType.List || item.Source.Type == RestoreSourceType.File ? item.Source.Type : RestoreSourceType.Web;
            this.snapTime = item.Source.SnapTime;
            // SnapDisplayName is computed once here, so setting SnapTime later does not refresh
            // it.
            this.snapDisplayName = item.Source.SnapTime.GetLocalDateString();

            // The target ID must parse as a Guid; otherwise UniqueId gets a fresh random Guid and
            // the raw ID is written to the error log with an empty Guid as the first argument.
            if (!Guid.TryParse(item.Target.ID, out this.uniqueId))
            {
                this.uniqueId = Guid.NewGuid();
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "RestoreItemViewModel", "Constructor", "Unable to parse the unique ID to Guid structure", item.Target.ID);
            }

            this.description = item.Source?.Description;
            this.lastModifiedOn = item.Source.LastModifiedOn;
        }

        public string Title
        {
            get { return this.title; }
            set { this.Set("Title", ref this.title, value); }
        }

        public string ArchiveName
        {
            get { return this.archiveName; }
            set { this.Set("ArchiveName", ref this.archiveName, value); }
        }

        public string ArchiveSourceUrl
        {
            get { return this.archiveSourceUrl; }
            set { this.Set("ArchiveSourceUrl", ref this.archiveSourceUrl, value); }
        }

        public string RestoreTargetUrl
        {
            get { return this.restoreTargetUrl; }
            set { this.Set("RestoreTargetUrl", ref this.restoreTargetUrl, value); }
        }

        public string ProfileName
        {
            get { return this.profileName; }
            set { this.Set("ProfileName", ref this.profileName, value); }
        }

        public Guid UniqueId
        {
            get { return this.uniqueId; }
            set { this.Set("UniqueId", ref this.uniqueId, value); }
        }

        public string Url
        {
            get { return this.url; }
            set { this.Set("Url", ref this.url, value); }
        }

        public RestoreSourceType Type
        {
            get { return this.type; }
            set { this.Set("Type", ref this.type, value); }
        }

        public string Description
        {
            get { return this.description; }
            set { this.Set("Description", ref this.description, value); }
        }

        public SPWebInformation Stats
        {
            get { return this.stats; }
            set { this.Set("Stats", ref this.stats, value); }
        }

        public string StatsText
        {
            get { return this.statsText; }
            set { this.Set("StatsText", ref this.statsText, value); }
        }

        public DateTime SnapTime
        {
            get { return this.snapTime; }
            set { this.Set("SnapTime", ref this.snapTime, value); }
        }

        public string SnapDisplayName
        {
            get { return this.snapDisplayName; }
            set { this.Set("SnapDisplayName", ref this.snapDisplayName, value); }
        }

        public DateTime LastModifiedOn
        {
            get { return this.lastModifiedOn; }
            set { this.Set("LastModifiedOn", ref this.lastModifiedOn, value); }
        }

        public ICommand RefreshStatsCommand
        {
            get
            {
                // The command is created on the first read of this property and cached, so every
                // later read returns the same instance.
                return this.refreshStatsCommand ?? (this.refreshStatsCommand = new RelayCommand(async (obj) =>
                {
                    // StatsText is set before any await so the view shows progress at once. If
                    // there is no current claims context, nothing else runs and this text stays in
                    // place.
                    this.StatsText = "Refreshing...";

                    try
                    {
                        var context = SPClaimsContext.CurrentContext;
                        if (context != null)
                        {
                            var web = await context.GetWebAsync(this.url);

                            // The web comes from the source Url, but the list lookup uses
                            // UniqueId, which was parsed from the target ID. A list holding 42
                            // items yields "42 Items".
                            if (this.type == RestoreSourceType.List || this.type == RestoreSourceType.File)
                            {
                                SPListCache list = await web.GetListByIdAsync(this.uniqueId);
                                this.StatsText = string.Format("{0} Items", list.ItemCount);
                            }
                            else if (this.type == RestoreSourceType.Web)
                            {
                                // BeginPage must run before ExecuteAsync because its page id is
                                // passed in ExecutionInfo. EndPage follows, and awaiting
                                // WhenAllCompleted keeps the command running until counting is
                                // done.
                                var webCounter = new EnumeratorCountViewModel();
                                var pageId = webCounter.BeginPage();

                                await webCounter.ExecuteAsync(new ExecutionInfo
                                {
                                    Web = web,
                                    PageId = pageId,
                                    OnWebCountCompleted = (stats) =>
                                    {
                                        // The callback runs with the totals; for example 3 webs,
                                        // 10 lists and 250 items give "3 Webs, 10 Lists, 250
                                        // Items".
                                        this.StatsText = string.Format("{0} Webs, {1} Lists, {2} Items"
                                                  , stats.WebCount, stats.ListCount, stats.ListItemCount);
                                    }
                                });

                                webCounter.EndPage();
                                await webCounter.WhenAllCompleted();
                            }


                        }
                    }
                    catch (Exception)
                    {
                        // Any exception from the context, web or list lookups or counting clears
                        // StatsText instead of leaving "Refreshing..." shown.
                        this.StatsText = string.Empty;
                    }
                }));
            }
        }
    }
}
