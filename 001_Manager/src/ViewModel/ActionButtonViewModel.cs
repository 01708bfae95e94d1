using Core.ViewModel;

namespace Manager.ViewModel
{
    /// <summary>
    /// Content of a page's expand/collapse button: the path geometry of its icon, which
    /// ContentPage.TogglePageExpansion hands back on each toggle.
    /// </summary>
    public sealed class ActionButtonViewModel : ViewModelBase
    {
        private string geometryData;

        public string GeometryData
        {
            get { return this.geometryData; }
            set
            {
                this.geometryData = value;
                RaisePropertyChanged();
            }
        }
    }
}
