/*
 * Code-behind for a developer page whose buttons exercise core subsystems by hand. It can create a
 * directory, or a small UTF-8 file, at the path typed into a textbox, and show the result in a
 * status text. It can save a one-item restore configuration and then launch the Core executable in
 * restore mode. It can also run the view model's folder analysis over every snapshot of every
 * archive repository, or over one fixed folder.
 */
#region Usings

using Core;
using Core.Archive;
using Core.Restore;
using Core.Restore.Models;
using Core.Settings;
using Manager.Dialogs;
using Manager.ViewModel;
using Microsoft.SharePoint.Client;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using Pelvera.SharePoint.Core.Extensions;

#endregion

namespace Manager.Pages
{
    public partial class DeveloperDashboard : ContentPage
    {
        #region Constructors

        /// <summary>
        /// Passes the page key to the base ContentPage; title and description are both set to the
        /// same string.
        /// </summary>
        public DeveloperDashboard() : base("PRODUCT-DEVELOPER-PAGE")
        {
            InitializeComponent();
            PageTitle = "DeveloperPage";
            PageDescription = "DeveloperPage";
        }

        #endregion

        /// <summary>
        /// Creates a directory at the textbox path through the core file-system handler, then shows
        /// "Done."; any exception's message replaces the status text instead.
        /// </summary>
        private void CreateFile(object sender, RoutedEventArgs e)
        {
            try
            {
                Core.FileSystem.FileSystemHandler.CreateHandler().CreateDirectory(archiveItemTextbox.Text);
                fileStatusText.Text = "Done.";
            }
            catch(Exception ex)
            {
                fileStatusText.Text = ex.Message;
            }
        }

        async private void CreateFile1(object sender, RoutedEventArgs e)
        {
            try
            {
                // The using block disposes the handler-created stream, so the file is closed once
                // the copy finishes or throws.
                using (FileStream fs = Core.FileSystem.FileSystemHandler.CreateHandler().CreateFile(archiveItemTextbox.Text))
                {
                    string str = "Hello, World";
                    // "Hello, World" encodes to 12 UTF-8 bytes, which are copied from the memory
                    // stream into the new file.
                    byte[] data = Encoding.UTF8.GetBytes(str);
                    MemoryStream stream = new MemoryStream(data);
                    await stream.CopyToAsync(fs);
                    await stream.FlushAsync();
                    stream.Close();
                    stream = null;
                }
            }
            catch (Exception ex)
            {
                fileStatusText.Text = ex.Message;
            }
        }

        /// <summary>
        /// Awaits the settings save first, so the configuration exists on disk before the child
        /// process starts.
        /// </summary>
        async private void CreateList(object sender, RoutedEventArgs e)
        {
            await RestoreSettings();
            // Core.exe is looked up in the same directory as the running executable.
            String archivUIPath = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName), "Core.exe");
            Process proc = new Process();
            proc.StartInfo.FileName = archivUIPath;
            // Passes the restoreConfigPath textbox value as the first argument, followed by the
            // /Restore switch.
            proc.StartInfo.Arguments = restoreConfigPath.Text.DoubleQuoted() + " /Restore";
            proc.StartInfo.Verb = "Open";
            proc.Start();
        }

        /// <summary>
        /// Pairs one file source from a local snapshot with one list target, adds that pair to
        /// RestoreItems and saves the settings.
        /// </summary>
        async private Task RestoreSettings()
        {
               RestoreSettings restoreSettings = new RestoreSettings();
               RestoreSource source = new RestoreSource();
               // AbsolutePath equals WebConfigFolderPath plus RelativePath plus ItemName; the two
               // relative folders are the WebID and ListID values.
               source.AbsolutePath = @"C:\Users\Public\Documents\Archiver\Repos\D\20181015-122158\5354e829-719f-4082-a1e9-93e2a8eeded5\5617f84b-4e34-4229-91fa-b6476ce22809\Dockit.xlsx";
               source.ItemName = "Dockit.xlsx";
               source.RelativePath = @"\5354e829-719f-4082-a1e9-93e2a8eeded5\5617f84b-4e34-4229-91fa-b6476ce22809\";
               source.ListID = new Guid(@"5617f84b-4e34-4229-91fa-b6476ce22809");
               source.WebID = new Guid(@"5354e829-719f-4082-a1e9-93e2a8eeded5");
               source.Title = "Dockit";
               source.Type = RestoreSourceType.File;
               source.Description = "";
               // ListConfigFolderPath is WebConfigFolderPath with the WebID folder appended.
               source.ListConfigFolderPath = @"C:\Users\Public\Documents\Archiver\Repos\D\20181015-122158\5354e829-719f-4082-a1e9-93e2a8eeded5";
               source.WebConfigFolderPath = @"C:\Users\Public\Documents\Archiver\Repos\D\20181015-122158";

               RestoreTarget target = new RestoreTarget();
               target.Type = RestoreTargetType.List;
               target.Url = "https://sharepoint.example/Dockit/Dockit1/";
               target.Title = "Lib2";
               target.ID = "A6966BA9-4E51-414E-B442-4885046E0F5F";
               target.ParentWebUrl = "https://sharepoint.example/Dockit/Dockit1/";
               target.Description = "";

               restoreSettings.RestoreItems.Add(new RestoreItem(source, target));
               await restoreSettings.SaveAsync();
        }

        async private void UpdateMetadata(object sender, RoutedEventArgs e)
        {
            var viewModel = DataContext as DeveloperDashboardViewModel;
            
            // All repositories are collected through the enumeration callback before any snapshot
            // is processed.
            var repos = new List<ArchiveRepository>();
            await ArchiveRepository.EnumerateReposAsync((repo) =>
            {
                repos.Add(repo);
            });

            // Task.Run keeps the loop off the UI thread; each repository's snaps are awaited, and
            // the snapshot folders are analysed one at a time, in order.
            await Task.Run(async () =>
            {
                foreach (var repo in repos)
                {
                    var snaps = await repo.Snaps;
                    foreach (var snap in snaps)
                    {
                        await viewModel.RunForFolder(snap.SnapFolderPath);
                    }
                }
            });
        }

        /// <summary>
        /// Runs the same folder analysis on a single fixed local folder.
        /// </summary>
        async private void AnalysisSnap(object sender, RoutedEventArgs e)
        {
            var viewModel = DataContext as DeveloperDashboardViewModel;
            var path = "C:\\CMPContent";
            await viewModel.RunForFolder(path);
        }
    }
}
