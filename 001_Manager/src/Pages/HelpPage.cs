/*
 * Drives a help and license screen. It opens the local help file or a web page, and switches
 * between a help panel and a contact panel hosted in a frame. It also shows license, evaluation
 * and maintenance status read from Core.Product. On load, the dispatcher runs
 * LoadLicenseInformation, which fills in the install paths and version, asks ProductLicenseManager
 * to check the license, then calls LoadPrimaryPanel to pick which grids and texts to show.
 * Activation and data-folder changes go through ProductLicenseManager and then refresh the same
 * fields. Static helpers format byte counts in binary units, look for two named processes, and
 * copy or move a directory tree, logging each failure through ErrorLogger and carrying on.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using Core;
using Manager.Utilities;
using Manager.ViewModel;

namespace Manager.Pages
{
    public partial class HelpPage : ContentPage
    {
        /// <summary>
        /// Binary multipliers (1024, 1024², 1024³) shared by FormatBytes, ConvertSize and
        /// LoadPrimaryPanel, so "KB", "MB" and "GB" here mean powers of 1024, not of 1000.
        /// </summary>
        private const double KILO = 1024.0;
        private const double MEGA = 1048576.0;
        private const double GIGA = 1073741824.0;

        /// <summary>
        /// The string passed to the base constructor is the page's key; the title and description
        /// are set only after InitializeComponent has built the XAML controls.
        /// </summary>
        public HelpPage() : base("PRODUCT-HELP-PAGE")
        {
            this.InitializeComponent();
            this.PageTitle = "Help";
            this.PageDescription = "Help";
        }

        /// <summary>
        /// Looks for the compiled help file in the folder of the running executable and opens it
        /// through the WinForms help viewer. A missing file gets its own message, and any exception
        /// (for example, from reading MainModule) falls through to a generic one.
        /// </summary>
        private void Button_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                string str = Path.Combine(Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName), "dockitarchiver.chm");
                if (File.Exists(str))
                {
                    System.Windows.Forms.Help.ShowHelp(null, str);
                }
                else
                {
                    MessageBox.Show("Unable to show help contents as help file 'dockitarchiver.chm is not found in the installed location.", "Error", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                }
            }
            catch
            {
                MessageBox.Show("Unable to launch the help document 'dockitarchiver.chm'", "Error", MessageBoxButton.OK, MessageBoxImage.Exclamation);
            }
        }


        /// <summary>
        /// Works as a pair with tbContactUs_Click: the two toggle buttons act as tabs. Each click
        /// shows its own panel, hides the other one and unchecks the other button, so only one
        /// stays checked.
        /// </summary>
        private void tbHelp_Click(object sender, RoutedEventArgs e)
        {
            this.ItemsPanel.Visibility = Visibility.Visible;
            this.svPanel.Visibility = Visibility.Collapsed;
            this.tbContactUs.IsChecked = false;
        }

        /// <summary>
        /// Hands the address to the shell, which opens it in the default browser; no error handling
        /// surrounds the call.
        /// </summary>
        private void bntWeb_Click(object sender, RoutedEventArgs e)
        {
            Process.Start("http://www.product-vendor.example/products/dockit-archiver");
        }

        /// <summary>
        /// Clears the activation key and status boxes so that stale text is not left behind when
        /// switching tabs. A new ContactUsPage is created on every click and loaded into the frame.
        /// Any exception is only logged, so the panels may be left half switched.
        /// </summary>
        private void tbContactUs_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                this.tb_ActivationKey.Text = string.Empty;
                this.tb_Activated.Text = string.Empty;

                this.ItemsPanel.Visibility = Visibility.Collapsed;

                this.svPanel.Visibility = Visibility.Visible;

                ContactUsPage ContactUsPage = new ContactUsPage();
                this.frame.Visibility = Visibility.Visible;
                this.frame.Navigate(ContactUsPage);

                this.tbHelp.IsChecked = false;
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "HelpView", "tbContactUs_Click", new string[] { ex.Message });
            }
        }

        /// <summary>
        /// A key counts as accepted when Register succeeds with an empty message; otherwise its text
        /// is shown as the failure reason. The key box is cleared in every case.
        /// </summary>
        private void btActivation_Click(object sender, RoutedEventArgs e)
        {
            if (string.IsNullOrEmpty(this.tb_ActivationKey.Text))
            {
                this.tb_Activated.Text = "Invalid License key ";
            }
            else
            {
                string message = "";
                // Register reports the outcome both ways: the bool return value and the message
                // filled in by ref. Both are checked, so a true result with a non-empty message
                // still counts as a failure and shows that message in red.
                bool registered = new ProductLicenseManager().Register(this.tb_ActivationKey.Text, ref message);
                if (registered && string.IsNullOrEmpty(message))
                {
                    try
                    {
                        // The main-window cast and the title change can throw, for example if the
                        // main window is not a MainWindow. This is caught and logged after
                        // "Activated" has already been shown.
                        this.tb_Activated.Text = "Activated";
                        this.tb_Activated.Foreground = System.Windows.Media.Brushes.Green;

                        ((Application.Current.MainWindow as MainWindow)).Title = "Dockit Archiver";
                        // Rebuilds the license panel so that it shows the state Register left in
                        // Core.Product without reloading the page.
                        this.LoadPrimaryPanel();
                    }
                    catch (Exception ex)
                    {
                        ErrorLogger.GetLogger().WriteError(Guid.Empty, "HelpView", "btActivation_Click", new string[] { ex.Message });
                    }
                }
                else
                {
                    this.tb_Activated.Text = message;
                    this.tb_Activated.Foreground = System.Windows.Media.Brushes.Red;
                }
            }
            this.tb_ActivationKey.Text = string.Empty;
        }

        /// <summary>
        /// Returns true when a process named "DockitSPArchiverJob" is running; if there is none, it
        /// checks for "DockitTaskRunner". Any exception while listing processes is logged and also
        /// yields true. The result is false only when both lookups succeed and find nothing.
        /// </summary>
        public static bool EnsureApplicationInstanceRunning()
        {
            bool flag = false;
            Process[] processesByName = null;
            try
            {
                processesByName = Process.GetProcessesByName("DockitSPArchiverJob");
                if ((processesByName != null) && (processesByName.Length != 0))
                {
                    flag = true;
                }
                else
                {
                    processesByName = null;
                    processesByName = Process.GetProcessesByName("DockitTaskRunner");
                    if ((processesByName != null) && (processesByName.Length != 0))
                    {
                        flag = true;
                    }
                }
            }
            catch (InvalidOperationException ex)
            {
                flag = true;
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "EvalChecker", "EnsureApplicationInstanceRunning", new string[] { ex.Message });
            }
            catch (Exception exception2)
            {
                flag = true;
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "EvalChecker", "EnsureApplicationInstanceRunning", new string[] { exception2.Message });
            }
            return flag;
        }

        /// <summary>
        /// Copies (or, when move is true, moves) the files directly in source into target, then
        /// recurses into each subdirectory, creating a matching folder under target with
        /// CreateSubdirectory. A failure on one file or one subtree is logged and skipped, so the
        /// rest still proceeds. CopyTo is called without overwrite, so a file that already exists
        /// in target throws and is logged.
        /// </summary>
        private static void CopyDirectoryRecursively(DirectoryInfo source, DirectoryInfo target, bool move = false)
        {
            try
            {
                if (move)
                {
                    FileInfo[] files = source.GetFiles();
                    int index = 0;
                    while (true)
                    {
                        if (index >= files.Length)
                        {
                            break;
                        }
                        FileInfo sourceFile = files[index];
                        try
                        {
                            sourceFile.MoveTo(Path.Combine(target.FullName, sourceFile.Name));
                        }
                        catch (Exception ex)
                        {
                            ErrorLogger.GetLogger().WriteError(Guid.Empty, "HelpView", "CopyDirectoryRecursively", new string[] { "MoveFiles", sourceFile.FullName, target.FullName, ex.Message });
                        }
                        index++;
                    }
                }
                else
                {
                    FileInfo[] fileInfoArray2 = source.GetFiles();
                    int index = 0;
                    while (true)
                    {
                        if (index >= fileInfoArray2.Length)
                        {
                            break;
                        }
                        FileInfo info = fileInfoArray2[index];
                        try
                        {
                            info.CopyTo(Path.Combine(target.FullName, info.Name));
                        }
                        catch (Exception ex)
                        {
                            ErrorLogger.GetLogger().WriteError(Guid.Empty, "EvalChecker", "CopyDirectoryRecursively", new string[] { "CopyFiles", info.FullName, target.FullName, ex.Message });
                        }
                        index++;
                    }
                }
                // The move flag is passed down, so the whole tree is handled in one mode. Each
                // level clears its own files before descending.
                foreach (DirectoryInfo info2 in source.GetDirectories())
                {
                    try
                    {
                        CopyDirectoryRecursively(info2, target.CreateSubdirectory(info2.Name), move: move);
                    }
                    catch (Exception ex)
                    {
                        ErrorLogger.GetLogger().WriteError(Guid.Empty, "EvalChecker", "CopyDirectoryRecursively", new string[] { "Recursive", info2.FullName, target.FullName, ex.Message });
                    }
                }
                // In move mode, the source folder is deleted only if nothing is left in it after
                // the moves and the recursive calls. Any leftover file or subfolder keeps it in
                // place, with a log entry saying which kind remained.
                if (move)
                {
                    try
                    {
                        if (Directory.GetDirectories(source.FullName).Length == 0)
                        {
                            if (Directory.GetFiles(source.FullName).Length == 0)
                            {
                                source.Delete();
                            }
                            else
                            {
                                ErrorLogger.GetLogger().WriteError(Guid.Empty, "EvalChecker", "CopyDirectoryRecursively", new string[] { "Delete empty directory", source.FullName, "The directory still contains some files" });
                            }
                        }
                        else
                        {
                            ErrorLogger.GetLogger().WriteError(Guid.Empty, "EvalChecker", "CopyDirectoryRecursively", new string[] { "Delete empty directory", source.FullName, "The directory still contains some sub-directories" });
                        }
                    }
                    catch (Exception ex)
                    {
                        ErrorLogger.GetLogger().WriteError(Guid.Empty, "EvalChecker", "CopyDirectoryRecursively", new string[] { "Delete empty directory", source.FullName, target.FullName, ex.Message });
                    }
                }
            }
            catch (Exception ex)
            {
                System.Windows.Forms.MessageBox.Show("Unable to copy existing settings to the new location due to the following error\n\n" + ex.Message, Core.Product.ShortName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation);
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "HelpView", "CopyDirectoryRecursively", new string[] { source.FullName, target.FullName, ex.Message });
            }
        }

        /// <summary>
        /// The chosen folder gets a fixed subfolder name appended before the current and new paths
        /// are passed to ProductLicenseManager. Both path boxes are refreshed from Core.Product
        /// even after an error, so they show whatever location is in effect afterwards.
        /// </summary>
        private void btChangeDataFolder_Click(object sender, RoutedEventArgs e)
        {
            System.Windows.Forms.FolderBrowserDialog dialog = new System.Windows.Forms.FolderBrowserDialog();
            if (dialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                string selectedPath = dialog.SelectedPath;
                string currentPath = Core.Product.CommonUserDataFolderPath;
                string newPath = Path.Combine(selectedPath, "Dockit Archiver");
                try
                {
                    new ProductLicenseManager().OnAppDataFolderChange(currentPath, newPath);
                }
                catch (Exception exception)
                {
                    System.Windows.Forms.MessageBox.Show("The following error has occurred on changing Application Data Folder: \n\n" + exception.Message, Core.Product.ShortName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation);
                    ErrorLogger.GetLogger().WriteError(Guid.Empty, "EvalChecker", "OnAppDataFolderChange", new string[] { exception.Message });
                }
                this.tbProgramFiles.Text = Core.Product.ProgramFilesPath;
                this.tbApplicationData.Text = Core.Product.CommonUserDataFolderPath;
            }
        }

        /// <summary>
        /// Awaiting the dispatcher operation means base.OnPageLoaded runs only after the license
        /// information has been loaded and the activation boxes cleared. Since the method is async
        /// void, exceptions are not returned to the caller.
        /// </summary>
        protected override async void OnPageLoaded()
        {
            await Application.Current.Dispatcher.BeginInvoke(new Action(()=> {
                this.LoadLicenseInformation();

                this.tb_ActivationKey.Text = string.Empty;
                this.tb_Activated.Text = string.Empty;
            }));
            base.OnPageLoaded();
        }

        /// <summary>
        /// Fills in the path and version boxes first, then runs CheckLicense before
        /// LoadPrimaryPanel, which reads the license fields of Core.Product. An exception at any
        /// step is logged and stops the remaining steps.
        /// </summary>
        private void LoadLicenseInformation()
        {
            try
            {
                this.tbProgramFiles.Text = Core.Product.ProgramFilesPath;
                this.tbApplicationData.Text = Core.Product.CommonUserDataFolderPath;
                this.tbProductVersion.Text = Core.Product.Version;

                new ProductLicenseManager().CheckLicense();

                this.LoadPrimaryPanel();
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "HelpView", "LoadLicenseInformation", new string[] { ex.Message });
            }
        }

        /// <summary>
        /// Divides by 1024 up to three times and formats with "#,#.000". The first division is
        /// integer division, so any leftover bytes are dropped. For example, 10737418240 becomes
        /// 10485760, then 10240, then 10, giving "10.000"; 1536 becomes 1 and gives "1.000". Values
        /// under 1024 are returned as a plain number in the current culture.
        /// </summary>
        internal static string FormatBytes(long bytes)
        {
            string str = string.Empty;
            double num = 0.0;
            if (bytes >= 1024L)
            {
                num = bytes / 1024L;
                str = num.ToString("#,#.000", CultureInfo.InvariantCulture);
                if (num >= KILO)
                {
                    num /= KILO;
                    str = num.ToString("#,#.000", CultureInfo.InvariantCulture);
                }
                if (num >= KILO)
                {
                    num /= KILO;
                    str = num.ToString("#,#.000", CultureInfo.InvariantCulture);
                }
                return str;
            }
            num = bytes;
            return num.ToString();
        }

        /// <summary>
        /// Picks the largest binary unit up to TB that the value reaches and rounds to one decimal.
        /// For example, "1572864" is at least MEGA, so it becomes 1.5 and the result is "1.5 MB".
        /// If the input does not parse, d stays 0 and the unit stays empty, giving "0 " with a
        /// trailing space.
        /// </summary>
        internal static string ConvertSize(string bytes)
        {
            string str = string.Empty;
            double d = 0.0;
            string str2 = string.Empty;
            try
            {
                if (double.TryParse(bytes, out d))
                {
                    if (d >= 1099511627776.0)
                    {
                        d /= 1099511627776.0;
                        str2 = "TB";
                    }
                    else if (d >= GIGA)
                    {
                        d /= GIGA;
                        str2 = "GB";
                    }
                    else if (d >= MEGA)
                    {
                        d /= MEGA;
                        str2 = "MB";
                    }
                    else if (d >= KILO)
                    {
                        d /= KILO;
                        str2 = "KB";
                    }
                    else
                    {
                        str2 = "B";
                    }
                }
                str = Math.Round(d, 1) + " " + str2;
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "HelpPage", "ConvertSize", new string[] { ex.Message });
            }
            return str;
        }

        private void LoadPrimaryPanel()
        {
            try
            {
                Core.ProductStatistics statistics = Core.ProductStatisticsManager.GetStatistics();
                double consumedBytes = statistics.TotalBytesConsumed;
                int evalNthDay = Core.Product.EvalNthDay;
                double evalTotalPeriod = Core.Product.EvalTotalPeriod;
                // The formatted allowance from FormatBytes is parsed back with the invariant
                // culture, which accepts its thousands separators. For a 10 GiB allowance, this
                // gives 10, which is multiplied by GIGA below to get back 10737418240 bytes.
                double allowedGigabytes = Convert.ToDouble(FormatBytes(statistics.TotalBytesAllowed), CultureInfo.InvariantCulture);

                double remainingBytes = allowedGigabytes * GIGA - consumedBytes;
                // Usage beyond the allowance is clamped to zero, so the remaining size never shows
                // as negative.
                if (remainingBytes < 0.0)
                {
                    remainingBytes = 0.0;
                }
                string remainingSize = ConvertSize(remainingBytes.ToString());

                // The branches are tested in order. A missing license type comes first, then an
                // expired evaluation period, which takes precedence over every named type. After
                // that come the full licenses, consulting and evaluation. A license type matching
                // none of these leaves the controls as they were.
                if (Core.Product.LicenseType == null || string.IsNullOrEmpty(Core.Product.LicenseType.Trim()))
                {
                    this.tbCustomerName.Text = string.Empty;
                    this.tbLicenseType.Text = "Unable to retrieve license information from the license files.";
                    this.tbLicenseDescription.Text = "Please uninstall and reinstall the application or contact technical support at support@product-vendor.example with the product name and version for more information.";
                }
                else if (Core.Product.IsEvalPeriodExpired)
                {
                    this.tbCustomerName.Text = string.Empty;
                    this.tbLicenseType.Text = Core.Product.LicenseDisplayName;
                    this.tbLicenseDescription.Text = "Your '" + Core.Product.LicenseDisplayName + "' has expired. Please purchase the product to continue using the software by contacting 'sales@product-vendor.example' (or)" + Environment.NewLine + " paste the product key to activate the product, if you have a valid license.";
                }
                else if (Core.Product.LicenseType == "Multi License" || Core.Product.LicenseType == "Single License" || Core.Product.LicenseType == "NFR License")
                {
                    // Full licenses hide the evaluation and validity grids and show maintenance in
                    // one of three states. With no expiry date, the status is "None" and the date
                    // row is hidden. Otherwise it is "Expired" or "Purchased", with the label text
                    // and colour chosen to match.
                    this.gridEvaluation.Visibility = Visibility.Collapsed;
                    this.gridValidity.Visibility = Visibility.Collapsed;
                    this.tbLicenseType.Text = Core.Product.LicenseDisplayName;
                    this.tbCustomerName.Text = Core.Product.CustomerName;
                    this.tbLicenseDescription.Text = Core.Product.LicenseDescription;
                    this.gridMaintenance.Visibility = Visibility.Visible;

                    if (string.IsNullOrEmpty(Core.Product.MaintenanceExpiryDate))
                    {
                        this.tbMaintenanceExpiryDate.Text = Core.Product.MaintenanceExpiryDate;
                        this.tbMaintenanceStatus.Text = "None";
                        this.tbMaintenanceStatus.Foreground = System.Windows.Media.Brushes.DarkBlue;
                        this.tbMaintenanceExpiryLabel.Text = "Expired on:";
                        this.tbMaintenanceExpiryLabel.Visibility = Visibility.Collapsed;
                        this.borderMaintenanceExpiry.Visibility = Visibility.Collapsed;
                    }
                    else if (Core.Product.IsMaintenanceExpired)
                    {
                        this.tbMaintenanceExpiryDate.Text = Core.Product.MaintenanceExpiryDate;
                        this.tbMaintenanceStatus.Text = "Expired";
                        this.tbMaintenanceStatus.Foreground = System.Windows.Media.Brushes.DarkRed;
                        this.tbMaintenanceExpiryLabel.Text = "Expired on:";
                        this.tbMaintenanceExpiryLabel.Visibility = Visibility.Visible;
                        this.borderMaintenanceExpiry.Visibility = Visibility.Visible;
                    }
                    else
                    {
                        this.tbMaintenanceExpiryDate.Text = Core.Product.MaintenanceExpiryDate;
                        this.tbMaintenanceStatus.Text = "Purchased";
                        this.tbMaintenanceStatus.Foreground = System.Windows.Media.Brushes.DarkGreen;
                        this.tbMaintenanceExpiryLabel.Text = "Expires on:";
                        this.tbMaintenanceExpiryLabel.Visibility = Visibility.Visible;
                        this.borderMaintenanceExpiry.Visibility = Visibility.Visible;
                    }
                }
                else if (Core.Product.LicenseType == "Consulting License")
                {
                    this.gridMaintenance.Visibility = Visibility.Collapsed;
                    this.gridEvaluation.Visibility = Visibility.Visible;
                    this.tbLicenseType.Text = Core.Product.LicenseDisplayName;
                    this.tbCustomerName.Text = Core.Product.CustomerName;
                    this.tbValidFrom.Text = Core.Product.ValidFromDate;
                    this.tbValidUntil.Text = Core.Product.ValidUntilDate;
                    this.gridValidity.Visibility = Visibility.Visible;
                    // Remaining days is the total period minus the current day number, for example
                    // 30 - 12 = 18.
                    this.tbRemainingDays.Text = (evalTotalPeriod - evalNthDay).ToString();
                    this.tbRemainingSize.Text = remainingSize;

                    if (Core.Product.IsEvalPeriodExpired)
                    {
                        this.tbLicenseDescription.Text = "Your '" + Core.Product.LicenseDisplayName + "' has expired. Please purchase the product to continue using the software by contacting 'sales@product-vendor.example' (or)" + Environment.NewLine + " paste the product key to activate the product, if you have a valid license.";
                    }
                    else
                    {
                        this.tbLicenseDescription.Text = Core.Product.LicenseDescription;
                    }
                }
                else if (Core.Product.LicenseType == "Evaluation Copy")
                {
                    this.gridMaintenance.Visibility = Visibility.Collapsed;
                    this.gridEvaluation.Visibility = Visibility.Visible;
                    // Evaluation copies show remaining days and size, but hide the validity dates
                    // and put "-" in place of a customer name.
                    this.gridValidity.Visibility = Visibility.Collapsed;
                    this.tbCustomerName.Text = "-";
                    this.tbLicenseType.Text = Core.Product.LicenseDisplayName;
                    this.tbLicenseDescription.Text = Core.Product.LicenseDescription;
                    this.tbRemainingDays.Text = (evalTotalPeriod - evalNthDay).ToString();
                    this.tbRemainingSize.Text = remainingSize;
                }
            }
            catch (Exception ex)
            {
                // Any failure while reading statistics or license data is shown in the panel
                // itself rather than logged, with the exception text in the description box.
                this.tbLicenseType.Text = "The following error occurred while loading license information.";
                this.tbLicenseDescription.Text = ex.Message;
            }
        }
        
    }
}
