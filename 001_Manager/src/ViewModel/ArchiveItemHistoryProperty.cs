using Core.ViewModel;
using System;

namespace Manager.ViewModel
{
    /// <summary>
    /// View model of archive item history property
    /// <remarks>
    /// This is mainly used for UI purpose only.
    /// </remarks>
    /// </summary>
    public sealed class ArchiveItemHistoryProperty : ViewModelBase
    {
        string _propertyName;
        string _currentValue;
        string _previousValue;

        /// <summary>
        /// Nullary constructor
        /// </summary>
        public ArchiveItemHistoryProperty()
        {
        }

        /// <summary>
        /// Constructor
        /// </summary>
        public ArchiveItemHistoryProperty(string propertyName, string currentValue)
        {
            _propertyName = propertyName;
            _currentValue = currentValue;
            _previousValue = string.Empty;
        }

        public void SetCurrentValue(string currentValue)
        {
            // Shifts the old value into the previous slot without raising change notifications, so
            // bindings are not updated.
            _previousValue = _currentValue;
            _currentValue = currentValue;
        }

        // Summary:
        //      True if current and previous have the same value
        //
        public bool HasSameValue
        {
            get
            {
                // Case-insensitive, so "Draft" and "draft" count as the same value; two nulls also
                // count as equal.
                return string.Equals(_currentValue, _previousValue, StringComparison.InvariantCultureIgnoreCase);
            }
        }

        /// <summary>
        /// Property name.
        /// </summary>
        public string PropertyName
        {
            get { return _propertyName; }
            set
            {
                _propertyName = value;
                OnPropertyChanged("PropertyName");
            }
        }

        /// <summary>
        /// Current property value.
        /// </summary>
        public string CurrentValue
        {
            get { return _currentValue; }
            set
            {
                _currentValue = value;
                OnPropertyChanged("CurrentValue");
            }
        }

        /// <summary>
        /// Previous property value.
        /// </summary>
        public string PreviousValue
        {
            get { return _previousValue; }
            set
            {
                _previousValue = value;
                OnPropertyChanged("PreviousValue");
            }
        }
    }
}
