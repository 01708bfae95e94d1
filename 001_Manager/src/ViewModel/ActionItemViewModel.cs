using Core.ViewModel;

namespace Manager.ViewModel
{
    /// <summary>
    /// Base of the tiles an action panel lists (repository stats, snapshots, restore history),
    /// each shown under its title.
    /// </summary>
    public abstract class ActionItemViewModel : ViewModelBase
    {
        private string title;

        protected ActionItemViewModel(string title)
        {
            this.title = title;
        }

        public string Title
        {
            get { return this.title; }
            set
            {
                this.title = value;
                RaisePropertyChanged();
            }
        }
    }
}
