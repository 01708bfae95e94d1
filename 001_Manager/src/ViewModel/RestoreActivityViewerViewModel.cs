/*
 * Adds no fields, commands or logic to its ViewModelBase base class.
 */
namespace Manager.ViewModel
{
    #region Namespaces

    using Core.ViewModel;

    #endregion Namespaces

    public class RestoreActivityViewerViewModel : ViewModelBase
    {
        public RestoreActivityViewerViewModel()
        {
            
        }
    }
}
