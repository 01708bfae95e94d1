using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.Threading.Tasks;
using Core;
using Core.Export;
using Core.Export.Model;
using Core.FileSystem;
using Core.Restore.Models;
using Manager.ViewModel;
using Tests.Core;
using Xunit;

namespace Tests.Manager
{
    // The export, restore and restore settings screens and the permissions panel on the archive the archive
    // job made of the sample site. Where a view model is bound to WPF types the test makes the Core call the screen makes,
    // with the values it builds, or starts the view model past its WPF parts.
    public class ArchiveScreensTests : IClassFixture<SampleArchive>
    {
        static readonly BindingFlags Hidden = BindingFlags.Instance | BindingFlags.NonPublic;
        readonly SampleArchive archive;

        public ArchiveScreensTests(SampleArchive archive) { this.archive = archive; }

        // ExportWindowViewModel.LoadArchiveExportSettings for an item picked in the explorer: its list's and web's
        // element folders, its archived path, metadata for each file (the dialog's default), ListItem for an item file
        // named by its padded number, else File. The export runs behind the licence statistics check (ExportHandler),
        // so it starts at the client the handler hands over to.
        [Fact]
        public async Task ExportingTwoItemsWritesTheirFiles()
        {
            var files = await ArchivedFilesAsync();
            string target = Path.Combine(archive.Root, "export-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(target);

            foreach (var item in new[] { files.First(f => f.ContainingList?.Title == "Documents"), files.First(f => f.ContainingList?.Title == "Tasks") })
            {
                string name = item.Name.Replace(".metadata", "");
                var settings = new ExportSettings
                {
                    ListConfigPath = item.ContainingList.ElementFolderPath,
                    WebConfigPath = item.ParentWeb.ElementFolderPath,
                    TargetPath = Windows(target),
                    AbsolutePath = Windows(item.FullName),
                    CreateMetadataForEachFile = true,
                    Type = int.TryParse(name, out int number) && name == string.Format("{0:00000000}", number) ? ExportType.ListItem : ExportType.File
                };
                await new ExportClient(new ExportHandler(settings, (status, size) => Task.CompletedTask)).RunExportAsync();
            }

            var written = Directory.GetFiles(target, "*", SearchOption.AllDirectories);
            Assert.Contains(written, f => Path.GetFileName(f) == "Report.txt");
            Assert.Contains(written, f => Path.GetFileName(f) == "Report.txt.xlsx");
            Assert.Contains(written, f => Path.GetFileName(f) == "Plan kickoff.xlsx");
            // A file's own sheet links the exported file itself, not the export's root folder.
            var cells = ArchiveUseTests.SheetCells(written.Single(f => Path.GetFileName(f) == "Report.txt.xlsx"));
            Assert.EndsWith("Report.txt\"", cells.First(c => c.StartsWith("HYPERLINK(")));
        }

        // "Export This Item" on a snapshot (ExportWindowViewModel.EnumerateSnapAsync; the dialog's command hands over to
        // it past the dialog itself) exports each web of the snapshot with its lists' files.
        [Fact]
        public async Task ExportingASnapshotWritesItsFiles()
        {
            var screen = new ExportWindowViewModel(archive.Snap, "Export This Item") { TargetExportFolderPath = Path.Combine(archive.Root, "snap-export") };
            Directory.CreateDirectory(screen.TargetExportFolderPath);

            await (Task)typeof(ExportWindowViewModel).GetMethod("EnumerateSnapAsync", Hidden).Invoke(screen, null);

            var written = Directory.GetFiles(screen.TargetExportFolderPath, "*", SearchOption.AllDirectories).Select(Path.GetFileName).ToList();
            Assert.Contains("Report.txt", written);
            Assert.Contains("notes.txt", written);
        }

        // The permissions panel of a file found by search: its constructor and the detail view's register the rows with
        // WPF, which doesn't load here, so both are made without them; the panel loads the rows as its toggle command does.
        [Fact]
        public async Task AFilesPermissionsPanelListsItsArchivedRoles()
        {
            var report = (await ArchivedFilesAsync()).Single(f => f.ContainingList?.Title == "Documents");
            var detail = (ArchiveDetailViewModel)FormatterServices.GetUninitializedObject(typeof(ArchiveDetailViewModel));
            detail.CurrentItem = new ArchiveDetailViewItemViewModel(detail, new SearchListViewItemModel(null, report, archive.Name, archive.Snap), null);
            var panel = (ArchivePermissionsViewModel)FormatterServices.GetUninitializedObject(typeof(ArchivePermissionsViewModel));
            typeof(ArchivePermissionsViewModel).GetField("_lockObject", Hidden).SetValue(panel, new object());

            await (Task)typeof(ArchivePermissionsViewModel).GetMethod("LoadProperties", Hidden).Invoke(panel, new object[] { detail.CurrentItem });

            Assert.Equal("Permissions - Report.txt", panel.ArchiveItemName);
            Assert.Equal(new[] { "Full Control User", "Read User" }, panel.ArchiveItemPermissions.Select(p => p.Name + " " + p.Type));
        }

        // The restore settings' domain mapping view: rows are the settings' mappings plus a blank row to type in; its
        // save command keeps the rows with both names and saves the settings, which the restore job reads back from
        // the same folder (RestoreHandler.ExecuteAsync).
        [Fact]
        public async Task DomainMappingsSavedFromTheScreenAreReadBackByTheRestoreJobsLoader()
        {
            var settings = new RestoreSettings();
            settings.DomainMapping.Add(new DomainMapping { Source = "contoso.test", Target = "fabrikam.test" });
            var screen = new DomainMappingViewModel(settings);
            screen.DomainMappingItems[1].SourceDomainName = "northwind.test";
            screen.AddNewDomainCommand.Execute(null);
            screen.DomainMappingItems[2].SourceDomainName = "adatum.test";
            screen.DomainMappingItems[2].TargetDomainName = "woodgrove.test";

            RestoreSettings loaded = await SavedForTheRestoreJobAsync(() => screen.DomainMappingSettingsSaveCommand.Execute(screen));

            Assert.Equal(new[] { "contoso.test>fabrikam.test", "adatum.test>woodgrove.test" }, loaded.DomainMapping.Select(m => m.Source + ">" + m.Target));
        }

        // "Add to restore" on an archived item gives the restore page a view model built from the restore settings and
        // adds the item to its queue; Restore saves the settings where the restore job reads them.
        [Fact]
        public async Task AnItemAddedToTheRestorePagesQueueIsSavedForTheRestoreJob()
        {
            var screen = new RestoreHomePageViewModel(new RestoreSettings());
            var source = new RestoreSource { Type = RestoreSourceType.File, AbsolutePath = Directory.GetFiles(archive.Snap.SnapFolderPath, "*.content", SearchOption.AllDirectories).First(), Url = "http://localhost/sites/demo" };
            screen.ItemsToRestoreViewModel.AddItem(new RestoreItem(source, new RestoreTarget { Url = "http://localhost/sites/target", ID = "b1c2d3e4-0000-4000-8000-000000000001" }));

            RestoreSettings loaded = await SavedForTheRestoreJobAsync(() => screen.SaveSettingsCommand.Execute(null));

            Assert.Single(screen.ItemsToRestoreViewModel.RestoreItems);
            Assert.Equal(source.AbsolutePath, loaded.RestoreItems.Single().Source.AbsolutePath);

            // Refreshing a queued file's figures counts the items of its list (the sample's Documents), not a whole site.
            await Pelvera.SharePoint.Core.SPClaimsContext.CreateContextAsync(source.Url, Pelvera.SharePoint.Core.SPAuthenticationMode.Windows, new System.Net.NetworkCredential());
            var queued = screen.ItemsToRestoreViewModel.RestoreItems.Single();
            queued.RefreshStatsCommand.Execute(null);
            for (int wait = 0; wait < 100 && queued.StatsText == "Refreshing..."; wait++) await Task.Delay(50);
            Assert.Matches(@"^\d+ Items$", queued.StatsText);
        }

        // Moving a queued item up changes the order the restore job runs the queue in, not only the list shown.
        [Fact]
        public async Task AQueuedItemMovedUpIsSavedInThatOrderForTheRestoreJob()
        {
            var screen = new RestoreHomePageViewModel(new RestoreSettings());
            var paths = Directory.GetFiles(archive.Snap.SnapFolderPath, "*.content", SearchOption.AllDirectories).Take(2).ToList();
            foreach (string path in paths)
                screen.ItemsToRestoreViewModel.AddItem(new RestoreItem(new RestoreSource { Type = RestoreSourceType.File, AbsolutePath = path }, new RestoreTarget { Url = "http://localhost/sites/target" }));
            screen.ItemsToRestoreViewModel.MoveItemUpCommand.Execute(screen.ItemsToRestoreViewModel.RestoreItems[1]);

            RestoreSettings loaded = await SavedForTheRestoreJobAsync(() => screen.SaveSettingsCommand.Execute(null));

            Assert.Equal(new[] { paths[1], paths[0] }, loaded.RestoreItems.Select(i => i.Source.AbsolutePath));
        }

        // Runs a screen's save (which saves in the background) and reads the restore settings back from the folder the restore
        // job loads them from (RestoreHandler.ExecuteAsync).
        static async Task<RestoreSettings> SavedForTheRestoreJobAsync(Action save)
        {
            string folder = Path.Combine(Product.CommonUserDataFolderPath, "Restore", "Settings");
            File.Delete(Path.Combine(folder, RestoreSettings.FILE_NAME));
            save();
            RestoreSettings loaded = null;
            for (int wait = 0; wait < 100 && loaded == null; wait++, await Task.Delay(50))
                loaded = await RestoreSettings.LoadProjectAsync(folder);
            return loaded;
        }

        // The archived files of the snapshot, as the search index walks it.
        async Task<List<FileSystemInfoCache>> ArchivedFilesAsync()
        {
            var files = new List<FileSystemInfoCache>();
            await FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.ArchiveFolderTraversal).TraverseAsync(archive.Snap.SnapFolderPath,
                FileSystemTraversalOption.Files | FileSystemTraversalOption.Folders | FileSystemTraversalOption.Recursive,
                (info, path, name) => { if (!info.IsDirectory) files.Add(info); return Task.FromResult(FileSystemTraversalCallbackResult.Continue); });
            return files;
        }

        // The export parses the paths it is given at their backslashes, as the program's paths on Windows are written
        // (the runs here map them back with MONO_IOMAP).
        static string Windows(string path) => path.Replace('/', '\\');
    }
}
