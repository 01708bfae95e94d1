/*
 * Notification view model that carries an editable action caption, defaulting to a folder-access
 * prompt; changing the caption raises an ActionText change notification for bound views.
 */
using Core;

namespace Manager.ViewModel
{
    public class PermissionNotificationViewModel : DefaultNotificationViewModel
    {
        string actionText;
        public PermissionNotificationViewModel()
        {
            this.actionText = "Click here to access folder";
        }

        public string ActionText
        {
            get { return actionText; }
            set
            {
                actionText = value;
                NotifyPropertyChanged("ActionText");
            }
        }
    }
}
