/*
 * Holds main-window state: status text, back and next availability, flyout visibility, and a pop
 * message with its own open flag, plus a side bar and a notification view model created in the
 * constructor. Each setter stores the value and then calls OnPropertyChanged, without comparing
 * old and new values, so assigning the same value still notifies.
 */
using Core.ViewModel;

namespace Manager.ViewModel
{
    /// <summary>
    ///     View model for the Main page
    /// </summary>
    public class MainViewModel : ViewModelBase
    {
        private AppSideBarViewModel appSideBarViewModel;
        private bool canBack;
        private bool canNext;
        private bool isFlyoutVisible;
        private bool isPopMessageOpen;
        private DefaultNotificationViewModel notificationViewModel;
        private string popMessage;
        private string statusText;

        public MainViewModel()
        {
            // The constructor writes fields directly, so no change notification is raised while
            // the object is built.
            statusText = "Loading...";
            appSideBarViewModel = new AppSideBarViewModel();
            notificationViewModel = new DefaultNotificationViewModel();
            // The pop message starts as an empty string rather than null.
            popMessage = string.Empty;
            isPopMessageOpen = false;
        }

        public AppSideBarViewModel SideBarViewModel
        {
            get => appSideBarViewModel;
            set
            {
                appSideBarViewModel = value;
                OnPropertyChanged();
            }
        }

        public string StatusText
        {
            get => statusText;
            set
            {
                statusText = value;
                OnPropertyChanged();
            }
        }

        public DefaultNotificationViewModel NotificationViewModel
        {
            get => notificationViewModel;
            set
            {
                notificationViewModel = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// CanBack and CanNext are plain flags; nothing in this class derives them, so whoever
        /// drives navigation must set them.
        /// </summary>
        public bool CanBack
        {
            get => canBack;
            set
            {
                canBack = value;
                OnPropertyChanged();
            }
        }

        public bool CanNext
        {
            get => canNext;
            set
            {
                canNext = value;
                OnPropertyChanged();
            }
        }

        public bool IsFlyoutVisible
        {
            get => isFlyoutVisible;
            set
            {
                isFlyoutVisible = value;
                OnPropertyChanged();
            }
        }

        public string PopMessage
        {
            get => popMessage;
            set
            {
                popMessage = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// The open flag is independent of PopMessage: setting the message does not open it, and
        /// closing leaves the text in place.
        /// </summary>
        public bool IsPopMessageOpen
        {
            get => isPopMessageOpen;
            set
            {
                isPopMessageOpen = value;
                OnPropertyChanged();
            }
        }
    }
}
