using Core.ViewModel;

namespace Manager.ViewModel
{
    /// <summary>
    ///     View model for the Help page
    /// </summary>
    public class HelpPageViewModel : ViewModelBase
    {
    }
}
