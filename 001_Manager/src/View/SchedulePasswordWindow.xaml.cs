/*
 * Password prompt that stores the trimmed password in SessionState.Key and closes when OK passes
 * Validate. Cancel closes without touching the key, and typing in a field hides the message.
 */
using System;
using System.Windows;
using System.Windows.Controls;

namespace Manager.View
{
    /// <summary>
    /// Interaction logic for SchedulePasswordWindow.xaml
    /// </summary>
    public partial class SchedulePasswordWindow : Window
    {
        public SchedulePasswordWindow()
        {
            InitializeComponent();
        }

        private void Cancel_Clicked(object sender, RoutedEventArgs e)
        {
            this.Close();
        }

        private void OK_Clicked(object sender, RoutedEventArgs e)
        {
            if (Validate())
            {
                SessionState.Key = txtpwd.Password.Trim();
                this.Close();
            }
        }
        /// <summary>
        /// Checks run in order and only the first failure is shown: empty password, then empty
        /// confirmation, then mismatch. Emptiness is tested after trimming but the comparison is
        /// not. So "abc " and "abc" fail, while "abc " in both fields passes and "abc" is stored.
        /// </summary>
        protected bool Validate()
        {
            txtblk.Visibility = Visibility.Collapsed;
            bool isvalidate = true;

            if (txtpwd.Password.Trim().Equals(string.Empty))
            {
                txtblk.Text = "Enter valid password";
                txtblk.Visibility = Visibility.Visible;
                isvalidate = false;
            }
            else if (txtcpwd.Password.Trim().Equals(string.Empty))
            {
                txtblk.Text = "Enter valid confirm password";
                txtblk.Visibility = Visibility.Visible;
                isvalidate = false;
            }
            else if (txtpwd.Password != txtcpwd.Password)
            {
                txtblk.Text = "password and confirm password must be same";
                txtblk.Visibility = Visibility.Visible;
                isvalidate = false;

            }
            return isvalidate;
        }

        private void Text_Changed(object sender, RoutedEventArgs e)
        {
            txtblk.Visibility = Visibility.Collapsed;
        }
    }


}
