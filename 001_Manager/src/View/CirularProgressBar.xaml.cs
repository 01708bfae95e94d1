/*
 * Spinning busy indicator. On load, four dots are placed around a small circle. While the control
 * is visible, a timer turns the ring transform 36 degrees every 75 ms, which is one full turn
 * every 750 ms. Visibility changes start and stop the timer, and unloading stops it.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Shapes;
using System.Windows.Threading;

namespace Manager.View
{
    /// <summary>
    /// Interaction logic for CirularProgressBar.xaml
    /// </summary>
    public partial class CirularProgressBar : UserControl
    {
        private readonly DispatcherTimer _timer;
        
        public CirularProgressBar()
        {
            InitializeComponent();
            // ContextIdle priority lets the ticks run only after higher-priority dispatcher work.
            this._timer = new DispatcherTimer(DispatcherPriority.ContextIdle, this.Dispatcher);
            this._timer.Interval = new TimeSpan(0, 0, 0, 0, 75);
        }

        private void StartTimer()
        {
            this._timer.Tick += this.TimerOnTick;
            this._timer.Start();
        }

        private void StopTimer()
        {
            this._timer.Stop();
            // Removing a handler that is not attached does nothing, so stopping twice, as on hide
            // and then unload, has no effect.
            this._timer.Tick -= this.TimerOnTick;
        }

        private void TimerOnTick(object sender, EventArgs e)
        {
            // Rotate 36 degrees with each tick
            this.RingRotation.Angle = (this.RingRotation.Angle + 36) % 360;
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // interval is 36 degrees, so positions 0, 2, 4 and 6 set the dots 72 degrees apart,
            // starting at angle π.
            var interval = 2 * Math.PI / 10;
            this.PositionDot(this.DotOne, Math.PI, 0, interval);
            this.PositionDot(this.DotTwo, Math.PI, 2, interval);
            this.PositionDot(this.DotThree, Math.PI, 4, interval);
            this.PositionDot(this.DotFour, Math.PI, 6, interval);
        }

        private void PositionDot(Ellipse ellipse, double offset, double position, double interval)
        {
            // Places the dot on a circle of radius 5 centred at (5,5). For angle π, sin is 0 and
            // cos is -1, which gives Left 5 and Top 0.
            ellipse.SetValue(Canvas.LeftProperty,
                5.0 + (Math.Sin(offset + (position * interval))*5.0));
            ellipse.SetValue(Canvas.TopProperty,
                5.0 + (Math.Cos(offset + (position * interval))*5.0));
        }

        private void UserControl_Unloaded(object sender, RoutedEventArgs e)
        {
            this.StopTimer();
        }

        private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if ((bool)e.NewValue)
                this.StartTimer();
            else
                this.StopTimer();
        }
    }
}
