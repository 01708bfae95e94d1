/*
 * Custom entry point that prepares the process before the WPF App runs. It pins the working
 * directory to the executable's folder, loads product settings, starts logging and exits if
 * another instance is found. It then checks the license and adds a certificate callback before
 * running the App. Exceptions are logged, and the product lock file is disposed in finally however
 * Main exits.
 */
using System;
using System.Windows;
using System.IO;
using System.Diagnostics;
using System.Net;
using System.Security.Cryptography.X509Certificates;
using System.Net.Security;
using Core;

namespace Manager
{
    public class Startup
    {
        [STAThread]
        public static void Main(string[] args)
        {
            try
            {
                // Relative paths used later resolve against the install folder rather than the
                // folder the process was launched from.
                Environment.CurrentDirectory = Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName);

                Product.RetrieveProductConfigurationInformation();
                Product.RetrieveProductGeneralSettingsInformation();

                // If the logging service cannot start, Main returns before any window is shown.
                if (!Product.InitializeLoggingService())
                    return;

                if (Product.IsAnyOtherInstanceAvailable())
                    return;

                bool check = new ProductLicenseManager().CheckLicense();

                if (!check)
                {
                    ErrorLogger.GetInstance().WriteError(System.Guid.Empty, typeof(Startup).Name, nameof(Main), "Evaluation has expired");
                }
                else
                {
                    // Reached only when the license check passes. The evaluation flag is set from
                    // whether data units are available.
                    if (EvalRestrictor.IsDataUnitsAvailable)
                        ProductStatus.IsEvaluationReached = true;
                    else
                        ProductStatus.IsEvaluationReached = false;
                }

                // Accepts a server certificate only when the SSL policy check reports no errors.
                ServicePointManager.ServerCertificateValidationCallback += new RemoteCertificateValidationCallback((object sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors sslPolicyErrors) => { return sslPolicyErrors == SslPolicyErrors.None; });

                ErrorLogger.VerboseLoggingEnabled = Product.GeneralSettings.VerboseLoggingEnabled;

                App app = new App();
                app.Run();
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance()?.WriteError(System.Guid.Empty, typeof(Startup).Name, nameof(Main), ex.Message);
            }
            finally
            {
                Product.LockFile?.Dispose();
            }
        }

        protected void OnExit(ExitEventArgs e)
        {
            ErrorLogger.DisposeLoggingService();
        }

        private void Application_DispatcherUnhandledException(object sender, System.Windows.Threading.DispatcherUnhandledExceptionEventArgs e)
        {
            ErrorLogger.GetInstance().WriteLine(System.Guid.Empty, typeof(Startup).Name, nameof(this.Application_DispatcherUnhandledException), e.Exception.Message, e.Exception.StackTrace);
            e.Handled = true;
        }
    }
}
