/*
 * Backs a dialog that connects to a SharePoint site. It collects a URL, an authentication mode, a
 * profile and a password, checks them, and turns them into credentials or a cookie container. From
 * those it builds an SPClaimsContext, rejects unsupported versions, non-administrators and sites
 * outside the trial limit, and records the site in the recent list. It then hands the context to
 * whichever owner view model it was given. Errors are logged and shown through ErrorText and
 * ErrorVisibility rather than thrown, and CloseWindow and DialogResult tell the view when the
 * connection succeeded.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading.Tasks;
using System.Windows.Input;
using Core;
using Core.Archive;
using Core.Archive.Models;
using Core.Settings;
using Core.Utilities;
using Core.ViewModel;
using Pelvera.SharePoint.Core;

namespace Manager.ViewModel
{
  /// <summary>
  /// Most property setters raise NotifyPropertyChanged so the bound view refreshes; DialogResult,
  /// Context and the owner view model references do not.
  /// </summary>
  public class SPCredentialViewModel : ViewModelBase
  {
    private RelayCommand connectCmd;
    private RelayCommand windowLoad;
    private bool isLoading;
    /// <summary>
    /// Holds the context built by the last connect attempt; ConnectSourceSharePoint sets it to null
    /// before each attempt and exposes it through Context.
    /// </summary>
    private SPClaimsContext eclSource;
    /// <summary>
    /// Cookie container filled by ConnectToSource for the cloud, forms and cookie-based modes;
    /// ConnectSourceSharePoint uses it instead of eclUserCredentials when it is set and the
    /// dropdown index is not 0.
    /// </summary>
    private CookieContainer eclClientContext;
    private ICredentials eclUserCredentials;
    private int authenticationSelectedIndex;
    private bool errorVisibility;
    private string enteredUserName;
    private bool closeWindow;
    private bool dialogResult;
    private ItemsToRestoreViewModel itemsToRestoreViewModel;
    private RepositoryPageViewModel repoViewModel;
    private bool showRecentSites;
    private bool isSiteUrlFocused;
    private bool isAuthenticationFocused;
    private bool isUserNameFocused;
    private bool isPasswordFocused;
    private RestoreItemsPageViewModel restoreItemsViewModel;
    private SPAuthenticationMode authMode;
    private AsyncLazy<List<ArchiveSettings>> allRepoSetings;
    private ObservableCollection<string> profiles = new ObservableCollection<string>();
    private ObservableCollection<ConnectedSitesStats> connectedSites = new ObservableCollection<ConnectedSitesStats>();
    private ObservableCollection<string> siteUrlCollection = new ObservableCollection<string>();
    private ObservableCollection<string> profileCollection = new ObservableCollection<string>();
    private bool isEnabled = true;
    private string siteUrlText = string.Empty;
    private string userName = string.Empty;
    private string password = string.Empty;
    private string enteredPassword = string.Empty;
    /// <summary>
    /// Starts non-empty, so ConnectSourceSharePoint's fallback message only replaces it after
    /// VerifyConnectParams has cleared it to an empty string.
    /// </summary>
    private string errorText = "Unable to connect to the site";
    /// <summary>
    /// Compared by UserCredentials; together with the "Stored Credential" text it means the
    /// password box holds a marker rather than a typed password.
    /// </summary>
    private string passwordBoxTag = "STORED_PROFILE_PASSWORD";
    private string authText = string.Empty;

    /// <summary>
    /// Replaced by LoadRecentSiteUrl with the contents of the settings file and written back by
    /// AddToRecentUrl through SaveAsync.
    /// </summary>
    internal RecentSiteUrl siteUrl = new RecentSiteUrl();

    #region Constructor and Destructor

    public SPCredentialViewModel()
    {
      // The factory collects the ArchiveSettings of each enumerated repository. If enumeration
      // throws, the error is logged and the settings gathered so far are returned, possibly none,
      // so the trial check in ConnectSourceSharePoint never sees that exception.
      this.allRepoSetings = new AsyncLazy<List<ArchiveSettings>>(async () =>
      {
        List<ArchiveSettings> allRepoSetings = new List<ArchiveSettings>();

        try
        {
          await ArchiveRepository.EnumerateReposAsync(a => allRepoSetings.Add(a.ArchiveSettings));
        }
        catch (Exception e)
        {
          ErrorLogger.GetLogger().WriteError(Guid.Empty, "SPCredentialViewModel", "GetAllRepoArchiveSettings", e.Message);
        }

        return allRepoSetings;
      }, System.Threading.LazyThreadSafetyMode.PublicationOnly);
    }

    /// <summary>
    /// With this owner set, a successful connect assigns the context to RepoViewModel and calls
    /// ManipulateUi, and the trial checks run.
    /// </summary>
    public SPCredentialViewModel(RepositoryPageViewModel repoViewModel)
      : this()
    {
      this.RepoViewModel = repoViewModel;
    }

    /// <summary>
    /// With this owner set, and no RepoViewModel, a successful connect assigns the context to
    /// ItemsToRestoreViewModel; the trial checks are skipped.
    /// </summary>
    public SPCredentialViewModel(ItemsToRestoreViewModel itemsToRestoreViewModel)
      : this()
    {
      this.ItemsToRestoreViewModel = itemsToRestoreViewModel;
    }

    #endregion Constructor and Destructor

    #region Commands
    public ICommand ConnectCommand
    {
      get
      {
        // Created once on first access; the async lambda awaits ConnectSourceSharePoint, which
        // catches its own exceptions and reports them through ErrorText.
        return connectCmd ?? (connectCmd = new RelayCommand(async (obj) => await ConnectSourceSharePoint()));
      }
    }

    public ICommand WindowLoad
    {
      get
      {
        return windowLoad ?? (windowLoad = new RelayCommand(obj => this.LoadProfiles()));
      }
    }

    /// <summary>
    /// Refills the profile list in place, so ProfileCollection and profiles refer to the same
    /// collection instance after the assignment below.
    /// </summary>
    private void LoadProfiles()
    {
      try
      {
        string oldProfile = this.ProfileText;
        this.profiles.Clear();
        var list = CredentialProvider.GetProfiles().ToList();
        list.ForEach((profile) => this.profiles.Add(profile));

        var domainUserName = string.Format(@"{0}\{1}", Environment.UserDomainName, Environment.UserName);
        if (this.profiles.Where(profile => profile.Equals(domainUserName, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault() == null)
        {
          this.profiles.Insert(0, domainUserName);
        }

        this.ProfileCollection = this.profiles;
        this.ProfileText = oldProfile;

        // Overwrites the profile restored just above with the Windows account. Since ProfileText
        // now equals winUserName, the second test always holds, so unless GetCredentials throws,
        // the password box shows the stored-credential marker.
        var winUserName = Environment.UserDomainName + "\\" + Environment.UserName;
        this.ProfileText = winUserName;
        if ((CredentialProvider.GetCredentials(ProfileText) != null)
           || string.Equals(winUserName, this.ProfileText, StringComparison.InvariantCultureIgnoreCase))
        {
          // The marker text and tag make UserCredentials select default or stored credentials
          // rather than treat the box text as a typed password.
          this.PasswordBoxText = "Stored Credential";
          this.PasswordBoxTag = "STORED_PROFILE_PASSWORD";
        }
      }
      catch (Exception ex)
      {
        ErrorLogger.GetLogger().WriteError(Guid.Empty, "SPCredentialViewModel", "LoadProfiles", ex.Message);
      }
    }

    /// <summary>
    /// Runs on a thread-pool thread through Task.Run and adds one ConnectedSitesStats entry per
    /// content-source URL not already listed, matching URLs exactly.
    /// </summary>
    internal async Task ConnectToItemSource(SnapshotsPageViewModel snapShotsViewModel)
    {
      await Task.Run(() =>
      {
        try
        {
          foreach (var contentSource in snapShotsViewModel.Repo.ArchiveSettings.ContentSources)
          {
            if (!string.IsNullOrWhiteSpace(contentSource.WebUrl))
            {
              // ShowRecentlyConnectedSites ends up reflecting the last source processed: with
              // sources "A" then a blank URL, it becomes true and then false, while an
              // already-listed URL leaves it unchanged.
              if (!this.ConnectedSites.Any(a => a.Url == contentSource.WebUrl) || this.ConnectedSites.Count() == 0)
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
              this.ShowRecentlyConnectedSites = false;
            }
          }
        }
        catch (Exception ex)
        {
          ErrorLogger.GetLogger().WriteError(Guid.Empty, "SPCredentialViewModel", "LoadConnectedSites", ex.Message);
        }
      });
    }

    private async Task ConnectSourceSharePoint()
    {
      try
      {
        // Disables the connect button and shows progress for the whole attempt; each early return
        // below restores both before leaving.
        this.IsConnectEnabled = false;
        this.LoadingProgressBar = true;
        // Clearing the context first means a failed attempt never leaves the previous site's
        // context in place.
        this.eclSource = null;

        if (await this.ConnectToSource())
        {
          // Cookie-based sign-in is used when ConnectToSource produced cookies and the dropdown is
          // not at index 0; otherwise the context is built from eclUserCredentials.
          if (this.eclClientContext != null && this.AuthenticationSelectedIndex != 0)
          {
            this.eclSource = await SPClaimsContext.CreateContextAsync(this.SiteUrlText, this.AuthenticationMode, this.eclClientContext);
          }
          else
          {
            this.eclSource = await SPClaimsContext.CreateContextAsync(this.SiteUrlText, this.AuthenticationMode, this.eclUserCredentials);
          }

          // Version checks run before anything is saved, so profiles and URLs of unsupported sites
          // are never added to the stored lists.
          if (this.eclSource.Version == SPVersionFamily.SP2007 || this.eclSource.Version == SPVersionFamily.SP2003)
          {
            this.ErrorText = this.eclSource.Version == SPVersionFamily.SP2007 ? "Dockit Archiver does not support SharePoint 2007 site." : "Dockit Archiver does not support SharePoint 2003 site.";
            this.ErrorVisibility = true;
            this.LoadingProgressBar = false;
            this.IsConnectEnabled = true;

            return;
          }
          // A usable connection needs a web with both Title and Url; only then is the profile
          // saved and the site added to the recent list.
          if (this.eclSource != null && this.eclSource.Web != null && this.eclSource.Web.Title != null && this.eclSource.Web.Url != null)
          {
            CredentialProvider.SaveCredentials(this.userName, this.password); //Save the profile
            await this.AddToRecentUrl(this.eclSource.Web.Url, this.eclSource.Web.Title);
          }
          else
          {
            this.ErrorText = "Unable to connect to the site '" + this.SiteUrlText + "' due to any ONE of the following reasons:" +
                                "\r\n                                1)  Incorrect User name or Password" +
                                "\r\n                                2)  Invalid Url" +
                                "\r\n                                3)  Insufficient permission" +
                                "\r\n                                4)  Invalid Office 365 or On Premises site.";
            this.ErrorVisibility = true;
            this.LoadingProgressBar = false;
            this.IsConnectEnabled = true;
            return;
          }

          // Only a site collection administrator may continue; the window stays open with the
          // message shown.
          if (!this.eclSource.IsSiteAdmin)
          {
            this.ErrorText = "The specified user is not a site collection administrator.Use different site.";
            this.ErrorVisibility = true;
            this.LoadingProgressBar = false;
            this.IsConnectEnabled = true;
            return;
          }

          #region Trial Restrictions

          // Trial limit: the first repository with any content source supplies the allowed site
          // ID. If that ID is "abc" and the connected site's ID is "def", the connection is
          // refused and RepoViewModel.Context is cleared.
          if (Core.Product.EvalType == Core.EvalTypes.SevenDaysTrial && this.RepoViewModel != null)
          {
            var allRepoSetings = await AllRepoSetings;
            var repoSetting = allRepoSetings.Where(m => m != null && m.ContentSources.Count() > 0).FirstOrDefault();

            if (repoSetting != null)
            {
              Core.Product.EvalSiteID = repoSetting.ContentSources.Select(m => m.SiteId).FirstOrDefault();

              if (Core.Product.EvalSiteID != null)
              {
                if (Core.Product.EvalSiteID != this.eclSource.Site.ID.ToString())
                {
                  this.ErrorText = "You can use only one site collection during the 15-day trial period.";
                  this.ErrorVisibility = true;
                  this.LoadingProgressBar = false;
                  this.IsConnectEnabled = true;
                  this.RepoViewModel.Context = null;
                  return;
                }
              }
            }

            // Second trial check: any archive item whose SiteID differs from the connected site's
            // ID refuses the connection, even when no repository setting supplied an ID.
            if (this.RepoViewModel.ArchiveItemsViewModel.ArchiveItems.Count() > 0 &&
                this.RepoViewModel.ArchiveItemsViewModel.ArchiveItems.Where(m => m.SiteID != this.eclSource.Site.ID.ToString()).Count() > 0)
            {
              this.ErrorText = "You can use only one site collection during the 15-day trial period.";
              this.ErrorVisibility = true;
              this.LoadingProgressBar = false;
              this.IsConnectEnabled = true;
              this.RepoViewModel.Context = null;
              return;
            }
          }

          #endregion

          // Repeats the save from above; AddToRecentUrl skips a URL and name pair that is already
          // listed, so the recent list gains no duplicate, though the file is saved again.
          if (this.eclSource != null && this.eclSource.Web != null && this.eclSource.Web.Title != null && this.eclSource.Web.Url != null)
          {
            CredentialProvider.SaveCredentials(this.userName, this.password); //Save the profile
            await this.AddToRecentUrl(this.eclSource.Web.Url, this.eclSource.Web.Title);
          }

          // RepoViewModel takes precedence when both owners are set; with neither, the context
          // stays only in Context.
          if (this.RepoViewModel != null)
          {
            this.RepoViewModel.Context = this.eclSource;
            this.RepoViewModel.ManipulateUi();
          }
          else if (this.ItemsToRestoreViewModel != null)
          {
            this.ItemsToRestoreViewModel.Context = this.eclSource;
          }

          // CloseWindow raises a change notification for the view; DialogResult raises none, so
          // the view has to read its value itself.
          this.CloseWindow = true;
          this.DialogResult = true;
        }
        else
        {
          // ConnectToSource returned false. ErrorText is either the specific validation message or
          // empty after a passed validation, in which case the general message below is used.
          this.CloseWindow = false;
          this.IsConnectEnabled = true;
          this.LoadingProgressBar = false;

          if (string.IsNullOrEmpty(this.ErrorText))
          {
            this.ErrorText = "Unable to connect to the site '" + this.SiteUrlText + "' due to any ONE of the following reasons:" +
                                "\r\n                                1)  Incorrect User name or Password" +
                                "\r\n                                2)  Invalid Url" +
                                "\r\n                                3)  Insufficient permission" +
                                "\r\n                                4)  Invalid Office 365 or On Premises site.";
          }

          this.ErrorVisibility = true;
        }
      }
      catch (Exception e1)
      {
        // Any exception in the attempt, including one from creating the context, is logged and
        // shown with the general message, and the window stays open.
        ErrorLogger.GetLogger().WriteError(Guid.Empty, "SPCredentialDialog", "ConnectSourceSharePoint", e1.Message);
        this.ErrorText = "Unable to connect to the site '" + this.SiteUrlText + "' due to any ONE of the following reasons:" +
                              "\r\n                                1)  Incorrect User name or Password" +
                              "\r\n                                2)  Invalid Url" +
                              "\r\n                                3)  Insufficient permission" +
                              "\r\n                                4)  Invalid Office 365 or On Premises site.";
        this.ErrorVisibility = true;
        this.LoadingProgressBar = false;
        this.IsConnectEnabled = true;
      }
    }

    /// <summary>
    /// Gets or sets the Client Context
    /// </summary>
    public SPClaimsContext Context { get => eclSource; set => eclSource = value; }
    #endregion Commands

    #region Properties

    /// <summary>
    /// Reflects the mode set by the last ConnectToSource call, not the dropdown's current
    /// selection.
    /// </summary>
    public SPAuthenticationMode AuthenticationMode
    {
      get
      {
        return this.authMode;
      }
    }
    public string UserName { get { return userName; } }
    public RepositoryPageViewModel RepoViewModel { get => repoViewModel; set => repoViewModel = value; }
    public ItemsToRestoreViewModel ItemsToRestoreViewModel { get => itemsToRestoreViewModel; set => itemsToRestoreViewModel = value; }
    public ObservableCollection<ConnectedSitesStats> ConnectedSites
    {
      get
      {
        return connectedSites;
      }
      set
      {
        connectedSites = value;
        NotifyPropertyChanged("ConnectedSites");
      }
    }

    /// <summary>
    /// Contains the recently connected Site Url
    /// </summary>
    public ObservableCollection<string> SiteUrlCollection
    {
      get
      {
        return siteUrlCollection;
      }
      set
      {
        siteUrlCollection = value; NotifyPropertyChanged("SiteUrlCollection");
      }
    }

    /// <summary>
    /// Gets or Sets the Profile Collection
    /// </summary>
    public ObservableCollection<string> ProfileCollection
    {
      get
      {
        return this.profileCollection;
      }
      set
      {
        this.profileCollection = value;
        NotifyPropertyChanged("ProfileCollection");
      }
    }

    /// <summary>
    /// Gets or Sets the Connect Button
    /// </summary>
    public bool IsConnectEnabled
    {
      get { return this.isEnabled; }
      set { this.isEnabled = value; NotifyPropertyChanged("IsConnectEnabled"); }
    }

    /// <summary>
    /// Gets or Sets the ProgressBar Visiblity
    /// </summary>
    public bool LoadingProgressBar
    {
      get
      {
        return this.isLoading;
      }
      set
      {
        this.isLoading = value; NotifyPropertyChanged("LoadingProgressBar");
      }
    }

    /// <summary>
    /// Gets or Sets the SiteUrlText
    /// </summary>
    public string SiteUrlText
    {
      get { return this.siteUrlText; }
      set { this.siteUrlText = value; NotifyPropertyChanged("SiteUrlText"); }
    }

    /// <summary>
    /// Gets or Sets the SelectedIndex of AuthenticationDropDown
    /// </summary>
    public int AuthenticationSelectedIndex
    {
      get
      {
        return this.authenticationSelectedIndex;
      }
      set
      {
        this.authenticationSelectedIndex = value; NotifyPropertyChanged("AuthenticationSelectedIndex");
      }
    }

    /// <summary>
    /// Gets or Sets the PasswordBoxText Value
    /// </summary>
    public string PasswordBoxText
    {
      get
      {
        return this.enteredPassword;
      }
      set
      {
        this.enteredPassword = value; NotifyPropertyChanged("PasswordBoxText");
      }
    }

    /// <summary>
    /// Gets or Sets the ProfileText
    /// </summary>
    public string ProfileText
    {
      get { return this.enteredUserName; }
      set
      {
        this.enteredUserName = value;
        NotifyPropertyChanged("ProfileText");
      }
    }

    /// <summary>
    /// Gets or Sets the ErrorVisibilty
    /// </summary>
    public bool ErrorVisibility
    {
      get { return this.errorVisibility; }

      set { this.errorVisibility = value; NotifyPropertyChanged("ErrorVisibility"); }
    }

    /// <summary>
    /// Gets or Sets the Error Text
    /// </summary>
    public string ErrorText
    {
      get { return this.errorText; }
      set { this.errorText = value; NotifyPropertyChanged("ErrorText"); }
    }

    /// <summary>
    /// Gets or sets the password box tag.
    /// </summary>
    public string PasswordBoxTag
    {
      get
      {
        return this.passwordBoxTag;
      }
      set
      {
        this.passwordBoxTag = value;
        NotifyPropertyChanged("PasswordBoxTag");
      }
    }

    /// <summary>
    /// Gets or Sets the CloseWindow flag
    /// </summary>
    public bool CloseWindow
    {
      get { return this.closeWindow; }
      set { this.closeWindow = value; NotifyPropertyChanged("CloseWindow"); }
    }

    /// <summary>
    /// Gets or Sets the DialogResult
    /// </summary>
    public bool DialogResult
    {
      get { return this.dialogResult; }
      set { this.dialogResult = value; }
    }

    /// <summary>
    /// Gets or Sets the ShowRecentlyConnectedSites.
    /// </summary>
    public bool ShowRecentlyConnectedSites
    {
      get
      {
        return this.showRecentSites;
      }
      set
      {
        this.showRecentSites = value; NotifyPropertyChanged("ShowRecentlyConnectedSites");
      }
    }

    /// <summary>
    /// Gets or Sets the AuthText.
    /// </summary>
    public string AuthText
    {
      get { return this.authText; }
      set { this.authText = value; NotifyPropertyChanged("AuthText"); }
    }

    /// <summary>
    /// Gets or Sets whether the Site Url field has the focus.
    /// </summary>
    public bool IsSiteUrlFocused
    {
      get { return this.isSiteUrlFocused; }
      set { this.isSiteUrlFocused = value; NotifyPropertyChanged("IsSiteUrlFocused"); }
    }

    /// <summary>
    /// Gets or Sets whether the Authentication field has the focus.
    /// </summary>
    public bool IsAuthenticationFocused
    {
      get { return this.isAuthenticationFocused; }
      set { this.isAuthenticationFocused = value; NotifyPropertyChanged("IsAuthenticationFocused"); }
    }

    /// <summary>
    /// Gets or Sets whether the User Name field has the focus.
    /// </summary>
    public bool IsUserNameFocused
    {
      get { return this.isUserNameFocused; }
      set { this.isUserNameFocused = value; NotifyPropertyChanged("IsUserNameFocused"); }
    }

    /// <summary>
    /// Gets or Sets whether the Password field has the focus.
    /// </summary>
    public bool IsPasswordFocused
    {
      get { return this.isPasswordFocused; }
      set { this.isPasswordFocused = value; NotifyPropertyChanged("IsPasswordFocused"); }
    }

    public RestoreItemsPageViewModel RestoreItemsViewModel { get => restoreItemsViewModel; set => restoreItemsViewModel = value; }

    /// <summary>
    /// The first read starts the lazy repository enumeration; ConnectSourceSharePoint awaits it
    /// only during the trial check.
    /// </summary>
    private Task<List<ArchiveSettings>> AllRepoSetings
    {
      get
      {
        return this.allRepoSetings.Value;
      }
    }

    /// <summary>
    /// Gets Credentials
    /// </summary>
    private ICredentials UserCredentials
    {
      // Each read copies PasswordBoxText into a new SecureString one character at a time. The
      // branches below choose, in order, the default Windows credentials, the stored profile
      // credentials, or a NetworkCredential built from the typed user name and password.
      get
      {
        string profileName = string.Empty;
        string domain = string.Empty;

        System.Security.SecureString securePassword = new System.Security.SecureString();
        foreach (char c in PasswordBoxText)
          securePassword.AppendChar(c);

        // When the profile is the current Windows account and the box shows "Stored Credential"
        // (case-insensitive), the process's own credentials are used and no password is read.
        if (string.Equals(Environment.UserDomainName + "\\" + Environment.UserName, this.ProfileText, StringComparison.InvariantCultureIgnoreCase) &&
              string.Compare("Stored Credential", this.PasswordBoxText, StringComparison.InvariantCultureIgnoreCase) == 0)
        {
          return CredentialCache.DefaultCredentials;
        }
        else if (string.Compare(PasswordBoxTag, "STORED_PROFILE_PASSWORD", StringComparison.InvariantCultureIgnoreCase) == 0 &&
            string.Compare("Stored Credential", this.PasswordBoxText, StringComparison.InvariantCultureIgnoreCase) == 0)
        {
          // A stored profile is looked up by name. If the provider hands back the default
          // credentials, a NetworkCredential is built from the parsed profile name and domain
          // instead.
          var credentials = CredentialProvider.GetCredentials(ProfileText);

          if (credentials == CredentialCache.DefaultCredentials)
          {
            // TryParseUserName separates the profile text into user and domain. If that fails, the
            // default credentials are used and a warning is logged.
            if (CredentialProvider.TryParseUserName(ProfileText.Trim(), ref profileName, ref domain))
            {
              credentials = new NetworkCredential(profileName, securePassword, domain);
            }
            else
            {
              ErrorLogger.GetLogger().WriteWarning(Guid.Empty, "SPCredentialDialog", "Credentials", "Error parsing username - default credentials");
              credentials = CredentialCache.DefaultCredentials;
            }
          }

          return credentials;
        }
        else
        {
          // Otherwise the profile text is split into user and domain; if that fails, a warning is
          // logged and the default credentials are returned.
          if (CredentialProvider.TryParseUserName(ProfileText.Trim(), ref profileName, ref domain))
          {
            return new NetworkCredential(profileName, securePassword, domain);
          }
          else
          {
            ErrorLogger.GetLogger().WriteWarning(Guid.Empty, "CredentialDialog", "Credentials", "Error parsing username - default credentials");
            return CredentialCache.DefaultCredentials;
          }
        }
      }
      set
      {
        this.UserCredentials = value;
      }
    }
    #endregion Properties

    #region Methods

    /// <summary>
    /// Validate the connect parameter.
    /// </summary>
    private bool VerifyConnectParams()
    {
      // Fields are checked in order URL, authentication text, profile and password. The first
      // empty one sets its message and focus flag and returns false, so with only AuthText empty
      // the user sees "Select the Authentication" and the later fields are not checked.
      try
      {
        this.ErrorVisibility = false;

        if (string.IsNullOrEmpty(this.SiteUrlText))
        {
          this.ErrorVisibility = true;
          this.ErrorText = "Enter the Url";
          this.IsSiteUrlFocused = true;
          return false;
        }
        if (string.IsNullOrEmpty(this.AuthText))
        {
          this.ErrorVisibility = true;
          this.ErrorText = "Select the Authentication";
          this.IsAuthenticationFocused = true;
          return false;
        }
        if (string.IsNullOrEmpty(this.ProfileText))
        {
          this.ErrorVisibility = true;
          this.ErrorText = "Enter the User Name";
          this.IsUserNameFocused = true;
          return false;
        }
        if (string.IsNullOrEmpty(this.PasswordBoxText))
        {
          this.ErrorVisibility = true;
          this.ErrorText = "Enter the Password";
          this.IsPasswordFocused = true;
          return false;
        }
        if (this.AuthenticationSelectedIndex != (int)SPAuthenticationMode.Basic)
        {
          if (this.ProfileText == "")
            return false;
          if (this.PasswordBoxText == "")
            return false;
        }
        // An empty ErrorText after a successful check lets ConnectSourceSharePoint tell a later
        // connection failure apart from a validation failure.
        this.ErrorText = string.Empty;

        return true;
      }
      catch (Exception e)
      {
        ErrorLogger.GetLogger().WriteError(Guid.Empty, "SPCredentialDialog", "Validate", e.Message);
        return false;
      }
    }

    /// <summary>
    /// Connect to Client Context.
    /// </summary>
    private async Task<bool> ConnectToSource()
    {
      try
      {
        // Both outputs are reset so that switching modes never reuses the previous attempt's
        // cookies or credentials.
        this.eclClientContext = null;
        this.eclUserCredentials = null;

        if (this.VerifyConnectParams() == false)
          return false;

        // The dropdown index is cast directly to SPAuthenticationMode, so the dropdown's item
        // order has to match the enum's values.
        this.authMode = (SPAuthenticationMode)this.AuthenticationSelectedIndex;

        if (this.authMode == SPAuthenticationMode.Cloud)
        {
          // Cloud sign-in fills only the cookie container and leaves eclUserCredentials null;
          // success needs a non-empty user name.
          var nCredential = (NetworkCredential)this.UserCredentials;
          MsOnlineClaimsHelper msOnlnClaimsHelper = new MsOnlineClaimsHelper(this.SiteUrlText, nCredential.UserName, nCredential.Password);
          this.eclClientContext = msOnlnClaimsHelper.CookieContainer;
          this.userName = nCredential.UserName;
          this.password = nCredential.Password;
          if (nCredential.UserName != "")
          {
            ErrorLogger.GetLogger().WriteLine(Guid.Empty, "ConnectToSource", "CloudIdentity", nCredential.UserName);
            return true;
          }
        }
        else if (this.authMode == SPAuthenticationMode.FormsBased)
        {
          // Forms mode keeps both the forms cookie and the network credential; UserCredentials is
          // read twice, each read building a fresh credential.
          var cookie = SPClaimsContext.GetCookie(this.SiteUrlText, this.AuthenticationMode, this.UserCredentials);

          this.eclClientContext = new CookieContainer();
          this.eclClientContext.Add(cookie);

          var networkCredential = (NetworkCredential)(this.UserCredentials);
          this.userName = networkCredential.UserName;
          this.password = networkCredential.Password;
          this.eclUserCredentials = networkCredential;

          if (networkCredential.UserName != "" && networkCredential.Password != "")
          {
            ErrorLogger.GetLogger().WriteLine(Guid.Empty, "ConnectToSource", "Forms", networkCredential.UserName);
            return true;
          }
        }
        else if (this.authMode == SPAuthenticationMode.Default)
        {
          var networkCredential = (NetworkCredential)(this.UserCredentials);
          this.userName = string.Format(@"{0}\{1}", networkCredential.Domain, networkCredential.UserName);
          this.password = networkCredential.Password;
          this.eclUserCredentials = networkCredential;
          if (networkCredential.UserName != "" && networkCredential.Password != "")
          {
            ErrorLogger.GetLogger().WriteLine(Guid.Empty, "ConnectToSource", "Windows", networkCredential.UserName);
            return true;
          }
        }
        else
        {
          // Every other mode relies on cookies obtained for the site URL; a null container counts
          // as failure.
          this.eclClientContext = await SPClaimsContext.GetCookiesAsync(this.SiteUrlText, true);

          if (this.eclClientContext != null)
          {
            ErrorLogger.GetLogger().WriteLine(Guid.Empty, "ConnectToSource", "Cookie Based Authentication");
            return true;
          }
        }
      }
      catch (Exception e)
      {
        ErrorLogger.GetLogger().WriteError(Guid.Empty, "SPCredentialDialog", "ConnectToSource", e.Message);
        return false;
      }

      // Reached when a mode's user name or password check fails, leaving ErrorText as
      // VerifyConnectParams left it.
      return false;
    }

    /// <summary>
    /// Adds the Url and Site name to the recent sites unless already present, then saves them.
    /// </summary>
    /// <param name="url">Url</param>
    /// <param name="name">Site name</param>
    internal async Task AddToRecentUrl(string url, string name)
    {
      try
      {
        // Recreates the holder if it is null, so a save works even when LoadRecentSiteUrl has not
        // run.
        if (this.siteUrl == null)
        {
          this.siteUrl = new RecentSiteUrl();
        }

        // An entry is skipped only when both URL and site name match case-insensitively; the same
        // URL under a different name is added as a new entry.
        if (this.siteUrl.RecentSourceSites.FirstOrDefault(a => a.SiteUrl.Equals(url, StringComparison.InvariantCultureIgnoreCase) && a.SiteName.Equals(name, StringComparison.InvariantCultureIgnoreCase)) == null)
        {
          this.siteUrl.RecentSourceSites.Add(new RecentSourceSiteItem() { SiteUrl = url, SiteName = name });
        }
      }
      catch (Exception e)
      {
        ErrorLogger.GetLogger().WriteError(Guid.Empty, "SPCredentialDialog", "AddToRecentUrl", e.Message);
      }

      // The save runs outside the try, so its exceptions reach the caller, where
      // ConnectSourceSharePoint's own catch handles them.
      await this.siteUrl.SaveAsync();
    }

    internal async Task LoadRecentSiteUrl()
    {
      // Loading the file from the settings folder is outside the try, so a load failure propagates
      // to the caller and ends this method before the lists change.
      this.siteUrl = await RecentSiteUrl.LoadProjectAsync(Path.Combine(Core.Product.SettingsFolder, "RecentUrls.xml"));

      try
      {
        // Source sites are listed before the other recent sites; blank URLs are skipped, and a URL
        // present in both lists appears twice.
        this.SiteUrlCollection.Clear();

        foreach (var url in this.siteUrl.RecentSourceSites)
        {
          if (!string.IsNullOrEmpty(url.SiteUrl))
          {
            this.SiteUrlCollection.Add(url.SiteUrl);
          }
        }

        foreach (var url in this.siteUrl.RecentSites)
        {
          if (!string.IsNullOrEmpty(url.SiteUrl))
          {
            this.SiteUrlCollection.Add(url.SiteUrl);
          }
        }
      }
      catch (Exception ex)
      {
        ErrorLogger.GetLogger().WriteError(Guid.NewGuid(), "SPCredentialDialog", "LoadRecentSiteUrl", ex.Message);
      }
    }

    #endregion Methods
  }
}
