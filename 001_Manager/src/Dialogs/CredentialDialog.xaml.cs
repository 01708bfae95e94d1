/*
 * Collects a site URL, a user name and a password, turns them into credentials or cookies for the
 * authentication mode picked in cbAuthType, and keeps a per-job-type history of sites it connected
 * to. The constructor starts reading the recent-URL file on a pool thread and hands the combo box
 * fill back to the UI dispatcher. When the window loads, the user-name list is built from stored
 * profiles and the password box may get a placeholder. Connect runs ConnectSourceSharePointAsync,
 * then ConnectToSource, then Validate and UserCredentials. The results stay in cookieContainer,
 * clientCredentials, signedInUserName and _password, and the window closes on every path.
 */
using Core.Settings;
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;

namespace Manager.Dialogs
{
    using System;
    using System.Net;
    using System.IO;
    using System.Linq;
    using System.Windows;
    using Pelvera.SharePoint.Core;
    using Core.Archive.Models;
    using Manager;
    using Core;

    /// <summary>
    /// Interaction logic for CredentialDialog.xaml
    /// </summary>
    public partial class CredentialDialog : Window
    {
        #region INITIALIZE

        public CredentialDialog(JobType type)
        {
            // type decides which recent-site list LoadRecentSites shows and which list
            // AddToRecentUrl appends to, so it must be set before either of them runs.
            this.type = type;
            this.InitializeComponent();

            // The load is not awaited, so the constructor returns before the file is read; the URL
            // list fills in later, when the dispatcher gets round to LoadRecentSites.
            Task.Run(async () =>
            {
                await this.LoadRecentSiteUrlAsync();
            });
        }

        /// <summary>
        /// Loads the recent site urls and fills the url combobox
        /// </summary>
        internal async Task LoadRecentSiteUrlAsync()
        {
            // The whole recentSiteUrl field is replaced with what the file yields. The combo box
            // may only be touched on the dispatcher thread, so filling it is queued through
            // BeginInvoke rather than done here on the pool thread.
            this.recentSiteUrl = await RecentSiteUrl.LoadProjectAsync(Path.Combine(Product.SettingsFolder, "RecentUrls.xml"));
            await Application.Current.Dispatcher.BeginInvoke(new Action(this.LoadRecentSites));
        }

        private void keyBoardFocusChange(object sender, System.Windows.Input.KeyboardFocusChangedEventArgs e)
        {
            // Text is selected only when focus arrives while Tab is held. Tabbing into the box
            // lets typing overwrite the "Stored Credential" placeholder, while a mouse click
            // leaves the caret where it lands.
            if (e.KeyboardDevice.IsKeyDown(System.Windows.Input.Key.Tab))
                (sender as PasswordBox).SelectAll();
        }
        #endregion

        #region COMMANDS 

        /// <summary>
        /// Validates the credential input. Url, Username and Password are mandatory
        /// </summary>
        private bool Validate()
        {
            try
            {
                // The URL error text is hidden first so a message from an earlier failed attempt
                // does not linger after the URL is filled in.
                this.tbURL.Visibility = System.Windows.Visibility.Hidden;

                if (string.IsNullOrEmpty(this.cbUrl.Text))
                {
                    this.tbURL.Visibility = System.Windows.Visibility.Visible;
                    this.tbURL.Text = "Enter the Url";
                    return false;
                }
                else if (this.cbAuthType.SelectedIndex != 3)
                {
                    // For any auth type except index 3, both the user name and the password are
                    // required. These failures return false without setting a message, unlike the
                    // empty-URL case.
                    if (this.cbUserName.Text == "")
                        return false;
                    if (this.passBoxKey.Password == "")
                        return false;
                }

                return true;
            }
            catch (Exception ex)
            {
                ErrorLogger.Instance().WriteError(Guid.Empty, "CredentialDialog", "Validate", ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Gets Credentials
        /// </summary>
        private ICredentials UserCredentials
        {
            get
            {
                string userName = string.Empty;
                string domainName = string.Empty;

                // The SecureString is rebuilt character by character from the password box on
                // every read, so each get returns a new credential object rather than a cached
                // one.
                System.Security.SecureString pwd = new System.Security.SecureString();
                string password = this.passBoxKey.Password;
                for (int x = 0; x < password.Length; x++)
                {
                    pwd.AppendChar(password[x]);
                }

                int auth = this.cbAuthType.SelectedIndex;

                //Get Current login user crendential
                string localUser = @System.Environment.UserDomainName + "\\" + System.Environment.UserName;
                if ((string.Equals(localUser, this.cbUserName.Text, StringComparison.InvariantCultureIgnoreCase)) && (string.Compare("Stored Credential", this.passBoxKey.Password, StringComparison.InvariantCultureIgnoreCase) == 0))
                    return CredentialCache.DefaultCredentials;

                //Get Stored credential 
                if ((string.Compare(this.passBoxKey.Tag.ToString(), "STORED_PROFILE_PASSWORD", StringComparison.InvariantCultureIgnoreCase) == 0) && (string.Compare("Stored Credential", this.passBoxKey.Password, StringComparison.InvariantCultureIgnoreCase) == 0))
                {
                    // The Tag value set by OnDialogLoaded marks the placeholder as coming from a
                    // stored profile. If the provider hands back the DefaultCredentials object
                    // (compared by reference), a NetworkCredential is built from the parsed name
                    // and pwd instead.
                    ICredentials userCredentials = Core.Utilities.CredentialProvider.GetCredentials(this.cbUserName.Text);
                    if (userCredentials == CredentialCache.DefaultCredentials)
                    {
                        if (Core.Utilities.CredentialProvider.TryParseUserName(this.cbUserName.Text.Trim(), ref userName, ref domainName))
                        {
                            return new NetworkCredential(userName, pwd, domainName);
                        }
                        else
                        {
                            ErrorLogger.Instance().WriteWarning(Guid.Empty, "CredentialDialog", "Credentials", "Error parsing username - default credentials");
                            return CredentialCache.DefaultCredentials;
                        }
                    }

                    return userCredentials;
                }


                // For a typed name the domain and user parts come from TryParseUserName. If
                // parsing fails, the code falls back to the process identity and logs a warning.
                if (Core.Utilities.CredentialProvider.TryParseUserName(this.cbUserName.Text.Trim(), ref userName, ref domainName))
                {
                    return new NetworkCredential(userName, pwd, domainName);
                }

                ErrorLogger.Instance().WriteWarning(Guid.Empty, "CredentialDialog", "Credentials", "Error parsing username - default credentials");
                return CredentialCache.DefaultCredentials;
            }

            set
            {
                this.UserCredentials = value;
            }
        }

        /// <summary>
        /// Connects to the source share point
        /// </summary>
        private async Task<bool> ConnectToSource()
        {
            // This flag is the method's only result. It turns true when a mode branch saw a
            // non-empty user name (for Forms and Windows, also a non-empty password) or whenever a
            // cookie container was produced, and any exception resets it to false.
            bool IsCloudAuth = false;
            try
            {
                // Both outputs are cleared first so cookies or credentials from an earlier attempt
                // are not left behind when this one fails.
                this.clientCredentials = null;
                this.cookieContainer = null;
                if (Validate())
                {
                    // The combo index is cast straight to SPAuthenticationMode, so the order of
                    // the items in cbAuthType must match the enum's numeric values.
                    this.authenticationMode = (SPAuthenticationMode)this.cbAuthType.SelectedIndex;
                    if (this.authenticationMode == SPAuthenticationMode.Office365)
                    {
                        NetworkCredential userCredentials = (NetworkCredential)this.UserCredentials;
                        MsOnlineClaimsHelper msOnlineClaimsHelper = new MsOnlineClaimsHelper(this.urlText, userCredentials.UserName, userCredentials.Password);
                        // The helper's CookieContainer becomes the connection's cookies. If it is
                        // non-null, the check below also reports success.
                        this.cookieContainer = msOnlineClaimsHelper.CookieContainer;

                        if (userCredentials.UserName != "")
                        {
                            ErrorLogger.Instance().WriteLine(System.Guid.Empty, "ConnectToSource", "CloudIdentity", userCredentials.UserName);
                            IsCloudAuth = true;
                        }

                        this.signedInUserName = userCredentials.UserName;
                        _password = userCredentials.Password;
                    }
                    else if (this.authenticationMode == SPAuthenticationMode.Forms)
                    {
                        // The cookie from GetCookie goes into a fresh container, so once this line
                        // succeeds the non-null container check below reports success even with an
                        // empty name. UserCredentials is read again on the next lines and builds a
                        // new credential each time.
                        Cookie cookie = SPClaimsContext.GetCookie(urlText, this.authenticationMode, this.UserCredentials);
                        this.cookieContainer = new CookieContainer();
                        this.cookieContainer.Add(cookie);
                        NetworkCredential userCredentials = (NetworkCredential)this.UserCredentials;
                        this.signedInUserName = userCredentials.UserName;
                        this._password = userCredentials.Password;
                        this.clientCredentials = userCredentials;

                        if (userCredentials.UserName != "" && userCredentials.Password != "")
                        {
                            ErrorLogger.Instance().WriteLine(System.Guid.Empty, "ConnectToSource", "Forms", userCredentials.UserName);
                            IsCloudAuth = true;
                        }
                    }
                    else if (this.authenticationMode == SPAuthenticationMode.Windows)
                    {
                        NetworkCredential userCredentials = (NetworkCredential)this.UserCredentials;
                        this.signedInUserName = $"{userCredentials.Domain}\\{userCredentials.UserName}";
                        this._password = userCredentials.Password;
                        this.clientCredentials = userCredentials;

                        if (userCredentials.UserName != "" && userCredentials.Password != "")
                        {
                            ErrorLogger.Instance().WriteLine(System.Guid.Empty, "ConnectToSource", "Windows", userCredentials.UserName);
                            IsCloudAuth = true;
                        }
                    }
                    else
                    {
                        // Every other mode asks SPClaimsContext for cookies using the URL alone,
                        // without the typed user name or password.
                        this.cookieContainer = await SPClaimsContext.GetCookiesAsync(this.urlText);
                    }

                    // A non-null container counts as success whichever branch produced it.
                    if (this.cookieContainer != null)
                    {
                        ErrorLogger.Instance().WriteLine(System.Guid.Empty, "ConnectToSource", "Cookie Based Authentication");
                        IsCloudAuth = true;
                    }
                }
                else
                {
                    MessageBox.Show("Invalid credential information", Product.Name, MessageBoxButton.OK, MessageBoxImage.Exclamation);
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.Instance().WriteError(Guid.Empty, "SharePointConnection", "ConnectToSource", ex.Message);
                IsCloudAuth = false;
            }

            return IsCloudAuth;
        }

        /// <summary>
        /// Loads the profiles
        /// </summary>
        private void LoadProfiles()
        {
            try
            {
                // The typed text is saved because the list is cleared and rebound; it is put back
                // after ItemsSource is set, so the rebuild does not lose what was in the box.
                string currentProfile = this.cbUserName.Text;
                this.profiles.Clear();

                Core.Utilities.CredentialProvider.GetProfiles().
                    ToList().ForEach((string profile) => 
                    {
                        this.profiles.Add(profile);
                    });

                string domainUserName = $"{ Environment.UserDomainName }\\{ Environment.UserName }";
                // The current Windows account is inserted at the top only if no profile already
                // matches it, ignoring case. For example, profiles ["WORK\a"] with a current
                // account of "work\A" get no second entry.
                if (this.profiles.Where((a) => a.Equals(domainUserName, StringComparison.InvariantCultureIgnoreCase))?.FirstOrDefault() == null)
                    this.profiles.Insert(0, domainUserName);

                this.cbUserName.ItemsSource = this.profiles;
                this.cbUserName.Text = currentProfile;
            }
            catch (Exception ex)
            {
                ErrorLogger.Instance().WriteError(System.Guid.Empty, "SharePointConnection", "LoadProfiles", ex.Message);
            }
        }

        #endregion

        #region EVENT HANDLERS

        /// <summary>
        /// Closes the dialog
        /// </summary>
        private void OnCancelButtonClicked(object sender, System.Windows.RoutedEventArgs e)
        {
            this.Close();
        }

        /// <summary>
        /// On Connect button clicked
        /// </summary>
        private async void OnConnectButtonClicked(object sender, RoutedEventArgs e)
        {
            // Async void handler: ConnectSourceSharePointAsync catches its own exceptions, so
            // nothing escapes to the dispatcher here.
            await this.ConnectSourceSharePointAsync();
        }

        /// <summary>
        /// Connects to the site, closes the dialog and returns the dialog result
        /// </summary>
        internal async Task<bool> ConnectSourceSharePointAsync()
        {
            try
            {
                // The button is disabled and the loader shown without being restored, because the
                // finally block closes the window whatever happens.
                this.connect.IsEnabled = false;
                this.mipLoader.Visibility = System.Windows.Visibility.Visible;
                this.urlText = this.cbUrl.Text;
                
                /// Connect to source Share Point client object model
                context = null;
                if (await ConnectToSource())
                {
                    // Saving credentials and recording the recent URL happen only when context is
                    // non-null and its Web has a title and a URL; otherwise a successful connect
                    // leaves DialogResult untouched.
                    if (context != null)
                    {
                        if (context.Web != null && context.Web.Title != null && context.Web.Url != null)
                        {
                            // UserName returns signedInUserName, so in Windows mode the name saved
                            // here is domain-qualified and in the other modes it is the bare name.
                            Core.Utilities.CredentialProvider.SaveCredentials(UserName, _password);

                            /// Adds to recent urls
                            await AddToRecentUrl(context.Web.Url, context.Web.Title, type);
                        }
                    }
                }
                else
                {
                    this.DialogResult = false;
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.Instance().WriteError(Guid.Empty, "CredentialDialog", "ConnectSourceSharePoint", ex.Message);
                this.DialogResult = false;
                string errMsg = string.Format("Unable to connect to the site '{0}' due to any ONE of the following reasons:\r\n" + "\r\n" + "1)  Incorrect User name or Password\r\n" + "2)  Insufficient permission\r\n" + "3)  Invalid Office 365 or On Premises site.", this.cbUrl.Text);
            }
            finally
            {
                this.Close();
            }

            // When DialogResult has no value, the method returns false.
            return this.DialogResult.HasValue ? this.DialogResult.Value : false;
        }

        /// <summary>
        /// Adds to the recent url combobox
        /// </summary>
        internal async Task AddToRecentUrl(string url, string name, JobType type)
        {
            // The list update runs on the dispatcher and is awaited, so SaveAsync only starts
            // after the change (or its logged failure) is complete.
            await Manager.App.Current.Dispatcher.BeginInvoke(new Action(() =>
            {
                try
                {
                    if (this.recentSiteUrl == null)
                        this.recentSiteUrl = new RecentSiteUrl();

                    if (type == JobType.AuditSiteInventory)
                    {
                        // An entry counts as a duplicate only if both the URL and the name match,
                        // ignoring case; the same URL under a new title adds a second entry.
                        if (this.recentSiteUrl.RecentSourceSites.FirstOrDefault((a) => a.SiteUrl.Equals(url, StringComparison.InvariantCultureIgnoreCase) && a.SiteName.Equals(name, StringComparison.InvariantCultureIgnoreCase)) == null)
                        {
                            this.recentSiteUrl.RecentSourceSites.Add(new RecentSourceSiteItem() { SiteUrl = url, SiteName = name });
                        }
                    }
                    else
                    {
                        if (this.recentSiteUrl.RecentSites.FirstOrDefault((a) => a.SiteName.Equals(name, StringComparison.InvariantCultureIgnoreCase) && a.SiteUrl.Equals(url, StringComparison.InvariantCultureIgnoreCase)) == null)
                        {
                            this.recentSiteUrl.RecentSites.Add(new RecentSiteItem() { SiteUrl = url, SiteName = name });
                        }
                    }                    
                }
                catch (Exception ex)
                {
                    ErrorLogger.Instance().WriteError(Guid.Empty, "Commands", "AddToRecentUrl", ex.Message);
                }
            }));

            // The save runs even if the update above threw, since that exception is caught and
            // logged inside the lambda.
            await this.recentSiteUrl.SaveAsync();
        }

        #endregion

        #region PROPERTIES

        public SPClaimsContext Context
        {
            get
            {
                return this.context;
            }
            set
            {
                this.context = value;
            }
        }

        /// <summary>
        /// Authentication type
        /// </summary>
        public SPAuthenticationMode AuthenticationMode
        {
            get
            {
                return this.authenticationMode;
            }
        }

        /// <summary>
        /// Username
        /// </summary>
        public string UserName
        {
            get
            {
                return this.signedInUserName;
            }
        }

        #endregion

        #region INSTANCE VARIABLES

        private SPClaimsContext context;
        /// <summary>
        /// Client Credentials
        /// </summary>
        internal ICredentials clientCredentials;

        /// <summary>
        /// Cookies stored for SDK connection
        /// </summary>
        internal CookieContainer cookieContainer;

        /// <summary>
        /// Reprsents the recent site urls
        /// </summary>
        internal RecentSiteUrl recentSiteUrl = new RecentSiteUrl();

        /// <summary>
        /// Profile collection
        /// </summary>
        private ObservableCollection<string> profiles = new ObservableCollection<string>();

        /// <summary>
        /// Url entered by the user
        /// </summary>
        private string urlText = string.Empty;

        /// <summary>
        /// Current password of the user
        /// </summary>
        public string _password = string.Empty;

        /// <summary>
        /// Current domain username
        /// </summary>
        public string _domainUserName = string.Empty;

        /// <summary>
        /// Job type
        /// </summary>
        private JobType type;

        /// <summary>
        /// Name of the signed in user
        /// </summary>
        private string signedInUserName = string.Empty;

        /// <summary>
        /// AuthenticationMode
        /// </summary>
        private SPAuthenticationMode authenticationMode;

        /// <summary>
        /// Adds recent sites to combobox
        /// </summary>
        private void LoadRecentSites()
        {
            try
            {
                // AuditSiteInventory reads RecentSourceSites and every other type reads
                // RecentSites, the same split AddToRecentUrl uses when writing, so each job type
                // sees its own history. Items are appended without clearing and blank URLs are
                // skipped. Because Items is changed directly, cbUrl must not have an ItemsSource,
                // since WPF rejects direct edits while one is set.
                if (type == JobType.AuditSiteInventory)
                {
                    foreach (var siteName in this.recentSiteUrl.RecentSourceSites)
                    {
                        if (!string.IsNullOrEmpty(siteName.SiteUrl))
                        {
                            this.cbUrl.Items.Add(siteName.SiteUrl);
                        }
                    }
                }
                else
                {
                    foreach (var siteName in this.recentSiteUrl.RecentSites)
                    {
                        if (!string.IsNullOrEmpty(siteName.SiteUrl))
                        {
                            this.cbUrl.Items.Add(siteName.SiteUrl);
                        }
                    }
                }                
            }
            catch (Exception ex)
            {
                ErrorLogger.Instance().WriteError(System.Guid.NewGuid(), "Commands", "LoadRecentSites", ex.Message);
            }
        }

        /// <summary>
        /// Adds a profile
        /// </summary>
        private void addProfile(string profile)
        {
            this.profiles.Add(profile);
        }
        #endregion

        /// <summary>
        /// On dialog loaded, retrieves store credentials
        /// </summary>
        private void OnDialogLoaded(object sender, RoutedEventArgs e)
        {
            // Profiles are loaded first so the name set below lands in an already-populated list.
            LoadProfiles();

            string domainUserName = $"{ Environment.UserDomainName }\\{ Environment.UserName }";
            if (string.IsNullOrWhiteSpace(this._domainUserName))
                this.cbUserName.Text = domainUserName;
            else
                this.cbUserName.Text = this._domainUserName;

            // The placeholder is shown when the provider returns anything for the name or the name
            // is the current account. The Tag lets UserCredentials tell this placeholder apart
            // from a password the user typed; otherwise focus moves to the password box for
            // typing.
            if (Core.Utilities.CredentialProvider.GetCredentials(this.cbUserName.Text) != null || string.Equals(domainUserName, this.cbUserName.Text, StringComparison.InvariantCultureIgnoreCase))
            {
                this.passBoxKey.Password = "Stored Credential";
                this.passBoxKey.Tag = "STORED_PROFILE_PASSWORD";
            }
            else
            {
                this.passBoxKey.Focus();
            }

            // The handler unsubscribes itself, because Loaded can fire again in WPF and would
            // otherwise overwrite the user name and password the user has since edited.
            this.Loaded -= OnDialogLoaded;
        }
    }
}
