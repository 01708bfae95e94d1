/*
 * Notification view model that carries an editable action caption, defaulting to a prompt to view
 * restore items; changing the caption raises an ActionText change notification.
 */
using Core;

namespace Manager.ViewModel
{
    public class RestoreNotificationViewModel : DefaultNotificationViewModel
    {
        string actionText;
        public RestoreNotificationViewModel()
        {
            this.actionText = "Click here to view restore items";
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
