/*
 * Backs a notification that can be closed. It has a header that starts as "Notification" and a
 * message text, and both raise change notifications. CloseMessageCommand clears the text and
 * leaves the header as it is.
 */
using System.Windows.Input;
using Core.ViewModel;

namespace Manager.ViewModel
{
    public class DefaultNotificationViewModel : Core.ViewModel.ViewModelBase
    {
        #region Members

        private string mMessageHead = "Notification";
        private string mMessageText = string.Empty;
        private RelayCommand mCloseMessageCommand;
        #endregion

        #region Constructors
        public DefaultNotificationViewModel()
        {
        }
        #endregion

        #region Publics
        /// <summary>
        /// Gets or sets notification message header.
        /// </summary>
        public string MessageHead
        {
            get { return mMessageHead; }
            set
            {
                mMessageHead = value;
                OnPropertyChanged(nameof(MessageHead));
            }
        }

        /// <summary>
        /// Gets or sets notification message text.
        /// </summary>
        public string MessageText
        {
            get { return mMessageText; }
            set
            {
                mMessageText = value;
                OnPropertyChanged(nameof(MessageText));
            }
        }
        #endregion

        #region Commands

        /// <summary>
        /// Gets the command for close notification message.
        /// </summary>
        public ICommand CloseMessageCommand
        {
            get
            {
                // Created once on first access; the command parameter is ignored.
                return this.mCloseMessageCommand ?? (this.mCloseMessageCommand = new RelayCommand((obj) => 
                {
                    // Going through the property rather than the field raises PropertyChanged,
                    // which tells the view the message is now empty.
                    this.MessageText = string.Empty;
                    return;
                }));
            }
        }

        #endregion
    }
}
