/*
 * WPF application object that the Startup entry point builds and runs. On startup it makes sure
 * the shared archive repository folder exists. It writes any exception that reaches the UI
 * dispatcher unhandled to the error log, then marks it handled so the application keeps running.
 */
using System;
using System.Windows;
using Core;
using System.IO;
using System.Windows.Threading;

namespace Manager
{
    /// <summary>
    /// Interaction logic for App.xaml
    /// </summary>
    public partial class App : Application
    {
        /// <summary>
        /// Application ctor
        /// </summary>
        public App()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Run when application is started.
        /// </summary>
        /// <param name="e"></param>
        protected override void OnStartup(StartupEventArgs e)
        {
            base.OnStartup(e);

            if (!Directory.Exists(Product.CommonArchiveRepositoryFolderPath))
                Directory.CreateDirectory(Product.CommonArchiveRepositoryFolderPath);
        }

        private void Application_DispatcherUnhandledException(object sender, System.Windows.Threading.DispatcherUnhandledExceptionEventArgs e)
        {
            ErrorLogger.GetInstance().WriteLine(System.Guid.Empty, typeof(App).Name, nameof(this.Application_DispatcherUnhandledException), e.Exception.Message, e.Exception.StackTrace);
            // Marking the exception handled stops WPF from ending the process, so the user stays
            // in the app after the error is logged.
            e.Handled = true;
        }
    }
}
