/*
 * Starts the WPF process, sets process-wide HTTP settings, and runs one archive or restore job on
 * a background task while a window bound to the matching summary view model shows its progress.
 * Both view models are created in the constructor, so the instance handed to the job handler in
 * Commence is the same one that ShowMainWindow passes to MainWindow. The static
 * Core.Startup._isRestoreJob flag picks the branch in both places, and the static
 * Product.jobHandler holds the running handler. When the job ends, with or without an exception,
 * Commence logs the outcome and closes the main window through the dispatcher.
 */
using Diagnostics2;
using System;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using System.Threading.Tasks;
using System.Windows;
using Core.Archive;
using Core.Archive.Models;
using System.IO;
using Core.Native;
using Core.Restore;
using Core.ViewModel;

namespace Core
{
    /// <summary>
    /// Interaction logic for App.xaml
    /// </summary>
    public partial class App  : Application
    {     
        /// <summary>
        /// Created once and shared: Commence writes job progress into it, and ShowMainWindow binds
        /// the window to it.
        /// </summary>
        private readonly ArchiveSummaryPageViewModel _archiveSumaryViewModel;
        private readonly RestoreSummaryPageViewModel _restoreSummaryViewModel;

        internal App()
        {            
            _archiveSumaryViewModel = new ArchiveSummaryPageViewModel();
            _restoreSummaryViewModel = new RestoreSummaryPageViewModel();            
        }

        protected override void OnStartup ( StartupEventArgs e )
        {
            base.OnStartup ( e );

            try
            {
                // A server certificate is accepted only when the TLS policy check reports no
                // errors. The handler is registered before BeginJob starts any job work.
                System.Net.ServicePointManager.ServerCertificateValidationCallback += ValidateCertificate;

                // Sets the per-host concurrent connection cap from the bandwidth setting; see
                // GetConnectionLimit for the mapping.
                System.Net.ServicePointManager.DefaultConnectionLimit = GetConnectionLimit();

                DispatcherUnhandledException += Executive_DispatcherUnhandledException;

                ErrorLogger.InvokeOnStart ( delegate { ErrorLogger.GetLogger ().WriteLine ( Guid.NewGuid (), "Core.App", "OnStart", "Connect Threshold", System.Net.ServicePointManager.DefaultConnectionLimit.ToString () ); } );

                ErrorLogger.GetLogger().WriteLine ( Guid.Empty, "Core.App",  "OnStart", "Started");

                // Starts the job on the thread pool. OnStartup returns without waiting, so a
                // failure inside the job is caught and logged in Commence, not by the catch below.
                BeginJob ();
            }
            catch ( Exception ex )
            {
                ErrorLogger.GetLogger ().WriteError ( Guid.Empty, "App", "OnStartup",  ex.Message );
            }
        }

        private static bool ValidateCertificate(object sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors sslPolicyErrors)
        {
            return sslPolicyErrors == SslPolicyErrors.None;
        }

        private void BeginJob()
        {
            Task.Run(() => Commence());            
        }

        private int GetConnectionLimit()
        {
            // Matches the percentage by its string form: 25 gives 2 connections, 50 gives 4, 75
            // gives 8 and 100 gives 32. Any other value, such as 60, keeps the current default
            // limit.
            switch (Product.Threshold.MaxBandwidthUsageInPercentage.ToString())
            {
                case "25":
                    return 2;

                case "50":
                    return 4;

                case "75":
                    return 8;

                case "100":
                    return 32;

                default:
                    return System.Net.ServicePointManager.DefaultConnectionLimit;
            }
        }

        private void Executive_DispatcherUnhandledException(object sender, System.Windows.Threading.DispatcherUnhandledExceptionEventArgs e)
        {
            if (ErrorLogger.GetLogger() != null)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "Startup", "Executive_DispatcherUnhandledException", e.Exception.Message);
            }
            // Marking the exception handled keeps the application running after an error on the UI
            // thread; the error is only logged.
            e.Handled = true;
        }

        internal void ShowMainWindow()
        {
            MainWindow window= null;

            if (Core.Startup._isRestoreJob)
            {
                window = new MainWindow (_restoreSummaryViewModel);

            }
            else
            {            
                window = new MainWindow (_archiveSumaryViewModel);            
            }

            // Run blocks in the dispatcher loop until the application shuts down, using this
            // window as the main window.
            Run (window);


        }

        private async Task Commence ()
        {
            // Stays true unless an exception escapes either job branch, and only decides which
            // completion line is logged.
            bool completed = true;
            try
            {
                if (Core.Startup._isRestoreJob)
                {                    
                    // Restore                    
                    Product.jobHandler = new RestoreHandler(_restoreSummaryViewModel);
                    await Product.jobHandler.ExecuteAsync();
                    
                }

                else
                {
                    // Archive

                    if (!Directory.Exists(Product.ArchiveTimestampSettingsFolder))
                    {
                        Directory.CreateDirectory(Product.ArchiveTimestampSettingsFolder);
                    }

                    // The project's Detail.xml is copied into the timestamped settings folder
                    // before the settings are loaded; the folder is created above if it does not
                    // exist.
                    string dataFile = Path.Combine(Product.ArchiveFolder, "Settings", "Detail.xml");
                    string destData = Path.Combine(Product.ArchiveTimestampSettingsFolder, "Detail.xml");

                    FileSystemHelper.CopyFile(dataFile, destData);

                    Product.RepoSettings = await ArchiveSettings.LoadProjectAsync ();

                    _archiveSumaryViewModel.ProjectName = Product.RepoSettings.Name;

                    Product.jobHandler = new ArchiveHandler(_archiveSumaryViewModel);
                    await Product.jobHandler.ExecuteAsync();
                }
            }
            catch ( Exception ex )
            {
                completed = false;
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "Startup", "Commence", ex.Message);
            }

            if (completed)
            {
                ErrorLogger.GetLogger().WriteLine(Guid.Empty, "Core.App", "OnStart", "Complete");
            }
            else
            {
                ErrorLogger.GetLogger().WriteLine(Guid.Empty, "Core.App", "OnStart", "Complete with runtime error");
            }
            // Commence runs on a thread-pool thread, so closing the window has to go through the
            // dispatcher. This line is reached after both success and failure.
            await Application.Current.Dispatcher.BeginInvoke(new System.Action(() => Application.Current.MainWindow.Close()));

        }
    }

}
