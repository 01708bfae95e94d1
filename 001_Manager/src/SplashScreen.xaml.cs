/*
 * Splash window that closes itself with a true dialog result two seconds after it is constructed.
 * A System.Timers.Timer drives the close, and its Elapsed event fires on a thread-pool thread.
 * Pressing a mouse button on the window lets the user drag it.
 */
using System.Timers;
using System.Windows;
using System.Windows.Input;

namespace Manager
{
    /// <summary>
    /// Interaction logic for SplashScreen.xaml
    /// </summary>
    public partial class SplashScreen : Window
    {
        private Timer _timer;
        private bool _isActive;

        public SplashScreen()
        {
            InitializeComponent();
            _timer = new Timer(2000);
            _timer.Elapsed += new ElapsedEventHandler(HandleTimerElapsed);
            _timer.Start();

            _isActive = true;
        }

        private void HandleTimerElapsed(object sender, ElapsedEventArgs e)
        {
            try
            {
                if (_isActive)
                {
                    _timer.Stop();
                    // Elapsed runs off the UI thread, so setting DialogResult and calling Close
                    // must be marshalled through the Dispatcher. Touching the window directly from
                    // the timer thread would throw.
                    this.Dispatcher.Invoke(() =>
                    {
                        DialogResult = true;
                        this.Close();
                    });
                }
            }
            catch (System.Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(System.Guid.Empty, typeof(SplashScreen).Name, nameof(this.HandleTimerElapsed), ex.Message);
            }
        }

        private void Window_MouseDown(object sender, MouseButtonEventArgs e)
        {
            this.DragMove();
        }

        private void CloseSplash()
        {
            DialogResult = true;
            this.Close();
        }
    }
}
