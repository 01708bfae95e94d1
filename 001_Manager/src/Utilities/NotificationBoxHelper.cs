/*
 * Shows and hides the main window's notification area and pop-up message by swapping view models
 * on the MainViewModel found through the main window's DataContext. Showing puts a new
 * notification view model in NotificationViewModel, and closing puts in a fresh
 * DefaultNotificationViewModel. The timed variants wait a number of seconds and then close
 * whatever notification is showing at that moment, even one opened later by another call.
 */
using Manager.ViewModel;
using System;
using System.Threading.Tasks;
using System.Windows;

namespace Manager.Utilities
{
    public class NotificationBoxHelper
    {
        public static void CloseNotification()
        {
            var mainVM = (Application.Current.MainWindow as MainWindow).DataContext as MainViewModel;
            mainVM.NotificationViewModel = new DefaultNotificationViewModel();
        }

        /// <summary>
        /// Runs on a pool thread and then marshals onto the UI dispatcher, so it can be called from
        /// any thread. It returns at once without closing the notification.
        /// </summary>
        public static void OpenNotification(string messageText, string title = "Notification")
        {
            Task.Run(async () =>
            {
                await Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                {
                    var mainVM = (Application.Current.MainWindow as MainWindow).DataContext as MainViewModel;
                    DefaultNotificationViewModel notificationViewModel = new DefaultNotificationViewModel()
                    {
                        MessageHead = title,
                        MessageText = messageText
                    };
                    mainVM.NotificationViewModel = notificationViewModel;
                }));
            });

        }

        public static void OpenNotification(string messageText, int timeSpan, string title = "Notification")
        {
            Task.Run(async () =>
            {
                await Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                {
                    var mainVM = (Application.Current.MainWindow as MainWindow).DataContext as MainViewModel;
                    DefaultNotificationViewModel notificationViewModel = new DefaultNotificationViewModel()
                    {
                        MessageHead = title,
                        MessageText = messageText
                    };
                    mainVM.NotificationViewModel = notificationViewModel;
                }));

                // The timeSpan value is in seconds. For example, 5 gives a 5000 ms delay before
                // the notification closes.
                await Task.Delay(timeSpan * 1000);

                await Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                {
                    CloseNotification();
                }));
            });
        }

        /// <summary>
        /// Reads the main window directly before any awaiting, so this must be called on the UI
        /// thread. As async void, its exceptions are not returned to the caller.
        /// </summary>
        public static async void OpenRestoreNotification(string messageText, string actionText = "Click here to view restore items", string title = "Notification")
        {
            var mainVM = (Application.Current.MainWindow as MainWindow).DataContext as MainViewModel;
            var viewModel = new RestoreNotificationViewModel()
            {
                MessageHead = title,
                MessageText = messageText,
                ActionText = actionText
            };
            mainVM.NotificationViewModel = viewModel;
            // The restore notification stays visible for a fixed 3 seconds.
            await Task.Delay(3000);
            await Application.Current.Dispatcher.BeginInvoke(new Action(() =>
            {
                CloseNotification();
            }));
        }

        public static async void OpenPermissionNotification(string messageText, string actionText = "Click here to access folder", string title = "Notification")
        {
            var mainVM = (Application.Current.MainWindow as MainWindow).DataContext as MainViewModel;
            var viewModel = new PermissionNotificationViewModel()
            {
                MessageHead = title,
                MessageText = messageText,
                ActionText = actionText
            };
            mainVM.NotificationViewModel = viewModel;
            await Task.Delay(3000);
            await Application.Current.Dispatcher.BeginInvoke(new Action(() =>
            {
                CloseNotification();
            }));
        }

        /// <summary>
        /// Reads the main window on the calling thread, then sets and clears the pop-up properties
        /// from a pool thread after timeSpan seconds, 1 second by default.
        /// </summary>
        public static void OpenPopup(string messageText, int timeSpan = 1)
        {
            MainWindow mainWindow = Application.Current.MainWindow as MainWindow;
            MainViewModel mainViewModel = mainWindow.DataContext as MainViewModel;

            Task.Run(async () =>
            {
                mainViewModel.PopMessage = messageText;
                mainViewModel.IsPopMessageOpen = true;

                await Task.Delay(timeSpan * 1000);

                mainViewModel.IsPopMessageOpen = false;
                mainViewModel.PopMessage = string.Empty;
            });
        }
    }
}
