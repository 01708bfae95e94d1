/*
 * Holds the state of a URL selection page for an archive job. The second constructor copies the
 * user name, admin URL, personal URL and admin flag from the M365Context of the
 * ArchiveSelectionPageViewModel it receives. It then presets one pair of flags according to the
 * job type. Every public setter raises a change notification, while the constructor writes the
 * fields directly and raises none. LoadRootSiteUrl only reports whether RootSiteUrl has been
 * filled in by some caller. SiteCollectionInfo is a separate title/URL/description holder.
 */
using Core.ViewModel;
using Core.Archive.Models;
using System;
using System.Windows;
using Microsoft.SharePoint.Client;

namespace Manager.ViewModel
{
    public class UrlSelectionPageViewModel : ViewModelBase
    {
        #region Public Member variables
        /// <summary>
        /// Set only by the second constructor and exposed read-only through ArchiveSelectionVM;
        /// with the parameterless constructor it stays null.
        /// </summary>
        private ArchiveSelectionPageViewModel _archivePageVM;
        private string _userName;
        private string _adminUrl;
        private string _personalUrl;
        private string _rootSiteUrl;
        private bool _isAdmin;
        private bool _isOneDriveChecked;
        private bool _isChecked=false;
        private bool _showMessageText;
        private bool _loadingProgressBar;
        private string _messageText;
        private bool _isOnline;
        private bool _isOneDrive;
        

        
        #endregion
        #region Constructor
        public UrlSelectionPageViewModel()
        {

        }
        /// <summary>
        /// The vm argument itself must not be null, because vm.M365Context is read without a null
        /// check. A null context is logged and construction continues, leaving the three strings
        /// null and IsAdmin false.
        /// </summary>
        public UrlSelectionPageViewModel(ArchiveSelectionPageViewModel vm, ArchiveJobType type) : this()
        {
            _archivePageVM = vm;
            if (vm.M365Context == null)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "UrlSelectionPageViewModel", "UrlSelectionPageViewModel", new string[] { "Microsoft 365 context is null" });
            }
            _userName = vm.M365Context?.UserName;
            _adminUrl = vm.M365Context?.AdminUrl;
            _personalUrl = vm.M365Context?.PersonalUrl;
            // The null-conditional read yields a nullable bool, so a missing context is turned
            // into false here.
            _isAdmin = vm.M365Context?.IsAdmin ?? false;
            // Example: an OneDrive job with an admin context sets IsOneDriveChecked and IsOneDrive
            // to true and leaves IsChecked and IsOnline false. Any job type other than the three
            // named leaves all four flags false.
            if (type == ArchiveJobType.Office365 || type == ArchiveJobType.PersonalSite)
            {
                // The checkbox starts ticked only for admins, while IsOnline is set for both of
                // these job types whatever the admin flag.
                _isChecked = _isAdmin;
                _isOnline = true;
            }
            else if (type == ArchiveJobType.OneDrive)
            {
                _isOneDriveChecked = _isAdmin;
                _isOneDrive = true;
            }
        }
        #endregion
        #region Public Property Definition
        public string UserName
        {
            get
            {
                return _userName;
            }
            set
            {
                _userName = value;
                NotifyPropertyChanged("UserName");
            }
        }
        public string AdminUrl
        {
            get
            {
                return _adminUrl;
            }
            set
            {
                _adminUrl = value;
                NotifyPropertyChanged("AdminUrl");
            }
        }
        public string PersonalUrl
        {
            get
            {
                return _personalUrl;
            }
            set
            {
                _personalUrl = value;
                NotifyPropertyChanged("PersonalUrl");
            }
        }
        /// <summary>
        /// The constructor never sets this, so it stays null until a caller assigns it, and
        /// LoadRootSiteUrl returns false until then.
        /// </summary>
        public string RootSiteUrl
        {
            get
            {
                return _rootSiteUrl;
            }
            set
            {
                _rootSiteUrl = value;
                NotifyPropertyChanged("RootSiteUrl");
            }
        }
        public bool IsAdmin
        {
            get
            {
                return _isAdmin;
            }
            set
            {
                _isAdmin = value;
                NotifyPropertyChanged("IsAdmin");
            }
        }
        public bool IsOneDriveChecked
        {
            get
            {
                return _isOneDriveChecked;
            }
            set
            {
                _isOneDriveChecked = value;
                NotifyPropertyChanged("IsOneDriveChecked");
            }
        }
        public bool IsChecked
        {
            get
            {
                return _isChecked;
            }
            set
            {
                _isChecked = value;
                NotifyPropertyChanged("IsChecked");
            }
        }
        /// <summary>
        /// This, LoadingProgressBar and MessageText are changed only through their setters; nothing
        /// in this class writes them.
        /// </summary>
        public bool ShowMessageText
        {
            get
            {
                return _showMessageText;
            }
            set
            {
                _showMessageText = value;
                NotifyPropertyChanged("ShowMessageText");
            }
        }
        public bool LoadingProgressBar
        {
            get
            {
                return _loadingProgressBar;
            }
            set
            {
                _loadingProgressBar = value;
                NotifyPropertyChanged("LoadingProgressBar");
            }
        }
        public string MessageText
        {
            get
            {
                return _messageText;
            }
            set
            {
                _messageText = value;
                NotifyPropertyChanged("MessageText");
            }
        }
        public bool IsOnline
        {
            get
            {
                return _isOnline;
            }
            set
            {
                _isOnline = value;
                NotifyPropertyChanged("IsOnline");
            }
        }
        public bool IsOneDrive
        {
            get
            {
                return _isOneDrive;
            }
            set
            {
                _isOneDrive = value;
                NotifyPropertyChanged("IsOneDrive");
            }
        }
        /// <summary>
        /// Read-only with no notification, so a view bound to it sees only the instance given to
        /// the constructor.
        /// </summary>
        public ArchiveSelectionPageViewModel ArchiveSelectionVM
        {
            get
            {
                return _archivePageVM;
            }
        }
        #endregion
        #region Private Methods
        /// <summary>
        /// To check whether the root site url is available
        /// </summary>
        /// <returns></returns>
        internal bool LoadRootSiteUrl()
        {
            // Loads nothing. It returns true when RootSiteUrl is neither null nor empty, so a
            // whitespace-only string such as " " still counts as available.
            if (string.IsNullOrEmpty(RootSiteUrl))
            {
                return false;
            }
            else
            {
                return true;
            }
        }

        #endregion
    }

    /// <summary>
    /// A plain data holder with no change notification, so edits after binding are not announced.
    /// </summary>
    public class SiteCollectionInfo
    {
        public string Title { get; set; }
        public string Url { get; set; }
        public string Description { get; set; }
    }
}
