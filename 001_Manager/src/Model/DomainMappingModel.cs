/*
 * Represents one row of a source-to-target domain mapping as notifying properties, together with
 * lists of candidate entries to pick from. Every setter stores the value and then calls the
 * inherited OnPropertyChanged with a hand-written name, unconditionally, so repeated equal
 * assignments notify again. The candidate lists are collections of this same type, so one class
 * serves both as a mapping row and as an entry inside another row's lists.
 */
using System.Collections.ObjectModel;

namespace Manager.Model
{
    public class DomainMappingModel : Core.ViewModel.ViewModelBase
    {
        private string sourceDomainName = string.Empty;
        public string SourceDomainName
        {
            get
            {
                return sourceDomainName;
            }
            set
            {
                sourceDomainName = value;
                OnPropertyChanged("SourceDomainName");
            }
        }

        private string targetDomainName = string.Empty;
        public string TargetDomainName
        {
            get
            {
                return targetDomainName;
            }
            set
            {
                targetDomainName = value;
                OnPropertyChanged("TargetDomainName");
            }
        }

        /// <summary>
        /// Row position and the last-row flag are plain stored values; nothing here keeps them
        /// consistent with a row's actual place in any list, so code that reorders rows must reset
        /// them.
        /// </summary>
        private int _rowIndex;
        public int RowIndex
        {
            get
            {
                return _rowIndex;
            }
            set
            {
                _rowIndex = value;
                OnPropertyChanged("RowIndex");
            }
        }

        private bool _isLastItem = false;
        public bool IsLastItem
        {
            get
            {
                return _isLastItem;
            }
            set
            {
                _isLastItem = value;
                OnPropertyChanged("IsLastItem");
            }
        }

        private bool _canEdit = false;
        public bool CanEdit
        {
            get
            {
                return _canEdit;
            }
            set
            {
                _canEdit = value;
                OnPropertyChanged("CanEdit");
            }
        }

        /// <summary>
        /// Both lists start as empty, non-null collections. Adding or removing items changes them
        /// in place and does not pass through this setter, so only replacing the whole collection
        /// raises the SourceDomains or TargetDomains notification.
        /// </summary>
        private ObservableCollection<DomainMappingModel> _sourceDomains = new ObservableCollection<DomainMappingModel>();
        public ObservableCollection<DomainMappingModel> SourceDomains
        {
            get
            {
                return _sourceDomains;
            }
            set
            {
                _sourceDomains = value;
                OnPropertyChanged("SourceDomains");
            }
        }

        private ObservableCollection<DomainMappingModel> _targetDomains = new ObservableCollection<DomainMappingModel>();
        public ObservableCollection<DomainMappingModel> TargetDomains
        {
            get
            {
                return _targetDomains;
            }
            set
            {
                _targetDomains = value;
                OnPropertyChanged("TargetDomains");
            }
        }

        private bool _IsdomainChecked = false;
        public bool IsdomainChecked
        {
            get
            {
                return _IsdomainChecked;
            }
            set
            {
                _IsdomainChecked = value;
                OnPropertyChanged("IsdomainChecked");
            }
        }

        /// <summary>
        /// Defaults to true, while every other flag in this class defaults to false.
        /// </summary>
        private bool _isSourceDomainEnabled = true;
        public bool IsSourceDomainEnabled
        {
            get
            {
                return _isSourceDomainEnabled;
            }
            set
            {
                _isSourceDomainEnabled = value;
                OnPropertyChanged("IsSourceDomainEnabled");
            }
        }
    }
}
