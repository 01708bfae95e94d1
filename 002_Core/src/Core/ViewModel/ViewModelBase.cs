/*
 * Base for view models. It raises PropertyChanged and ErrorsChanged and reports validation errors
 * from a dictionary that derived classes fill and clear themselves. OnPropertyChanged,
 * NotifyPropertyChanged and HandlePropertyChange all forward to RaisePropertyChanged, and
 * CallerMemberName supplies the calling member's name when none is passed. The generic subclass
 * adds a read-only model reference fixed at construction.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.ComponentModel;
using System.Windows;

namespace Core.ViewModel
{
    public abstract class ViewModelBase : INotifyPropertyChanged, INotifyDataErrorInfo
    {
        public event EventHandler<DataErrorsChangedEventArgs> ErrorsChanged;
        public event PropertyChangedEventHandler PropertyChanged;

        protected readonly Dictionary<string, ICollection<string>> errorsByProperty = new Dictionary<string, ICollection<string>>();

        protected void RaisePropertyChanged([CallerMemberName] String propertyName = null)
        {
            // Copies the delegate so that a handler removed between the null check and the call
            // cannot cause a NullReferenceException.
            var handler = PropertyChanged;

            if (handler != null)
                handler(this, new PropertyChangedEventArgs(propertyName));
        }

        protected void OnPropertyChanged([CallerMemberName] String propertyName = null) => RaisePropertyChanged(propertyName);

        protected void NotifyPropertyChanged([CallerMemberName] String propertyName = null) => RaisePropertyChanged(propertyName);

        protected void HandlePropertyChange([CallerMemberName] String propertyName = null) => RaisePropertyChanged(propertyName);

        /// <summary>
        /// Assigns and raises every time, with no equality check.
        /// </summary>
        protected void Set<T>(string propertyName, ref T field, T value)
        {
            field = value;
            RaisePropertyChanged(propertyName);
        }

        protected Dictionary<string, ICollection<string>> Errors => errorsByProperty;

        protected void OnErrorsChanged(string propertyName) => RaiseErrorsChanged(propertyName);

        protected void RaiseErrorsChanged([CallerMemberName] string propertyName = null)
        {
            var handler = ErrorsChanged;

            if (handler != null)
                handler(this, new DataErrorsChangedEventArgs(propertyName));
        }

        public System.Collections.IEnumerable GetErrors(string propertyName)
        {
            // A blank or unknown name returns null rather than an empty sequence.
            if (string.IsNullOrWhiteSpace(propertyName) || !errorsByProperty.ContainsKey(propertyName))
                return null;

            return errorsByProperty[propertyName];
        }

        public bool HasErrors
        {
            // True as soon as any key exists, even one whose collection is empty.
            get { return errorsByProperty.Count > 0; }
        }
    }

    public abstract class ViewModelBase<T> : ViewModelBase
    {
        protected readonly T modelInstance;

        protected ViewModelBase(T Model)
        {
            modelInstance = Model;
        }

        public T Model
        {
            get { return modelInstance; }
        }
    }
}
