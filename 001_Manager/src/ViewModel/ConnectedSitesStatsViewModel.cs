/*
 * Holds bindable item models for the views. ConnectedSitesStats carries a site URL, a profile name
 * and an authentication mode as plain auto-properties. TeamReplyMessageItemModel carries one
 * reply's sender, text, timestamp, attachment list and attachment-visibility flag. Each of its
 * setters stores the value first and then calls the inherited NotifyPropertyChanged with the
 * property's own name. The two attachment classes are bare name/path pairs and raise no
 * notifications.
 */
using System.Collections.ObjectModel;
using Pelvera.SharePoint.Core;

namespace Manager.ViewModel
{
    /// <summary>
    /// Its auto-properties never call NotifyPropertyChanged, so a change made after a view has read
    /// a value is not announced.
    /// </summary>
    public class ConnectedSitesStats : Core.ViewModel.ViewModelBase
    {
        #region Property member definition
        public string Url { get; set; }
        public string ProfileName { get; set; }
        public SPAuthenticationMode Mode { get; set; }
        #endregion

        #region Constructor
        public ConnectedSitesStats()
        {
                
        }
        #endregion
    }
    public class TeamReplyMessageItemModel : Core.ViewModel.ViewModelBase
    {
        /// <summary>
        /// Property member definition
        /// </summary>
        private string _ReplyFrom = string.Empty;
        private string _ReplyContent = string.Empty;
        private string _ReplyTimeStamp = string.Empty;
        /// <summary>
        /// The constructor fills this field, so it starts as an empty collection rather than null;
        /// only the ReplyAttachments setter can replace it or set it to null.
        /// </summary>
        private ObservableCollection<ChannelReplyAttachmentItemModel> _ReplyAttachments;
        private bool _ShowReplyAttachments = false;

        public TeamReplyMessageItemModel()
        {
            // The collection is created up front so callers can add to ReplyAttachments without
            // first checking it for null.
            _ReplyAttachments = new ObservableCollection<ChannelReplyAttachmentItemModel>();
        }
        public string ReplyFrom
        {
            get
            {
                return _ReplyFrom;
            }
            set
            {
                _ReplyFrom = value;
                NotifyPropertyChanged("ReplyFrom");
            }
        }
        public string ReplyTimeStamp
        {
            get
            {
                return _ReplyTimeStamp;
            }
            set
            {
                _ReplyTimeStamp = value;
                NotifyPropertyChanged("ReplyTimeStamp");
            }
        }
        public string ReplyContent
        {
            get
            {
                return _ReplyContent;
            }
            set
            {
                _ReplyContent = value;
                NotifyPropertyChanged("ReplyContent");
            }
        }
        /// <summary>
        /// This flag is independent of ReplyAttachments: nothing here sets it when attachments are
        /// added, so the code that fills the list must also set this flag.
        /// </summary>
        public bool ShowReplyAttachments
        {
            get
            {
                return _ShowReplyAttachments;
            }
            set
            {
                _ShowReplyAttachments = value;
                NotifyPropertyChanged("ShowReplyAttachments");
            }
        }
        public ObservableCollection<ChannelReplyAttachmentItemModel> ReplyAttachments
        {
            get
            {
                return _ReplyAttachments;
            }
            // The notification fires only when the whole collection is swapped; adding to or
            // removing from the existing instance relies on the ObservableCollection's own change
            // events.
            set
            {
                _ReplyAttachments = value;
                NotifyPropertyChanged("ReplyAttachments");
            }
        }
    }
    /// <summary>
    /// A plain data holder that does not derive from ViewModelBase, so edits to its properties
    /// raise no change events.
    /// </summary>
    public class ChannelAttachmentItemModel
    {
        public string AttachmentName { get; set; }
        public string AttachmentPath { get; set; }
    }
    /// <summary>
    /// Element type of TeamReplyMessageItemModel.ReplyAttachments; like the class above, it does
    /// not notify on change.
    /// </summary>
    public class ChannelReplyAttachmentItemModel
    {
        public string ReplyAttachmentName { get; set; }
        public string ReplyAttachmentPath { get; set; }
    }
}
