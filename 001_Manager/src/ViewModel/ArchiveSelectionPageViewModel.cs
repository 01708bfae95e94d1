/*
 * Gets the cloud sign-in contexts that an archive repository needs and passes the SharePoint one
 * on to the repository page view model. Both async methods do the same setup first. They build a
 * per-repository Settings folder for a token cache file, point ClientApplicationContext at the
 * main window, and create a client application from that cache path. GetTeamContextAsync chains a
 * Teams context into a SharePoint context and then calls ManipulateUi. GetM365ContextAsync only
 * stores an M365 context. Exceptions are logged and swallowed, so each method still finishes
 * normally on failure.
 */
using System;
using System.Threading.Tasks;
using System.Windows;
using Pelvera.SharePoint.Core;
using Pelvera.SharePoint.Core.OneDrive;
using Pelvera.SharePoint.Core.Teams;

namespace Manager.ViewModel
{
    public class ArchiveSelectionPageViewModel : Core.ViewModel.ViewModelBase
    {
        #region Private members
        private Pelvera.SharePoint.Core.Teams.TeamContext mTeamContext;
        private Pelvera.SharePoint.Core.SPClaimsContext mContext;
        private Pelvera.SharePoint.Core.OneDrive.M365Context mM365Context;

        public string _cacheFilePath;
        private bool mLoadingProgressBar;
        /// <summary>
        /// Stays null when the parameterless constructor is used. Both async methods read its Name
        /// to build the cache folder, so in that case they fail at that step and only log the
        /// error.
        /// </summary>
        private RepositoryPageViewModel mRepoViewModel;
        #endregion
        #region constructors
        public ArchiveSelectionPageViewModel()
        {
        }
        public ArchiveSelectionPageViewModel(RepositoryPageViewModel RepoViewModel) : this()
        {
            this.mRepoViewModel = RepoViewModel;
        }
        #endregion
        #region Commands
        /// <summary>
        /// GetLeftPart with Authority keeps only the scheme, host and port and drops the path,
        /// query and fragment. A double slash and the fixed suffix are then added, and the result
        /// is returned as a one-element scope array. A relative or malformed sitePath makes the Uri
        /// constructor throw, and the caller's catch logs that.
        /// </summary>
        internal string[] CalculateHubSitePath(string sitePath)
        {
            Uri uri = new Uri(sitePath);

            string sitesUrl = $"{uri.GetLeftPart(UriPartial.Authority)}//allsites.fullcontrol";
            return new string[] { sitesUrl };
        }

        internal async Task GetTeamContextAsync()
        {
            try
            {
                this.LoadingProgressBar = true;
                
                string cacheFolderPath = System.IO.Path.Combine(Core.Product.CommonArchiveRepositoryFolderPath, this.RepoViewModel.Name, "Settings");
                if (!System.IO.Directory.Exists(cacheFolderPath))
                {
                    System.IO.Directory.CreateDirectory(cacheFolderPath);
                }

                // Stored in the field, so CacheFilePath reports the Teams cache location after
                // this call.
                _cacheFilePath = System.IO.Path.Combine(cacheFolderPath, "Team_57AC30D4-242A-4407-A462-BCFB176783B2.bin3");

                // Set before Create so the client application built next uses the main window as
                // its parent. The as-cast yields null if the main window is of another type.
                ClientApplicationContext.ParentWindowXaml = Application.Current.MainWindow as MainWindow;

                ClientApplicationContext clientApplication = ClientApplicationContext.Create("00000000-0000-0000-0000-000000000000", _cacheFilePath);

                // The Teams context has to be created first, because its RootSiteUrl gives both
                // the site and the scopes for the SharePoint context. If a later step throws, this
                // field keeps the new value.
                this.mTeamContext = await clientApplication.CreateTeamContextAsync(Core.Product.TeamScopes);

                string[] scopes = CalculateHubSitePath(this.mTeamContext.RootSiteUrl);

                this.mContext = await clientApplication.CreateSharePointContextAsync(this.mTeamContext.RootSiteUrl, scopes);

                // The repository view model receives the SharePoint context before ManipulateUi runs,
                // which uses it.
                this.mRepoViewModel.Context = this.mContext;

                this.mRepoViewModel.ManipulateUi();
            }
            catch (Exception ex) { ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchiveSelectionPageViewModel", "btnNewTeamsArchiveRepo_Click", new string[] { ex.Message }); }
        }
        /// <summary>
        /// Unlike GetTeamContextAsync, the caller supplies the cache file name and the scopes. The
        /// result is stored only in M365Context and is not passed to the repository model.
        /// </summary>
        internal async Task GetM365ContextAsync(string fileName, string[] scopes, bool isOneDrive = false)
        {
            try
            {
                this.LoadingProgressBar = true;

                string cacheFolderPath = System.IO.Path.Combine(Core.Product.CommonArchiveRepositoryFolderPath, this.RepoViewModel.Name, "Settings");
                if (!System.IO.Directory.Exists(cacheFolderPath))
                {
                    System.IO.Directory.CreateDirectory(cacheFolderPath);
                }

                // This local hides the _cacheFilePath field, so CacheFilePath keeps whatever value
                // it had before this call.
                var _cacheFilePath = System.IO.Path.Combine(cacheFolderPath, fileName);

                ClientApplicationContext.ParentWindowXaml = Application.Current.MainWindow as MainWindow;

                ClientApplicationContext clientApplication = ClientApplicationContext.Create("00000000-0000-0000-0000-000000000000", _cacheFilePath);

                this.mM365Context = await clientApplication.CreateM365ContextAsync(scopes, isOneDrive);
            }
            catch (Exception ex) { ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchiveSelectionPageViewModel", nameof(GetM365ContextAsync), new string[] { ex.Message }); }
        }
        #endregion
        #region Publics
        public RepositoryPageViewModel RepoViewModel  { get { return this.mRepoViewModel; } }
        /// <summary>
        /// Gets the Microsoft Teams context used to access the archive repository container as well as to create a Microsoft Team.
        /// </summary>
        public TeamContext TeamContext { get { return this.mTeamContext; } set => this.mTeamContext = value; }
        /// <summary>
        /// Gets the SharePoint cilent context used to access the archive repository container as well as to create new repository.
        /// </summary>
        public SPClaimsContext SPClaimsContext { get { return this.mContext; } set => this.mContext = value; }
        /// <summary>
        /// Gets the M365 context used to access the archive repository container as well as to create a Microsoft Team.
        /// </summary>
        public M365Context M365Context { get { return this.mM365Context; } set => this.mM365Context = value; }
        /// <summary>
        /// Gets the cache file path.
        /// </summary>
        public string CacheFilePath { get { return this._cacheFilePath; } set => this._cacheFilePath = value; }
        /// <summary>
        /// Gets or sets a flag indicating whether the loading progress indicator should be displayed.
        /// </summary>
        public bool LoadingProgressBar
        {
            get { return this.mLoadingProgressBar; }
            set
            {
                this.mLoadingProgressBar = value;
                OnPropertyChanged(nameof(LoadingProgressBar));
            }
        }
        #endregion
    }
}
