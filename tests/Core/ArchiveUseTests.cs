/*
 * Checks what can be done with an archive the archive job already wrote; every test shares it
 * through the SampleArchive class fixture. Browsing tests open the snapshot's web .config folder
 * through the archive folder traversor and its caches. The search and activity tests run a crawler
 * that writes a SQLite index under the product's index folders, then query it with Query. The
 * export test runs ExportHandler on the library and reads the written files and the workbook
 * through SheetCells. Tests that need files of their own write them under archive.Root, in the
 * unversioned, unterminated and export folders.
 */
using System.Collections.Generic;
using System.Data.SQLite;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Core;
using Core.Activity;
using Core.Archive;
using Core.Archive.Models;
using Core.Export;
using Core.Export.Model;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using Core.FileSystem;
using Core.Search;
using Xunit;

namespace Tests.Core
{
    // Repositories, browsing, search, export and the archive activity log over an archive the
    // archive job made.
    public class ArchiveUseTests : IClassFixture<SampleArchive>
    {
        /// <summary>
        /// xUnit builds the fixture once for the class and passes the same instance to each test,
        /// so its repository and snapshot are shared.
        /// </summary>
        readonly SampleArchive archive;

        public ArchiveUseTests(SampleArchive archive) { this.archive = archive; }

        [Fact]
        public async Task TheArchivedRepositoryIsListedWithItsSnapshot()
        {
            var repos = new List<ArchiveRepository>();
            await ArchiveRepository.EnumerateReposAsync(repos.Add);

            // Single requires exactly one repository of the fixture's name, holding exactly one
            // snapshot.
            Assert.Equal(archive.Snap.SnapName, (await repos.Single(r => r.Name == archive.Name).Snaps).Single().SnapName);
        }

        [Fact]
        public async Task TraversingALibraryGivesItsFilesWithPropertiesAndVersions()
        {
            var traversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.ArchiveFolderTraversal);
            // The web's config folder must be the only .config folder directly in the snapshot;
            // the lists' config folders lie one level further down.
            var webConfig = Directory.GetDirectories(archive.Snap.SnapFolderPath, "*.config").Single();
            var web = await ArchiveWebCache.CreateCache(traversor.CreateDirectoryCache(webConfig));
            var library = (await web.AllLists).Single(l => l.Title == "Documents");

            var found = new List<FileSystemInfoCache>();
            // Files, Folders and Recursive make the traversal report the Reports folder and the
            // file inside it; the callback keeps every entry and always continues.
            await traversor.TraverseAsync(library, FileSystemTraversalOption.Files | FileSystemTraversalOption.Folders | FileSystemTraversalOption.Recursive,
                (info, path, name) => { found.Add(info); return Task.FromResult(FileSystemTraversalCallbackResult.Continue); });

            Assert.Equal("Reports", found.Single(f => f.IsDirectory).Name);
            var report = found.Single(f => !f.IsDirectory);
            Assert.Equal("Report.txt", report.ArchiveEntity.Name);
            Assert.Equal("Quarterly report", (await report.Properties)["Title"]);
            // _UIVersionString gives the current version 2.0, while the single older version 1.0
            // has its own file with different content.
            Assert.Equal("2.0", (await report.Properties)["_UIVersionString"]);
            Assert.Equal("1.0", report.FileVersions.Single().VersionLabel);
            Assert.NotEqual(File.ReadAllText(report.FullName), File.ReadAllText(report.FileVersions.Single().File.FullName));
        }
        [Fact]
        public async Task AListItemWithoutAVersionsFileIsMountedAsItsMetadataFile()
        {
            var traversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.ArchiveFolderTraversal);
            var web = await ArchiveWebCache.CreateCache(traversor.CreateDirectoryCache(Directory.GetDirectories(archive.Snap.SnapFolderPath, "*.config").Single()));
            // This is set before CreateFileCache, so the cache for the copied metadata file is
            // made with Tasks as the traversor's list.
            traversor.ContainingList = (await web.AllLists).Single(l => l.Title == "Tasks");
            var item = Directory.GetFiles(archive.Snap.SnapFolderPath, "00000002.metadata", SearchOption.AllDirectories).Single();
            var folder = Directory.CreateDirectory(Path.Combine(archive.Root, "unversioned")).FullName;
            // Only the .metadata file is copied into a fresh folder, so no versions file lies
            // beside it; passing true lets the copy replace one already there.
            File.Copy(item, Path.Combine(folder, "00000002.metadata"), true);

            var mounted = await traversor.CreateFileCache(Path.Combine(folder, "00000002.metadata")).CreateStubFileAsync(traversor.CreateDirectoryCache(folder));

            Assert.True(mounted.Exists);
            // The mounted stub takes the metadata file's own length.
            Assert.Equal(new FileInfo(item).Length, mounted.Length);
        }

        [Fact]
        public async Task TheSearchIndexFindsAnItemByAWordOfItsTitleAndNothingForAnUnknownWord()
        {
            await new ArchiveRepositoryCrawler(archive.Repository).StartAsync();
            // The index lies at SearchIndexFolder/<repository>/<snapshot>/<INDEXDB_FILE_NAME>.
            var index = Path.Combine(Product.SearchIndexFolder, archive.Name, archive.Snap.SnapName, ArchiveRepositoryCrawler.INDEXDB_FILE_NAME);

            // MATCH is SQLite's full-text operator, so the word Quarterly from the title Quarterly
            // report finds Report.txt, while an unknown word gives no row.
            Assert.Equal(new[] { "Report.txt" }, Query(index, "SELECT title FROM repo WHERE metadata match @searchText", "Quarterly"));
            Assert.Empty(Query(index, "SELECT title FROM repo WHERE metadata match @searchText", "zeppelin"));
            // The web's own folder lies outside any list and is indexed too.
            Assert.NotEmpty(Query(index, "SELECT title FROM repo WHERE listElement = @searchText", ""));
        }

        [Fact]
        public async Task TheActivityIndexHoldsARowPerArchivedItem()
        {
            await new ArchiveActivityCrawler(archive.Snap, archive.Name).StartAsync();
            var index = Path.Combine(Product.ArchiveActivityIndexFolder, archive.Name, archive.Snap.SnapName, ArchiveActivityCrawler.INDEXDB_FILE_NAME);

            var rows = Query(index, "SELECT Remarks FROM archive_activity WHERE Status match @searchText", "Done");
            // Six rows have Status Done for this snapshot, and the next assert requires that none
            // is Failed.
            Assert.Equal(6, rows.Count);
            Assert.Contains("File version archived successfully", rows);
            Assert.Empty(Query(index, "SELECT Remarks FROM archive_activity WHERE Status match @searchText", "Failed"));
        }

        [Fact]
        public async Task TheActivityIndexHoldsTheLastRowOfALogWithoutAClosingLineBreak()
        {
            // A list's log as the job wrote it, less its last line break, in a snapshot of its own.
            var log = Directory.GetFiles(archive.Snap.SnapFolderPath, "ArchivedItems.csv", SearchOption.AllDirectories).First();
            // A separate snapshot folder under archive.Root, with one list.config folder, keeps
            // this log apart from the shared snapshot.
            var snapFolder = Path.Combine(archive.Root, "unterminated", archive.Snap.SnapName);
            Directory.CreateDirectory(Path.Combine(snapFolder, "list.config"));
            // TrimEnd removes every trailing CR and LF, so the last row ends without a line break.
            File.WriteAllText(Path.Combine(snapFolder, "list.config", "ArchivedItems.csv"), File.ReadAllText(log).TrimEnd('\r', '\n'));
            var snap = new ArchiveSnap(archive.Repository, FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal).CreateDirectoryCache(snapFolder));

            await new ArchiveActivityCrawler(snap, "unterminated").StartAsync();
            var index = Path.Combine(Product.ArchiveActivityIndexFolder, "unterminated", snap.SnapName, ArchiveActivityCrawler.INDEXDB_FILE_NAME);

            // The log's first line is its header, so a log of n lines must give n - 1 Done rows,
            // the unterminated last one included.
            Assert.Equal(File.ReadAllLines(log).Length - 1, Query(index, "SELECT Remarks FROM archive_activity WHERE Status match @searchText", "Done").Count);
        }

        [Fact]
        public async Task ExportingALibraryWritesItsFilesAndVersionsAndReplacesAnEarlierMetadataSheet()
        {
            var web = Directory.GetDirectories(archive.Snap.SnapFolderPath, "*.config").Single();
            // The library's config folder lies inside the web's data folder, which is the web
            // config path less .config; the folder picked is the one whose List.xml mentions
            // Documents.
            var library = Directory.GetDirectories(web.Substring(0, web.Length - ".config".Length), "*.config")
                .Single(d => File.ReadAllText(Path.Combine(d, "List.xml")).Contains("Documents"));
            var target = Path.Combine(archive.Root, "export");
            Directory.CreateDirectory(target);
            // Plain text is stored under the workbook's name. SheetCells later opens that file as
            // a workbook, so the export must have replaced it.
            File.WriteAllText(Path.Combine(target, "Documents.xlsx"), "an earlier export");

            var settings = new ExportSettings { Type = ExportType.List, WebConfigPath = web, ListConfigPath = library,
                AbsolutePath = library.Substring(0, library.Length - ".config".Length), TargetPath = target };
            var sizes = new List<long>();
            // The progress callback records each reported size; two positive sizes are expected,
            // one for the current Report.txt and one for its 1.0 version.
            await new ExportHandler(settings, (message, size) => { sizes.Add(size); return Task.CompletedTask; }).ExecuteAsync();

            var sample = Path.Combine(Path.GetDirectoryName(typeof(ArchiveUseTests).Assembly.Location), "data", "sharepoint", "localhost", "sites", "demo", "files");
            Assert.Equal(File.ReadAllText(Path.Combine(sample, "report-v2.txt")), File.ReadAllText(Path.Combine(target, "Documents", "Reports", "Report.txt")));
            // The older version goes into a v1.0 folder beside the current file.
            Assert.Equal(File.ReadAllText(Path.Combine(sample, "report-v1.txt")), File.ReadAllText(Path.Combine(target, "Documents", "Reports", "v1.0", "Report.txt")));
            Assert.Equal(2, sizes.Count(s => s > 0));
            var cells = SheetCells(Path.Combine(target, "Documents.xlsx"));
            Assert.Contains("Source Path", cells);
            Assert.Contains("Quarterly report", cells);
            Assert.Contains("Report draft", cells);
            // Every cell's reference must carry its row's number; for example, row 3 may hold only
            // A3, B3 and so on.
            using (var sheet = SpreadsheetDocument.Open(Path.Combine(target, "Documents.xlsx"), false))
                foreach (var row in sheet.WorkbookPart.WorksheetParts.Single().Worksheet.Descendants<Row>())
                    Assert.All(row.Elements<Cell>(), c => Assert.Matches("^[A-Z]+" + row.RowIndex + "$", c.CellReference.Value));
        }

        // The texts of a metadata sheet's cells.
        internal static List<string> SheetCells(string path)
        {
            using (var sheet = SpreadsheetDocument.Open(path, false))
            {
                // SharedStringTablePart may be absent, leaving strings null. A shared-string
                // cell's value is an index into that table, so CellValue 4 gives the fifth item;
                // any other cell gives its inner text.
                var strings = sheet.WorkbookPart.SharedStringTablePart?.SharedStringTable.Elements<SharedStringItem>().Select(i => i.InnerText).ToList();
                return sheet.WorkbookPart.WorksheetParts.Single().Worksheet.Descendants<Cell>()
                    .Select(c => c.DataType?.Value == CellValues.SharedString ? strings[int.Parse(c.CellValue.Text)] : c.InnerText).ToList();
            }
        }
        internal static List<string> Query(string index, string sql, string text)
        {
            using (var connection = new SQLiteConnection("Data Source=" + index))
            using (var command = new SQLiteCommand(sql, connection))
            {
                connection.Open();
                command.Parameters.AddWithValue("@searchText", text);
                var values = new List<string>();
                using (var reader = command.ExecuteReader())
                    while (reader.Read()) values.Add(reader.GetString(0));
                return values;
            }
        }
    }
}
