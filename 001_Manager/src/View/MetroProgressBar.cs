using System.Windows.Controls;

namespace Manager.View
{
    /// <summary>
    /// Thin indeterminate progress bar shown while a page or dialog waits on a connection.
    /// </summary>
    public class MetroProgressBar : ProgressBar
    {
        public MetroProgressBar()
        {
            this.IsIndeterminate = true;
            this.Height = 4;
        }
    }
}
