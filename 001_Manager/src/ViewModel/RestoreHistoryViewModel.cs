/*
 * Holds the state of a restore-history view: a collection of action items, a HistoryItems view
 * model, a HasItems flag and an Info message, with each setter raising a change notification under
 * its own property name. Only the Actions collection is created at construction. HistoryItems
 * stays null and HasItems false until a caller sets them, and HasItems is not derived from any
 * collection.
 */
using Core;
using Core.ViewModel;
using Core.Restore;
using System.Collections.ObjectModel;
using Manager.ViewModel;
using System.Data.Sql;
using Core.Restore.Models;
using Core.Utilities;

namespace Manager.ViewModel
{
    public sealed class RestoreHistoryViewModel : ViewModelBase
    {
        string info = string.Empty;
        bool isItemsPresent;
        HistoryItemsViewModel historyViewModel;
        ObservableCollection<ActionItemViewModel> actionCollection;
    public RestoreHistoryViewModel()
    {
        actionCollection = new ObservableCollection<ActionItemViewModel>();
    }

        public ObservableCollection<ActionItemViewModel> Actions
        {
            get { return actionCollection; }
            set
            {
                actionCollection = value;
                NotifyPropertyChanged("Actions");
            }
        }

    public HistoryItemsViewModel HistoryItems
    {
        get { return historyViewModel; }
        set
        {
            historyViewModel = value;
            NotifyPropertyChanged("HistoryItems");
        }
    }
    public bool HasItems
    {
        get { return isItemsPresent; }
        set
        {
            isItemsPresent = value;
                NotifyPropertyChanged("HasItems");
        }
    }

        public string Info { get { return info; } set { info = value; NotifyPropertyChanged("Info"); } }
        }
}
