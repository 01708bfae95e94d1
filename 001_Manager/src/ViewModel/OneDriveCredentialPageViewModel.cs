/*
 * Drives a dialog in which the user picks a SharePoint site URL, an authentication method and a
 * credential profile, then connects and hands the resulting SPClaimsContext to the page that
 * opened it. LoadProfiles, LoadRecentSiteUrl and LoadConnectedSites fill the lists the view binds
 * to. ConnectToSource is the entry point for a connect attempt. It calls
 * ConnectToSourceSharePoint, which validates the page and prepares either a cookie container or
 * network credentials in shared fields, then builds the context from those fields. After the site
 * version, administrator rights and evaluation limits are checked, the context goes to
 * RepoViewModel or ItemsToRestoreViewModel and CloseWindow is raised. Every failure path
 * re-enables the Connect button and shows ErrorText instead of throwing.
 */
using Core;
using Core.Archive;
using Core.Archive.Models;
using Core.Settings;
using Core.Utilities;
using Core.ViewModel;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Net;
using System.Security;
using System.Threading;
using System.Threading.Tasks;
using Pelvera.SharePoint.Core;
namespace Manager.ViewModel
{
    public class OneDriveCredentialPageViewModel : ViewModelBase
    {
        /// <summary>
        /// Working list that LoadProfiles rebuilds; LoadProfiles then assigns this same instance to
        /// ProfileCollection, so both fields refer to one collection afterwards and a change
        /// through either shows in the other.
        /// </summary>
        private ObservableCollection<string> _profiles = new ObservableCollection<string>();
        private ObservableCollection<ConnectedSitesStats> _conectedSites = new ObservableCollection<ConnectedSitesStats>();
        private ObservableCollection<string> _siteUrlCollection = new ObservableCollection<string>();
        private ObservableCollection<string> _profileCollection = new ObservableCollection<string>();
        private RelayCommand _btnCancelClickCommand;
        /// <summary>
        /// Starts true; ConnectToSource sets it false for the length of an attempt, and each of its
        /// failure paths sets it back to true.
        /// </summary>
        private bool _isConnectEnabled = true;
        private bool _loadingProgressBar;
        private string _siteUrlText = string.Empty;
        /// <summary>
        /// Set only by ConnectToSource and cleared to null at the start of every attempt, so a
        /// failed attempt never leaves the previous site's context behind.
        /// </summary>
        private SPClaimsContext _context;
        /// <summary>
        /// Filled by ConnectToSourceSharePoint for the cookie-based methods and reset to null on
        /// each attempt; ConnectToSource builds the context from it only when it is non-null and
        /// AuthenticationSelectedIndex is not 0.
        /// </summary>
        private CookieContainer _cookies;
        /// <summary>
        /// Set by ConnectToSourceSharePoint for the Forms and AD branches only; in the other
        /// branches it stays null, which is what ConnectToSource passes when it does not use
        /// cookies.
        /// </summary>
        private System.Net.ICredentials _netCredentials;
        private int _AuthenticationSelectedIndex;
        private bool _errorVisibility;
        private string _profileText;
        private string _userName = string.Empty;
        private string _userPassword = string.Empty;
        private string _passwordBoxText = string.Empty;
        private string _authText = string.Empty;
        /// <summary>
        /// Initial message; ConnectToSource's failure branch puts in its longer multi-reason
        /// message only when ErrorText is empty, so this text or a validation message otherwise
        /// stays.
        /// </summary>
        private string _errorText = "Unable to connect to the site";
        /// <summary>
        /// Marker that UserCredentials compares case-insensitively to tell a password taken from a
        /// stored profile from one the user typed.
        /// </summary>
        private string _passwordBoxTag = "STORED_PROFILE_PASSWORD";
        private bool _isDialogEnabled = true;
        private bool _closeWindow;
        /// <summary>
        /// Default only; ConnectToSourceSharePoint overwrites it from AuthenticationSelectedIndex
        /// on every attempt.
        /// </summary>
        private SPAuthenticationMode _authMode = SPAuthenticationMode.SAML_Login;
        /// <summary>
        /// Replaced wholesale by LoadRecentSiteUrl; AddToRecentUrl creates an empty one when it is
        /// null, so adding works even if loading never ran.
        /// </summary>
        internal RecentSiteUrl _recentSiteUrl = new RecentSiteUrl();
        private bool _dialogResult;
        private bool _showRecentlyConnectedSites;
        private bool _isSiteUrlFocused;
        private bool _isAuthenticationFocused;
        private bool _isUserNameFocused;
        private bool _isPasswordFocused;
        private ItemsToRestoreViewModel _itemsToRestoreViewModel;
        private RepositoryPageViewModel _repoViewModel;
        private RestoreItemsPageViewModel _restoreItemsViewModel;
        /// <summary>
        /// Holds the settings of every archive repository and is loaded on first use through
        /// AllRepoSetings, so only connect attempts that reach the evaluation check pay for the
        /// enumeration.
        /// </summary>
        private AsyncLazy<List<ArchiveSettings>> _allRepoSettings;

        public OneDriveCredentialPageViewModel()
        {
            // PublicationOnly lets concurrent first calls each start the enumeration while only
            // one result is kept, rather than blocking callers on a lock.
            _allRepoSettings = new AsyncLazy<List<ArchiveSettings>>(() => GetAllRepoArchiveSettings(), LazyThreadSafetyMode.PublicationOnly);
        }

        /// <summary>
        /// Copies RepoViewModel once at construction; assigning a different RepoViewModel on the
        /// selection page later does not update this instance unless the RepoViewModel setter is
        /// used.
        /// </summary>
        public OneDriveCredentialPageViewModel(ArchiveSelectionPageViewModel archiveSelectionPageViewModel) : this()
        {
            _archiveSelectionPageViewModel = archiveSelectionPageViewModel;
            _repoViewModel = archiveSelectionPageViewModel.RepoViewModel;
        }

        /// <summary>
        /// Walks every archive repository and collects its ArchiveSettings. Because the exception
        /// is caught and logged, a failure part-way returns the entries gathered so far, and a
        /// failure before the first callback returns an empty list. The result is never null.
        /// </summary>
        private async Task<List<ArchiveSettings>> GetAllRepoArchiveSettings()
        {
            var allRepoSetings = new List<ArchiveSettings>();
            try
            {
                // The callback runs once per repository that EnumerateReposAsync reports and
                // appends that repository's settings in enumeration order.
                await ArchiveRepository.EnumerateReposAsync((ArchiveRepository a) =>
                {
                    allRepoSetings.Add(a.ArchiveSettings);
                });
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "OneDriveCredentialPageViewModel", "GetAllRepoArchiveSettings", new string[]
                {
                    ex.Message
                });
            }
            return allRepoSetings;
        }

        /// <summary>
        /// Load the user profiles
        /// </summary>
        public void LoadProfiles()
        {
            try
            {
                // Saved here and written back after ProfileCollection is replaced, so a binding
                // that clears the text when the collection changes does not lose it; the lines
                // after then select the current Windows account anyway.
                string text = this.ProfileText;
                this._profiles.Clear();
                // Profiles are copied into the existing collection instance rather than replacing
                // it, so anything already bound to _profiles sees the update.
                CredentialProvider.GetProfiles().ToList<string>().ForEach(delegate (string profile)
                {
                    this._profiles.Add(profile);
                });
                // For example, domain CORP and user jdoe give "CORP\jdoe". It goes to the front of
                // the list only if no stored profile matches it case-insensitively, so the list
                // holds no duplicate of the current account.
                string domainUserName = string.Format("{0}\\{1}", Environment.UserDomainName, Environment.UserName);
                if (this._profiles.Where((string a) => a.Equals(domainUserName, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault<string>() == null)
                {
                    this._profiles.Insert(0, domainUserName);
                }
                this.ProfileCollection = this._profiles;
                this.ProfileText = text;
                string a2 = Environment.UserDomainName + "\\" + Environment.UserName;
                this.ProfileText = a2;
                // ProfileText was just set to the current account name, so the second test always
                // holds and the password box always shows the stored-credential placeholder after
                // loading.
                if (CredentialProvider.GetCredentials(this.ProfileText) != null || a2.Equals(this.ProfileText, StringComparison.InvariantCultureIgnoreCase))
                {
                    this.PasswordBoxText = "Stored Credential";
                    this.PasswordBoxTag = "STORED_PROFILE_PASSWORD";
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "OneDriveCredentialPageViewModel", "LoadProfiles", new string[]
                {
                    ex.Message
                });
            }
        }

        /// <summary>
        /// Runs on a thread-pool thread and adds one ConnectedSitesStats per distinct WebUrl in the
        /// snapshot repository's content sources, taking the profile name and authentication mode
        /// from each source.
        /// </summary>
        internal async Task LoadConnectedSites(SnapshotsPageViewModel snapShotsViewModel)
        {
            await Task.Run(() =>
            {
                try
                {
                    foreach (ArchiveSource contentSource in snapShotsViewModel.Repo.ArchiveSettings.ContentSources)
                    {
                        if (!string.IsNullOrWhiteSpace(contentSource.WebUrl))
                        {
                            if (!this.ConnectedSites.Any((ConnectedSitesStats a) => a.Url == contentSource.WebUrl) || this.ConnectedSites.Count<ConnectedSitesStats>() == 0)
                            {
                                this.ConnectedSites.Add(new ConnectedSitesStats()
                                {
                                    Url = contentSource.WebUrl,
                                    ProfileName = contentSource.Profile.Name,
                                    Mode = contentSource.Profile.AuthenticationMode
                                });
                                this.ShowRecentlyConnectedSites = true;
                            }
                        }
                        else
                        {
                            // The flag follows the order of the sources. With sources [url, blank]
                            // the site is added and the flag set true, then the blank source sets
                            // it back to false, so the list stays hidden even though it has an
                            // entry.
                            this.ShowRecentlyConnectedSites = false;
                        }
                    }
                }
                catch (Exception ex)
                {
                    ErrorLogger.GetLogger().WriteError(Guid.Empty, "OneDriveCredentialPageViewModel", "LoadConnectedSites", new string[]
                    {
                        ex.Message
                    });
                }
            });
        }

        internal async Task LoadRecentSiteUrl()
        {
            // The load is outside the try block, so a failure reading RecentUrls.xml in the
            // settings folder goes to the caller instead of being logged here.
            this._recentSiteUrl = await RecentSiteUrl.LoadProjectAsync(Path.Combine(Product.SettingsFolder, "RecentUrls.xml"));
            try
            {
                // Source sites are listed before plain recent sites, and duplicates between the
                // two lists are not removed, so a URL held in both appears twice. Blank URLs are
                // skipped.
                this.SiteUrlCollection.Clear();
                foreach (RecentSourceSiteItem recentSourceSiteItem in this._recentSiteUrl.RecentSourceSites)
                {
                    if (!string.IsNullOrEmpty(recentSourceSiteItem.SiteUrl))
                    {
                        this.SiteUrlCollection.Add(recentSourceSiteItem.SiteUrl);
                    }
                }
                foreach (RecentSiteItem recentSiteItem in this._recentSiteUrl.RecentSites)
                {
                    if (!string.IsNullOrEmpty(recentSiteItem.SiteUrl))
                    {
                        this.SiteUrlCollection.Add(recentSiteItem.SiteUrl);
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.NewGuid(), "SPCredentialDialog", "LoadRecentSiteUrl", new string[]
                {
                    ex.Message
                });
            }
        }

        /// <summary>
        /// Builds the credential for the current page state. The Windows account with the
        /// placeholder password gives the process's default credentials. A stored profile with the
        /// placeholder gives that profile's saved credential. Any other case parses ProfileText
        /// into user and domain and pairs them with the password box text. When the name cannot be
        /// parsed, a warning is logged and default credentials are returned.
        /// </summary>
        private ICredentials UserCredentials
        {
            get
            {
                string domain = string.Empty;
                string username = string.Empty;
                // The password box text is copied into a SecureString one character at a time, so
                // it can be passed to the NetworkCredential constructor that takes a SecureString.
                SecureString securePassword = new SecureString();
                string empty = PasswordBoxText;
                foreach (char c in empty)
                {
                    securePassword.AppendChar(c);
                }

                // Both tests are case-insensitive: profile "corp\JDOE" still matches account
                // CORP\jdoe if the box holds "stored credential".
                if (string.Equals(Environment.UserDomainName + "\\" + Environment.UserName, this.ProfileText, StringComparison.InvariantCultureIgnoreCase) && string.Compare("Stored Credential", PasswordBoxText, StringComparison.InvariantCultureIgnoreCase) == 0)
                {
                    return CredentialCache.DefaultCredentials;
                }
                if (string.Compare(this.PasswordBoxTag, "STORED_PROFILE_PASSWORD", StringComparison.InvariantCultureIgnoreCase) == 0
                    && string.Compare("Stored Credential", PasswordBoxText, StringComparison.InvariantCultureIgnoreCase) == 0)
                {
                    ICredentials profileCredential = CredentialProvider.GetCredentials(this.ProfileText);
                    // This is a reference comparison with the shared default-credentials object,
                    // taken to mean the profile has no separately saved credential; in that case a
                    // NetworkCredential is built from the parsed name and whatever text is in the
                    // password box.
                    if (profileCredential == CredentialCache.DefaultCredentials)
                    {
                        if (CredentialProvider.TryParseUserName(this.ProfileText.Trim(), ref username, ref domain))
                        {
                            return new NetworkCredential(username, securePassword, domain);
                        }
                        ErrorLogger.GetLogger().WriteWarning(Guid.Empty, "OneDriveCredentialPageViewModel", "Credentials", new string[]
                        {
                            "Error parsing username - default credentials"
                        });
                        return CredentialCache.DefaultCredentials;
                    }
                    else
                    {
                        return profileCredential;
                    }
                }
                else
                {
                    // Typed-password path: ProfileText is trimmed before parsing, so surrounding
                    // spaces in the user name field do not affect the result.
                    if (CredentialProvider.TryParseUserName(this.ProfileText.Trim(), ref username, ref domain))
                    {
                        return new NetworkCredential(username, securePassword, domain);
                    }
                    ErrorLogger.GetLogger().WriteWarning(Guid.Empty, "OneDriveCredentialPageViewModel", "Credentials", new string[]
                    {
                        "Error parsing username - default credentials"
                    });
                    return CredentialCache.DefaultCredentials;
                }
            }
            set { UserCredentials = value; }
        }

        /// <summary>
        /// Gets or sets the SharePoint client context.
        /// </summary>
        public SPClaimsContext Context
        {
            get { return this._context; }
            set { this._context = value; }
        }

        /// <summary>
        /// Gets the Authentication mode
        /// </summary>
        public SPAuthenticationMode AuthenticationMode
        {
            get { return this._authMode; }
        }

        /// <summary>
        /// Gets the user name.
        /// </summary>
        public string UserName
        {
            get { return this._userName; }
        }

        private ArchiveSelectionPageViewModel _archiveSelectionPageViewModel { get; set; }

        public ArchiveSelectionPageViewModel ArchiveSelectionPageViewModel
        {
            get { return this._archiveSelectionPageViewModel; }
        }

        public RepositoryPageViewModel RepoViewModel
        {
            get { return this._repoViewModel; }
            set { this._repoViewModel = value; }
        }

        public ItemsToRestoreViewModel ItemsToRestoreViewModel
        {
            get { return this._itemsToRestoreViewModel; }
            set { this._itemsToRestoreViewModel = value; }
        }

        /// <summary>
        /// Appends one profile name to the working list; it does the same work as the inline
        /// delegate in LoadProfiles.
        /// </summary>
        private void _profiles_profile(string profile)
        {
            this._profiles.Add(profile);
        }

        private bool _profiles_pred(ArchiveItemViewModel m)
        {
            // Matches archive items whose SiteID differs from the current context's site ID, which
            // is the same test the evaluation check in ConnectToSource uses; it needs _context to
            // be set.
            return m.SiteID != this._context.Site.ID.ToString();
        }

        public ObservableCollection<ConnectedSitesStats> ConnectedSites
        {
            get { return this._conectedSites; }
            set
            {
                this._conectedSites = value;
                base.RaisePropertyChanged("ConnectedSites");
            }
        }

        public ObservableCollection<string> SiteUrlCollection
        {
            get { return this._siteUrlCollection; }
            set
            {
                this._siteUrlCollection = value;
                base.RaisePropertyChanged("SiteUrlCollection");
            }
        }

        public ObservableCollection<string> ProfileCollection
        {
            get { return this._profileCollection; }
            set
            {
                this._profileCollection = value;
                base.RaisePropertyChanged("ProfileCollection");
            }
        }

        public bool IsConnectEnabled
        {
            get { return this._isConnectEnabled; }
            set
            {
                this._isConnectEnabled = value;
                base.RaisePropertyChanged("IsConnectEnabled");
            }
        }

        public bool LoadingProgressBar
        {
            get { return this._loadingProgressBar; }
            set
            {
                this._loadingProgressBar = value;
                base.RaisePropertyChanged("LoadingProgressBar");
            }
        }

        public string SiteUrlText
        {
            get { return this._siteUrlText; }
            set
            {
                this._siteUrlText = value;
                base.RaisePropertyChanged("SiteUrlText");
            }
        }

        public int AuthenticationSelectedIndex
        {
            get { return this._AuthenticationSelectedIndex; }
            set
            {
                this._AuthenticationSelectedIndex = value;
                base.RaisePropertyChanged("AuthenticationSelectedIndex");
            }
        }

        public string PasswordBoxText
        {
            get { return this._passwordBoxText; }
            set
            {
                this._passwordBoxText = value;
                base.RaisePropertyChanged("PasswordBoxText");
            }
        }

        public string ProfileText
        {
            get { return this._profileText; }
            set
            {
                this._profileText = value;
                base.RaisePropertyChanged("ProfileText");
            }
        }

        public bool ErrorVisibility
        {
            get { return this._errorVisibility; }
            set
            {
                this._errorVisibility = value;
                base.RaisePropertyChanged("ErrorVisibility");
            }
        }

        public string ErrorText
        {
            get { return this._errorText; }
            set
            {
                this._errorText = value;
                base.RaisePropertyChanged("ErrorText");
            }
        }

        public string PasswordBoxTag
        {
            get { return this._passwordBoxTag; }
            set
            {
                this._passwordBoxTag = value;
                base.RaisePropertyChanged("PasswordBoxTag");
            }
        }

        public bool CloseWindow
        {
            get { return this._closeWindow; }

            set
            {
                this._closeWindow = value;
                base.RaisePropertyChanged("CloseWindow");
            }
        }

        /// <summary>
        /// Gets or sets the dialog result.
        /// </summary>
        public bool DialogResult
        {
            get { return this._dialogResult; }
            set { this._dialogResult = value; }
        }

        /// <summary>
        /// Gets or sets a value indicating whether to show recently connected sites.
        /// </summary>
        public bool ShowRecentlyConnectedSites
        {
            get { return this._showRecentlyConnectedSites; }
            set
            {
                this._showRecentlyConnectedSites = value;
                base.RaisePropertyChanged("ShowRecentlyConnectedSites");
            }
        }

        public string AuthText
        {
            get { return this._authText; }
            set
            {
                this._authText = value;
                base.RaisePropertyChanged("AuthText");
            }
        }

        public bool IsSiteUrlFocused
        {
            get { return this._isSiteUrlFocused; }
            set
            {
                this._isSiteUrlFocused = value;
                base.RaisePropertyChanged("IsSiteUrlFocused");
            }
        }

        public bool IsAuthenticationFocused
        {
            get { return this._isAuthenticationFocused; }
            set
            {
                this._isAuthenticationFocused = value;
                base.RaisePropertyChanged("IsAuthenticationFocused");
            }
        }

        public bool IsUserNameFocused
        {
            get { return this._isUserNameFocused; }
            set
            {
                this._isUserNameFocused = value;
                base.RaisePropertyChanged("IsUserNameFocused");
            }
        }

        public bool IsPasswordFocused
        {
            get { return this._isPasswordFocused; }
            set
            {
                this._isPasswordFocused = value;
                base.RaisePropertyChanged("IsPasswordFocused");
            }
        }

        public RestoreItemsPageViewModel RestoreItemsViewModel
        {
            get { return this._restoreItemsViewModel; }
            set { this._restoreItemsViewModel = value; }
        }

        /// <summary>
        /// Checks the fields in a fixed order (URL, authentication, user name, password) and stops
        /// at the first empty one. It sets a specific ErrorText and the matching focus flag so the
        /// view can move the cursor there. Focus flags are only ever set to true here, never
        /// cleared.
        /// </summary>
        private bool ValidatePage()
        {
            try
            {
                // Hidden first so that an error left over from an earlier attempt does not stay on
                // screen once the fields are valid.
                this.ErrorVisibility = false;
                if (string.IsNullOrEmpty(this._siteUrlText))
                {
                    this.ErrorVisibility = true;
                    this.ErrorText = "Enter the Url";
                    this.IsSiteUrlFocused = true;
                    return false;
                }
                if (string.IsNullOrEmpty(this._authText))
                {
                    this.ErrorVisibility = true;
                    this.ErrorText = "Select the Authentication";
                    this.IsAuthenticationFocused = true;
                    return false;
                }
                if (string.IsNullOrEmpty(this._profileText))
                {
                    this.ErrorVisibility = true;
                    this.ErrorText = "Enter the User Name";
                    this.IsUserNameFocused = true;
                    return false;
                }
                if (string.IsNullOrEmpty(this._passwordBoxText))
                {
                    this.ErrorVisibility = true;
                    this.ErrorText = "Enter the Password";
                    this.IsPasswordFocused = true;
                    return false;
                }
                else if (this.AuthenticationSelectedIndex != 3)
                {
                    if (this._profileText == "")
                    {
                        return false;
                    }
                    if (this._passwordBoxText == "")
                    {
                        return false;
                    }
                }
                // Clearing the text on success matters to ConnectToSource: an empty ErrorText is
                // what tells its failure branch to put in the generic connection message, while a
                // validation message set above is kept.
                this.ErrorText = string.Empty;
                return true;
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "SPCredentialDialog", "Validate", new string[]
                {
                    ex.Message
                });
                return false;
            }
        }

        /// <summary>
        /// Each access returns the task from the lazy holder, so awaiting it more than once reuses
        /// the first completed enumeration.
        /// </summary>
        private Task<List<ArchiveSettings>> AllRepoSetings => _allRepoSettings.Value;

        /// <summary>
        /// Runs one connect attempt end to end. It obtains credentials or cookies, creates the
        /// SPClaimsContext, rejects old SharePoint versions, records the credentials and recent
        /// URL, requires site collection admin rights, and applies the single-site rule for daily
        /// evaluations. It then passes the context on and signals the dialog to close. Any
        /// exception is logged and turned into the generic error message.
        /// </summary>
        internal async Task ConnectToSource()
        {
            try
            {
                this.IsConnectEnabled = false;
                this.LoadingProgressBar = true;
                // Cleared before the attempt so that only a context created in this call can reach
                // RepoViewModel or ItemsToRestoreViewModel.
                this._context = null;
                bool flag = await this.ConnectToSourceSharePoint();
                if (flag)
                {
                    // When cookies exist and the selected index is not 0, the cookie overload is
                    // used; otherwise the network credentials are passed, which are null for the
                    // branches that set no credentials.
                    if (this._cookies != null && this.AuthenticationSelectedIndex != 0)
                    {
                        this._context = await SPClaimsContext.CreateContextAsync(this._siteUrlText, this._authMode, this._cookies);
                    }
                    else
                    {
                        this._context = await SPClaimsContext.CreateContextAsync(this._siteUrlText, this._authMode, this._netCredentials);
                    }
                    // If CreateContextAsync returned null, reading Version throws, and the outer
                    // catch reports the generic connection message.
                    if (this._context.Version == SPVersionFamily.SharePoint2007 || this._context.Version == SPVersionFamily.SharePoint2003)
                    {
                        this.ErrorText = ((this._context.Version == SPVersionFamily.SharePoint2007) ? "Dockit Archiver does not support SharePoint 2007 site." : "Dockit Archiver does not support SharePoint 2003 site.");
                        this.ErrorVisibility = true;
                        this.LoadingProgressBar = false;
                        this.IsConnectEnabled = true;
                    }
                    else
                    {
                        if (this._context != null && this._context.Web != null && this._context.Web.Title != null && this._context.Web.Url != null)
                        {
                            // Credentials are saved only after the context proves usable by
                            // returning a web title and URL, so a failed login does not overwrite
                            // stored credentials. Note this happens before the admin and
                            // evaluation checks, which can still reject the site.
                            CredentialProvider.SaveCredentials(this._userName, this._userPassword);
                            await this.AddToRecentUrl(this._context.Web.Url, this._context.Web.Title);
                        }
                        else
                        {
                            this.ErrorText = string.Format("Unable to connect to the site '{0}' due to any ONE of the following reasons:\r\n                                1)  Incorrect User name or Password\r\n                                2)  Invalid Url\r\n                                3)  Insufficient permission\r\n                                4)  Invalid Office 365 or On Premises site.", this.SiteUrlText);
                            this.ErrorVisibility = true;
                            this.LoadingProgressBar = false;
                            this.IsConnectEnabled = true;
                            return;
                        }
                        // Non-admin users get an error and the dialog stays open; ErrorVisibility
                        // and the re-enabled button let them try another site or account.
                        if (!this._context.IsSiteAdmin)
                        {
                            this.ErrorText = "The specified user is not a site collection administrator.Use different site.";
                            this.ErrorVisibility = true;
                            this.LoadingProgressBar = false;
                            this.IsConnectEnabled = true;
                        }
                        else
                        {
                            // For daily evaluation builds, the first repository with at least one
                            // content source fixes the allowed site. For example, if that
                            // repository's first source has SiteId "A" and the new context's site
                            // ID is "B", the connection is refused. A null SiteId skips this test.
                            if (Product.EvalType == EvalTypes.Daily && this.RepoViewModel != null)
                            {
                                ArchiveSettings archiveSettings = (from m in await this.AllRepoSetings where m != null && m.ContentSources.Count<ArchiveSource>() > 0 select m).FirstOrDefault<ArchiveSettings>();
                                if (archiveSettings != null)
                                {
                                    // Product.EvalSiteID is global state, so this assignment is
                                    // seen by any other code that reads it, even when the check
                                    // below then fails.
                                    Product.EvalSiteID = (from m in archiveSettings.ContentSources select m.SiteId).FirstOrDefault<string>();
                                    if (Product.EvalSiteID != null && Product.EvalSiteID != this._context.Site.ID.ToString())
                                    {
                                        this.ErrorText = "You can use only one site collection during the 15-day trial period.";
                                        this.ErrorVisibility = true;
                                        this.LoadingProgressBar = false;
                                        this.IsConnectEnabled = true;
                                        return;
                                    }
                                }
                                // Second evaluation check against the items already listed in the
                                // repository view: a single item whose SiteID differs from the new
                                // site's ID blocks the connection, even if the repository settings
                                // passed.
                                if (this.RepoViewModel.ArchiveItemsViewModel.ArchiveItems.Count<ArchiveItemViewModel>() > 0 && this.RepoViewModel.ArchiveItemsViewModel.ArchiveItems.Where((ArchiveItemViewModel m) => m.SiteID != this._context.Site.ID.ToString()).Count<ArchiveItemViewModel>() > 0)
                                {
                                    this.ErrorText = "You can use only one site collection during the 15-day trial period.";
                                    this.ErrorVisibility = true;
                                    this.LoadingProgressBar = false;
                                    this.IsConnectEnabled = true;
                                    return;
                                }
                            }
                            // RepoViewModel takes precedence: when both view models are set, only
                            // RepoViewModel receives the context and rebuilds its UI through
                            // ManipulateUi.
                            if (this.RepoViewModel != null)
                            {
                                this.RepoViewModel.Context = this._context;
                                this.RepoViewModel.ManipulateUi();
                            }
                            else if (this.ItemsToRestoreViewModel != null)
                            {
                                this.ItemsToRestoreViewModel.Context = this._context;
                            }
                            // CloseWindow raises a property change for the view, while
                            // DialogResult does not, so the view reads DialogResult only when it
                            // reacts to CloseWindow.
                            this.CloseWindow = true;
                            this.DialogResult = true;
                        }
                    }
                }
                else
                {
                    this.CloseWindow = false;
                    this.IsConnectEnabled = true;
                    this.LoadingProgressBar = false;
                    // A message already set by ValidatePage, such as "Enter the Url", is kept;
                    // only an empty ErrorText, as left by a successful validation, is replaced
                    // with the generic multi-reason text.
                    if (string.IsNullOrEmpty(this.ErrorText))
                    {
                        this.ErrorText = string.Format("Unable to connect to the site '{0}' due to any ONE of the following reasons:\r\n                                1)  Incorrect User name or Password\r\n                                2)  Invalid Url\r\n                                3)  Insufficient permission\r\n                                4)  Invalid Office 365 or On Premises site.", this.SiteUrlText);
                    }
                    this.ErrorVisibility = true;
                }
            }
            catch (Exception ex)
            {
                // Any exception in the attempt, including from context creation, version checks or
                // saving recent URLs, ends here with the button re-enabled and the generic message
                // shown.
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "OneDriveCredentialPageViewModel", "ConnectSourceSharePoint", new string[]
                {
                    ex.Message
                });
                this.ErrorText = string.Format("Unable to connect to the site '{0}' due to any ONE of the following reasons:\r\n                                1)  Incorrect User name or Password\r\n                                2)  Invalid Url\r\n                                3)  Insufficient permission\r\n                                4)  Invalid Office 365 or On Premises site.", this.SiteUrlText);
                this.ErrorVisibility = true;
                this.LoadingProgressBar = false;
                this.IsConnectEnabled = true;
            }
        }

        /// <summary>
        /// Validates the page, then prepares what ConnectToSource needs for the selected method:
        /// cookies for SAML and cookie-based login, a cookie plus credentials for forms,
        /// credentials for AD. It also records the user name and password to be saved later. It
        /// returns true only when the prepared data looks usable; exceptions are logged and give
        /// false.
        /// </summary>
        private async Task<bool> ConnectToSourceSharePoint()
        {
            // Both fields are reset so that a method which sets only one of them cannot inherit
            // the other from an earlier attempt.
            this._cookies = null;
            this._netCredentials = null;
            bool flag = false;
            try
            {
                if (this.ValidatePage())
                {
                    // The selected index is cast directly to SPAuthenticationMode, so the order of
                    // the authentication choices in the view must match the enum's numeric values.
                    this._authMode = (SPAuthenticationMode)this.AuthenticationSelectedIndex;
                    if (this._authMode == SPAuthenticationMode.SAML_Login)
                    {
                        // The cast assumes UserCredentials returned a NetworkCredential; any cast
                        // or claims-helper exception goes to the catch below and gives false.
                        NetworkCredential cloudCredential = (NetworkCredential)UserCredentials;
                        MsOnlineClaimsHelper claimsHelper = new MsOnlineClaimsHelper(this.SiteUrlText, cloudCredential.UserName, cloudCredential.Password);
                        this._cookies = claimsHelper.CookieContainer;
                        this._userName = cloudCredential.UserName;
                        // The password of the resolved credential is remembered, as for the other
                        // methods.
                        this._userPassword = cloudCredential.Password;
                        // Success here depends only on a non-empty user name; an empty password
                        // does not fail this branch, unlike the Forms and AD branches.
                        if (cloudCredential.UserName != "")
                        {
                            ErrorLogger.GetLogger().WriteLine(Guid.Empty, "ConnectToSource", "CloudIdentity", new string[]
                            {
                                cloudCredential.UserName
                            });
                            flag = true;
                        }
                    }
                    else if (this._authMode == SPAuthenticationMode.Form_Based_Authentication)
                    {
                        // The forms cookie is obtained first and put into a new container, so
                        // ConnectToSource uses the cookie overload for this mode whenever the
                        // selected index is not 0.
                        Cookie cookie = SPClaimsContext.GetCookie(this.SiteUrlText, this._authMode, UserCredentials);
                        this._cookies = new CookieContainer();
                        this._cookies.Add(cookie);
                        NetworkCredential formsCredential = (NetworkCredential)UserCredentials;
                        this._userName = formsCredential.UserName;
                        this._userPassword = formsCredential.Password;
                        this._netCredentials = formsCredential;
                        // Both name and password must be non-empty for success, although the
                        // cookie has already been requested with whatever credentials were
                        // present.
                        if (formsCredential.UserName != "" && formsCredential.Password != "")
                        {
                            ErrorLogger.GetLogger().WriteLine(Guid.Empty, "ConnectToSource", "Forms", new string[]
                            {
                                formsCredential.UserName
                            });
                            flag = true;
                        }
                    }
                    else
                    {
                        if (this._authMode == SPAuthenticationMode.AD_Authentication)
                        {
                            NetworkCredential networkCredential = (NetworkCredential)UserCredentials;
                            this._userName = string.Format("{0}\\{1}", networkCredential.Domain, networkCredential.UserName);
                            this._userPassword = networkCredential.Password;
                            this._netCredentials = networkCredential;
                            if (networkCredential.UserName != "" && networkCredential.Password != "")
                            {
                                ErrorLogger.GetLogger().WriteLine(Guid.Empty, "ConnectToSource", "Windows", new string[]
                                {
                                    networkCredential.UserName
                                });
                                flag = true;
                            }
                        }
                        else
                        {
                            // The remaining modes get cookies from the site URL with no
                            // credentials from the page; success depends only on a non-null
                            // container.
                            this._cookies = await SPClaimsContext.GetCookiesAsync(this.SiteUrlText, true);
                            if (this._cookies != null)
                            {
                                ErrorLogger.GetLogger().WriteLine(Guid.Empty, "ConnectToSource", "Cookie Based Authentication", Array.Empty<string>());
                                flag = true;
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Any exception, including a failed cast of UserCredentials or a failed cookie
                // request, is logged and reported as false, leaving ErrorText as ValidatePage set
                // it.
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "OneDriveCredentialPageViewModel", "ConnectToSource", new string[]
                {
                    ex.Message
                });
                flag = false;
            }
            return flag;
        }

        /// <summary>
        /// Adds the site to the recent source sites unless an entry already matches both URL and
        /// title case-insensitively, then saves the list. For example, the same URL with a renamed
        /// title adds a second entry.
        /// </summary>
        internal async Task AddToRecentUrl(string url, string name)
        {
            try
            {
                if (this._recentSiteUrl == null)
                {
                    this._recentSiteUrl = new RecentSiteUrl();
                }
                // Existing entries with a null SiteUrl or SiteName make this comparison throw,
                // which is caught and logged below, so the new site is not added in that case.
                if (this._recentSiteUrl.RecentSourceSites.FirstOrDefault((RecentSourceSiteItem a) => a.SiteUrl.Equals(url, StringComparison.InvariantCultureIgnoreCase) && a.SiteName.Equals(name, StringComparison.InvariantCultureIgnoreCase)) == null)
                {
                    this._recentSiteUrl.RecentSourceSites.Add(new RecentSourceSiteItem
                    {
                        SiteUrl = url,
                        SiteName = name
                    });
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "OneDriveCredentialPageViewModel", "AddToRecentUrl", new string[]
                {
                    ex.Message
                });
            }
            // The save is outside the try, so it runs even after a logged failure above, and a
            // save error goes to the caller, where ConnectToSource's catch reports it as a
            // connection failure.
            await this._recentSiteUrl.SaveAsync();
        }
    }
}
