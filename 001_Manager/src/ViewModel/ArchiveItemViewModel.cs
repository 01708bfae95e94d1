/*
 * Wraps one archive source record for display. The constructor copies its title, URL, IDs,
 * description, modification time and item totals into bindable properties, derives a source kind
 * from the record's type string, and builds a counts line whose form depends on that kind. Two
 * commands are created on first access: one passes an item's URL to Process.Start, the other
 * reconnects through the source's stored profile and rewrites the counts line from live data. The
 * refresh reads the fields the constructor set (_archiveSource, _url, _type, _uniqueId), so it
 * depends on that state.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Net;
using System.Windows.Input;
using Core.Archive.Models;
using Core.ViewModel;
using Manager.Utilities;
using Pelvera.SharePoint.Core;

namespace Manager.ViewModel
{
    public sealed class ArchiveItemViewModel : ViewModelBase<ArchiveSource>
    {
        /// <summary>
        /// The model is kept so the refresh can reach its Profile and Url when building an
        /// authenticated context.
        /// </summary>
        private ArchiveSource _archiveSource;

        private string _siteId;
        private string _teamId;
        private string _title;
        private Guid _uniqueId;
        private string _url;
        private ArchiveSourceType _type;
        private string _description;
        private string _statsText;
        private bool _statsTextVisibility;
        private DateTime _lastModifiedOn;
        private SPWebInformation _stats;
        private RelayCommand _refreshStatsCommand;
        private RelayCommand _itemCommand;

        public ArchiveItemViewModel(ArchiveSource model)
            : base(model)
        {
            // The counts line starts visible and is hidden only for ListItems, Lists and Teams
            // archive jobs; the property setter raises no change notification, unlike the other
            // properties.
            StatsTextVisibility = true;
            _archiveSource = model;
            _title = model.Title;
            _url = model.Url;

            if (model.TypeOfArchive == ArchiveJobType.ListItems
                || model.TypeOfArchive == ArchiveJobType.Lists
                || model.TypeOfArchive == ArchiveJobType.Teams)
            {
                StatsTextVisibility = false;
            }

            // "Team" and "Channel" read model.Team.ID, so Team must be set for those types; "List"
            // maps to List, and any other string, including null, maps to Web. Library is never
            // chosen here, though the refresh handles it.
            if (model.Type == "Team")
            {
                _teamId = model.Team.ID;
                _type = ArchiveSourceType.Team;
            }
            else if (model.Type == "Channel")
            {
                _teamId = model.Team.ID;
                _type = ArchiveSourceType.Channel;
            }
            else
            {
                _type = (model.Type == "List") ? ArchiveSourceType.List : ArchiveSourceType.Web;
            }

            _siteId = model.SiteId;

            // An ID that is not a Guid is replaced by a new random Guid, and the raw ID is logged
            // as an error.
            if (!Guid.TryParse(model.ID, out _uniqueId))
            {
                _uniqueId = Guid.NewGuid();
                ErrorLogger.GetLogger().WriteError(Guid.Empty, nameof(ArchiveItemViewModel), "Constructor", "Unable to parse the unique ID to Guid structure", model.ID);
            }

            _description = model.Description;
            // The snapshot copies the three totals from model.Stats, which must be non-null.
            _stats = new SPWebInformation { WebCount = model.Stats.TotalWebs, ListCount = model.Stats.TotalLists, ListItemCount = model.Stats.TotalItems };

            // Only Web sources show all three totals: with 3 webs, 12 lists and 450 items the text
            // is "3 Webs, 12 Lists, 450 Items", while every other kind shows just "450 Items".
            if (_type == ArchiveSourceType.Web)
            {
                _statsText = $"{model.Stats.TotalWebs} Webs, {model.Stats.TotalLists} Lists, {model.Stats.TotalItems} Items";
            }
            else
            {
                _statsText = $"{_stats.ListItemCount} Items";
            }

            _lastModifiedOn = model.LastModifiedOn;
        }

        #region Public Properties

        public string SiteID
        {
            get
            {
                return _siteId;
            }

            set
            {
                _siteId = value;
                RaisePropertyChanged("SiteID");
            }
        }

        public string TeamID
        {
            get
            {
                return _teamId;
            }

            set
            {
                _teamId = value;
                RaisePropertyChanged("TeamID");
            }
        }

        public string Title
        {
            get
            {
                return _title;
            }

            set
            {
                _title = value;
                RaisePropertyChanged("Title");
            }
        }

        public Guid UniqueId
        {
            get
            {
                return _uniqueId;
            }

            set
            {
                _uniqueId = value;
                RaisePropertyChanged("UniqueId");
            }
        }

        public string Url
        {
            get
            {
                return _url;
            }

            set
            {
                _url = value;
                RaisePropertyChanged("Url");
            }
        }

        public ArchiveSourceType Type
        {
            get
            {
                return _type;
            }

            set
            {
                _type = value;
                RaisePropertyChanged("Type");
            }
        }

        public string Description
        {
            get
            {
                return _description;
            }

            set
            {
                _description = value;
                RaisePropertyChanged("Description");
            }
        }

        /// <summary>
        /// Replacing Stats does not rebuild StatsText; after construction the two are updated
        /// separately.
        /// </summary>
        public SPWebInformation Stats
        {
            get
            {
                return _stats;
            }

            set
            {
                _stats = value;
                RaisePropertyChanged("Stats");
            }
        }

        public string StatsText
        {
            get
            {
                return _statsText;
            }

            set
            {
                _statsText = value;
                RaisePropertyChanged("StatsText");
            }
        }

        public bool StatsTextVisibility
        {
            get
            {
                return _statsTextVisibility;
            }

            set
            {
                _statsTextVisibility = value;
            }
        }

        public DateTime LastModifiedOn
        {
            get
            {
                return _lastModifiedOn;
            }

            set
            {
                _lastModifiedOn = value;
                RaisePropertyChanged("LastModifiedOn");
            }
        }
        #endregion

        #region Commands Region

        /// <summary>
        /// Created once and then reused; the command parameter is ignored by RefreshStatsAsync.
        /// </summary>
        public ICommand RefreshStatsCommand
        {
            get
            {
                if (_refreshStatsCommand == null)
                {
                    _refreshStatsCommand = new RelayCommand(RefreshStatsAsync);
                }

                return _refreshStatsCommand;
            }
        }

        /// <summary>
        /// Acts on the command parameter, not on this instance, so the binding must pass an
        /// ArchiveItemViewModel. A null parameter, another type or a blank URL does nothing, and
        /// the URL is trimmed before Process.Start.
        /// </summary>
        public ICommand GoToSharePointItemCommand
        {
            get
            {
                if (_itemCommand == null)
                {
                    _itemCommand = new RelayCommand(a =>
                    {
                        if (a != null)
                        {
                            ArchiveItemViewModel item = a as ArchiveItemViewModel;
                            if (item != null && !string.IsNullOrWhiteSpace(item.Url))
                            {
                                Process.Start(item.Url.Trim());
                            }
                        }
                    });
                }

                return _itemCommand;
            }
        }
        #endregion

        #region Private Method

        /// <summary>
        /// Because it is async void, callers cannot await it. Any exception inside the try is only
        /// logged, so after a failure the text stays "Refreshing...".
        /// </summary>
        private async void RefreshStatsAsync(object obj)
        {
            StatsText = "Refreshing...";

            try
            {
                // A shared current context is reused when one exists; otherwise one is built from
                // the source's profile.
                SPClaimsContext claimsContext = SPClaimsContext.CurrentContext;
                ICredentials credentials = null;

                if (claimsContext == null)
                {
                    // With a named profile, stored credentials are fetched by that name and the
                    // branch follows the auth mode. Forms-based first turns them into a cookie,
                    // MsOnline builds cookies from the user name and password, and any other mode
                    // passes the credentials directly.
                    if (!string.IsNullOrWhiteSpace(_archiveSource.Profile.Name))
                    {
                        if (_archiveSource.Profile.AuthenticationMode == SPAuthenticationMode.FormsBased)
                        {
                            credentials = Core.Utilities.CredentialProvider.GetCredentials(_archiveSource.Profile.Name);
                            var cookie = SPClaimsContext.GetCookie(_archiveSource.Url, _archiveSource.Profile.AuthenticationMode, credentials);
                            CookieContainer cookieSaved = new CookieContainer();
                            cookieSaved.Add(cookie);

                            claimsContext = await SPClaimsContext.CreateContextAsync(_archiveSource.Url, _archiveSource.Profile.AuthenticationMode, cookieSaved);
                        }
                        else if (_archiveSource.Profile.AuthenticationMode == SPAuthenticationMode.MsOnline)
                        {
                            credentials = Core.Utilities.CredentialProvider.GetCredentials(_archiveSource.Profile.Name);
                            // The cast throws if the provider returns another ICredentials type;
                            // the outer catch logs it.
                            var nCredentials = (NetworkCredential)credentials;
                            var cookieContainer = new MsOnlineClaimsHelper(_archiveSource.Url, nCredentials.UserName, nCredentials.Password).CookieContainer;

                            claimsContext = await SPClaimsContext.CreateContextAsync(_archiveSource.Url, _archiveSource.Profile.AuthenticationMode, cookieContainer);
                        }
                        else
                        {
                            credentials = Core.Utilities.CredentialProvider.GetCredentials(_archiveSource.Profile.Name);

                            claimsContext = await SPClaimsContext.CreateContextAsync(_archiveSource.Url, _archiveSource.Profile.AuthenticationMode, credentials);
                        }
                    }
                    else
                    {
                        // Without a profile name, cookies from GetCookiesAsync are tried first. If
                        // that returns null, the context is created with credentials, which are
                        // still null on this path.
                        var container = await SPClaimsContext.GetCookiesAsync(_archiveSource.Url, true);

                        if (container != null)
                        {
                            claimsContext = await SPClaimsContext.CreateContextAsync(_archiveSource.Url, _archiveSource.Profile.AuthenticationMode, container);
                        }
                        else
                        {
                            claimsContext = await SPClaimsContext.CreateContextAsync(_archiveSource.Url, _archiveSource.Profile.AuthenticationMode, credentials);
                        }
                    }

                    // The reference to the credentials is dropped once the context exists.
                    credentials = null;
                }

                // The web is opened at _url, while the context was built against
                // _archiveSource.Url; the two are equal unless the Url property has been set since
                // construction.
                var web = await claimsContext.GetWebAsync(_url);

                // Lists and libraries are looked up by _uniqueId and show only the item count,
                // returning before the web counting.
                if (_type == ArchiveSourceType.List || _type == ArchiveSourceType.Library)
                {
                    var sList = await web.GetListByIdAsync(_uniqueId);
                    StatsText = $"{sList.ItemCount} Items";
                    return;
                }

                // Web totals come only through the callback. The calls run in order: BeginPage,
                // then ExecuteAsync with the id it returned, then EndPage, then WhenAllCompleted.
                // Team and Channel sources match neither branch, so their text stays
                // "Refreshing...".
                if (_type == ArchiveSourceType.Web)
                {
                    System.Action<SPWebInformation> taskWebCountCompleted = (stats) =>
                    {
                        StatsText = $"{stats.WebCount} Webs, {stats.ListCount} Lists, {stats.ListItemCount} Items";
                    };

                    var webStatistics = new EnumeratorCountViewModel();
                    var siteId = webStatistics.BeginPage();
                    await webStatistics.ExecuteAsync(new ExecutionInfo { Web = web, PageId = siteId, OnWebCountCompleted = taskWebCountCompleted });

                    webStatistics.EndPage();

                    await webStatistics.WhenAllCompleted();
                }
            }
            catch (Exception ex)
            {
                // Only the exception message is logged, as a warning.
                ErrorLogger.GetLogger().WriteWarning(Guid.Empty, nameof(RefreshStatsCommand), "TraverseAsync", ex.Message);
            }
        }

        /// <summary>
        /// Uses the same three-part format as the Web branch of the refresh.
        /// </summary>
        private void OnStatsChanged(SPWebInformation stats)
            => StatsText = $"{stats.WebCount} Webs, {stats.ListCount} Lists, {stats.ListItemCount} Items";

        #endregion
    }
}
