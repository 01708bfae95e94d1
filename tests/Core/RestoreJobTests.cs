/*
 * Runs the restore job on content from the shared SampleArchive fixture and checks what lands in a
 * fresh copy of the demo site and in the RestoredItems log. Each test copies the demo site to its
 * own URL with CopySampleSiteTo, reshaping its site.json where the case needs it. It then builds a
 * RestoreItem from the snapshot's folders and passes it to RestoreAsync. RestoreAsync fills an
 * uninitialized RestoreHandler, prepares it, opens a claims context for the target URL and runs
 * RestoreClient on that one item. The asserts open the target through SiteStore and compare its
 * content with the sample files that Sample locates.
 */
using System;
using System.Collections.Concurrent;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.Threading;
using System.Threading.Tasks;
using ContentTypeRestore;
using Core;
using Core.Activity;
using Core.FileSystem;
using Core.Restore;
using Core.Restore.Models;
using Manager.ViewModel;
using Profile = Core.Archive.Models.Profile;
using Pelvera.SharePoint.Core;
using SharePointStandIn;
using Newtonsoft.Json.Linq;
using Xunit;
using File = System.IO.File;

namespace Tests.Core
{
    // The restore job from an archive the archive job made into another stand-in site. The job window's
    // RestoreHandler is a WPF class (its timer runs on the window's dispatcher), so the tests start where it hands over:
    // a handler without its window, the settings and log it prepares, the connection it makes, RestoreClient.RunRestoreAsync.
    public class RestoreJobTests : IClassFixture<SampleArchive>
    {
        /// <summary>
        /// Ids of the archived library and Tasks list and of the archived site and web. The
        /// snapshot names list folders after these ids (Library + ".config"), and copies of the
        /// demo site keep them unless a test rewrites site.json.
        /// </summary>
        const string TargetUrl = "http://localhost/sites/target", Library = "b1c2d3e4-0000-4000-8000-000000000001", Tasks = "b1c2d3e4-0000-4000-8000-000000000002",
            SiteId = "5d1b2c7e-1a0f-4c43-9a55-2f0d3b6e7a01", WebId = "8a3e6f20-55b1-4b0e-9d7c-0c4f1e2d3a01";
        /// <summary>
        /// One instance is shared by every test of the class. Tests that must edit archived files
        /// work on copies of them, but the Detail.xml copy below goes into the shared snapshot
        /// itself.
        /// </summary>
        readonly SampleArchive archive;

        public RestoreJobTests(SampleArchive archive) { this.archive = archive; }

        // A file picked alone in the archive (a search or explorer row's "add to restore"): the detail view model gives
        // the source, with the settings the job program copies into the snapshot at its start; the target is the
        // library of another site as the restore target page sets it. Its versions have no check-in comment.
        [Fact]
        public async Task RestoringAFilePickedAloneIntoAnExistingLibraryBringsItsContentAndWritesARow()
        {
            // Renaming the copy's Report.txt to Old.txt leaves no item at the restored file's URL,
            // so the restore creates Report.txt instead of replacing one.
            CopySampleSiteTo("target", site => site.Replace("\"Report.txt\"", "\"Old.txt\""));
            Directory.CreateDirectory(archive.Snap.SnapSettingsFolderPath);
            // Overwrite is true, so an existing Detail.xml in the snapshot settings folder is
            // replaced.
            File.Copy(Path.Combine(archive.Repository.RepoSettingsFolderPath, "Detail.xml"), Path.Combine(archive.Snap.SnapSettingsFolderPath, "Detail.xml"), true);
            FileSystemInfoCache file = null;
            // Walks the whole snapshot and keeps the last entry whose archive entity is named
            // Report.txt; if none matches, file stays null and is handed to the row as null.
            await FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.ArchiveFolderTraversal).TraverseAsync(archive.Snap.SnapFolderPath,
                FileSystemTraversalOption.Files | FileSystemTraversalOption.Folders | FileSystemTraversalOption.Recursive,
                (info, path, name) => { if (info.ArchiveEntity?.Name == "Report.txt") file = info; return Task.FromResult(FileSystemTraversalCallbackResult.Continue); });
            var detail = (ArchiveDetailViewModel)FormatterServices.GetUninitializedObject(typeof(ArchiveDetailViewModel)); // its panes' view models are WPF's
            // The file is wrapped as a search row with the archive name and snapshot, which is
            // what LoadSourceDetails reads to build the RestoreSource.
            detail.CurrentItem = new ArchiveDetailViewItemViewModel(detail, new SearchListViewItemModel(null, file, archive.Name, archive.Snap), string.Empty);
            // ID names the target library, while Url is the Reports folder inside it where the
            // file is placed.
            var target = new RestoreTarget { ID = Library, Url = TargetUrl + "/Shared Documents/Reports",
                Profile = new Profile { Name = Environment.UserName, AuthenticationMode = SPAuthenticationMode.Windows } };

            var rows = await RestoreAsync(new RestoreItem(await detail.LoadSourceDetails(), target));

            // SiteStore.Open reads the target site's state as the restore left it; the library is
            // found by the same id the copy kept.
            var library = SiteStore.Open(TargetUrl).Site.RootWeb.FindList(Guid.Parse(Library));
            var report = library.FindItemByUrl("/sites/target/Shared Documents/Reports/Report.txt");
            Assert.Equal("Quarterly report", report.Values["Title"]);
            // The current content must match report-v2.txt, the latest archived version, read from
            // the file path the store records for the item.
            Assert.Equal(File.ReadAllText(Sample("report-v2.txt")), File.ReadAllText(Path.Combine(SiteStore.Open(TargetUrl).Folder, report.FilePath)));
            Assert.Equal("Report draft", report.Versions.Single().Values["Title"]);
            // The version's creator is taken from archived metadata rather than from the account
            // the test runs under.
            Assert.Equal(7, report.Versions.Single().CreatedById); // the archived v1.0's Editor, not the restoring user
            Assert.True(report.HasUniqueRoleAssignments);
            // Principals are sorted before the comparison because the assertion does not depend on
            // the order of the assignments.
            Assert.Equal(new[] { 7, 9 }, report.RoleAssignments.Select(r => r.PrincipalId).OrderBy(i => i));
            // Log rows are CSV lines whose last two quoted fields are the remark and the status.
            Assert.Equal(2, rows.Count(r => r.EndsWith("\"File restored successfully.\",\"Done\"")));
        }

        /// <summary>
        /// Restores the archived library and then the Tasks list, as two separate runs, into a copy
        /// whose root web has no lists, then checks the created lists and the activity index built
        /// from the run.
        /// </summary>
        [Fact]
        public async Task RestoringListsIntoASiteWithoutThemCreatesThemWithTheirColumnsItemsFilesVersionsAndPermissions()
        {
            // With RootWeb.Lists emptied, neither archived list exists in the target, so both are
            // created rather than merged.
            CopySampleSiteTo("lists", site => { var json = JObject.Parse(site); json["RootWeb"]["Lists"] = new JArray(); return json.ToString(); });
            // Single throws unless the snapshot holds exactly one web config folder; its content
            // folder is the same path without ".config".
            var web = Directory.GetDirectories(archive.Snap.SnapFolderPath, "*.config").Single();
            var content = web.Substring(0, web.Length - ".config".Length);
            // Each list is restored with the web as its target (type Web, the web's id), so the
            // list is created inside that web.
            RestoreItem Item(string list) => new RestoreItem(
                new RestoreSource { Type = RestoreSourceType.List, SiteID = SiteId, WebConfigFolderPath = web, ListConfigFolderPath = Path.Combine(content, list + ".config"), AbsolutePath = Path.Combine(content, list) },
                new RestoreTarget { ID = WebId, Url = "http://localhost/sites/lists", Type = RestoreTargetType.Web, Profile = new Profile { Name = Environment.UserName, AuthenticationMode = SPAuthenticationMode.Windows } });

            // Each call builds its own handler, statistics and log writer and returns only the
            // rows of its own run.
            var libraryRows = await RestoreAsync(Item(Library));
            var rows = await RestoreAsync(Item(Tasks));

            var store = SiteStore.Open("http://localhost/sites/lists");
            var library = store.Site.RootWeb.Lists.Single(l => l.Title == "Documents");
            // The Reports folder is recreated as a folder item, not as a file.
            Assert.True(library.Items.Single(i => i.Name == "Reports").IsFolder);
            var report = library.Items.Single(i => i.Name == "Report.txt");
            Assert.Equal(File.ReadAllText(Sample("report-v2.txt")), File.ReadAllText(Path.Combine(store.Folder, report.FilePath)));
            // The single older version keeps its own content file, which must equal report-v1.txt.
            Assert.Equal(File.ReadAllText(Sample("report-v1.txt")), File.ReadAllText(Path.Combine(store.Folder, report.Versions.Single().FilePath)));
            Assert.Equal("Quarterly report/Report draft", report.Values["Title"] + "/" + report.Versions.Single().Values["Title"]); // versions without a check-in comment
            Assert.Equal(new[] { 7, 9 }, report.RoleAssignments.Select(r => r.PrincipalId).OrderBy(i => i));
            Assert.Equal(4, libraryRows.Count(r => r.EndsWith(",\"Done\"")));
            var tasks = store.Site.RootWeb.Lists.Single(l => l.Title == "Tasks");
            Assert.Equal("Choice", tasks.FindField("Priority").TypeAsString);
            Assert.Contains("Priority", tasks.ContentTypes.Single(c => c.Name == "Item").FieldLinks);
            Assert.Equal("Lookup", tasks.FindField("After").TypeAsString); // its lookup list found at the archived list's URL
            Assert.Equal(new[] { "Plan kickoff:High", "Book room:Normal" }, tasks.Items.Select(i => i.Values["Title"] + ":" + i.Values["Priority"]));
            Assert.Equal(new[] { "Plan:Normal" }, tasks.Items[0].Versions.Select(v => v.Values["Title"] + ":" + v.Values["Priority"]));
            // Modified is converted to UTC and formatted as sortable, so the result does not
            // depend on the machine's time zone.
            Assert.Equal("7 2024-02-05T08:00:00", tasks.Items[0].EditorId + " " + tasks.Items[0].Modified.ToUniversalTime().ToString("s")); // the current version's archived editor and time
            Assert.Equal(new[] { 9 }, tasks.Items[1].RoleAssignments.Select(r => r.PrincipalId)); // the item's own permissions (00000002.permissions)
            var attachment = tasks.Items[0].Attachments.Single();
            Assert.Equal(File.ReadAllText(Sample("notes.txt")), File.ReadAllText(Path.Combine(store.Folder, attachment.FilePath)));
            Assert.Equal(4, rows.Count(r => r.EndsWith(",\"Done\"")));

            // The restore history screen hands the run's folder in Windows form to the activity crawler.
            await new RestoreActivityCrawler(Product.RestoreTimestampFolder.Replace('/', '\\')).StartAsync();
            // The crawler writes its database into a subfolder named after the last segment of the
            // run's timestamp folder.
            var index = Path.Combine(Product.RestoreActivityIndexFolder, Path.GetFileName(Product.RestoreTimestampFolder), RestoreActivityCrawler.INDEXDB_FILE_NAME);
            // The full-text match on Status finds four Done rows, the same count asserted for the
            // Tasks run's log.
            Assert.Equal(4, ArchiveUseTests.Query(index, "SELECT Remarks FROM restore_activity WHERE Status match @searchText", "Done").Count);
        }

        // A whole web merged into a site whose web has no permissions of its own gets the archived web's roles
        // (its permissions.xml), its principals found in the target site.
        [Fact]
        public async Task RestoringAWebBringsItsPermissions()
        {
            // With the copied root web's role assignments and lists cleared, the only permissions
            // it can hold after the merge are the ones restored from the archive.
            CopySampleSiteTo("webroles", site => { var json = JObject.Parse(site); json["RootWeb"]["RoleAssignments"] = new JArray(); json["RootWeb"]["Lists"] = new JArray(); return json.ToString(); });
            var archived = Directory.GetDirectories(archive.Snap.SnapFolderPath, "*.config").Single();
            var web = Path.Combine(archive.Root, "webroles", Path.GetFileName(archived));
            // Only the top-level files of the archived web's config folder are copied, so
            // permissions.xml can be edited without changing the shared snapshot.
            Directory.CreateDirectory(web);
            foreach (var file in Directory.GetFiles(archived))
                File.Copy(file, Path.Combine(web, Path.GetFileName(file)), true);
            // The archiver writes each web role's member login where the restore reads the permission level's name; here
            // each role names its level, as an item's permissions file does.
            var roles = File.ReadAllText(Path.Combine(web, "permissions.xml"));
            // If an exact attribute text is not present, its Replace changes nothing and the file
            // is written back with that role unchanged.
            File.WriteAllText(Path.Combine(web, "permissions.xml"), roles.Replace("Name=\"i:0#.f|membership|owner@contoso.test\"", "Name=\"Full Control\"").Replace("Name=\"Demo Members\"", "Name=\"Contribute\""));

            // WebConfigFolderPath points at the edited copy, while AbsolutePath still names the
            // archived web's content folder; Merge restores into the existing web.
            await RestoreAsync(new RestoreItem(
                new RestoreSource { Type = RestoreSourceType.Web, SiteID = SiteId, WebConfigFolderPath = web, AbsolutePath = archived.Substring(0, archived.Length - ".config".Length) },
                new RestoreTarget { ID = WebId, Url = "http://localhost/sites/webroles", Type = RestoreTargetType.Web, SiteOptionType = SiteOptionsType.Merge, Profile = new Profile { Name = Environment.UserName, AuthenticationMode = SPAuthenticationMode.Windows } }));

            Assert.Equal(new[] { 7, 8 }, SiteStore.Open("http://localhost/sites/webroles").Site.RootWeb.RoleAssignments.Select(r => r.PrincipalId).OrderBy(i => i));
        }

        // The archived Tasks list into a list of another title and id, at the same URL in another site collection, that lacks
        // its Priority and After columns: the columns are added to that list, and the items keep their values, a lookup
        // found by the looked-up item's name in the list at the archived list's URL.
        [Fact]
        public async Task RestoringAListIntoAnExistingListOfAnotherTitleAddsItsColumns()
        {
            // Id given to the retitled list in this copy.
            const string Jobs = "b1c2d3e4-0000-4000-8000-000000000009";
            CopySampleSiteTo("retitled", site =>
            {
                // Replacing the site id makes the copy a different site collection. The list at
                // index 1, the one at /Lists/Tasks, becomes Jobs, keeps only its first field and a
                // Title-only content type, and loses its items, with ids restarting at 1.
                var json = JObject.Parse(site.Replace(SiteId, "6e2c3d8f-2b1a-4d54-8a66-3a1e4c7f8b02"));
                var list = json["RootWeb"]["Lists"][1];
                list["Id"] = Jobs;
                list["Title"] = "Jobs";
                list["Fields"] = new JArray(list["Fields"][0]);
                list["ContentTypes"][0]["FieldLinks"] = new JArray("Title");
                list["Items"] = new JArray();
                list["NextItemId"] = 1;
                return json.ToString();
            });
            var web = Directory.GetDirectories(archive.Snap.SnapFolderPath, "*.config").Single();
            var content = web.Substring(0, web.Length - ".config".Length);

            // The target is the Jobs list by id, at the Tasks URL, with type List, so the items go
            // into that existing list.
            await RestoreAsync(new RestoreItem(
                new RestoreSource { Type = RestoreSourceType.List, SiteID = SiteId, WebConfigFolderPath = web, ListConfigFolderPath = Path.Combine(content, Tasks + ".config"), AbsolutePath = Path.Combine(content, Tasks) },
                new RestoreTarget { ID = Jobs, Url = "http://localhost/sites/retitled/Lists/Tasks", Type = RestoreTargetType.List, Profile = new Profile { Name = Environment.UserName, AuthenticationMode = SPAuthenticationMode.Windows } }));

            var jobs = SiteStore.Open("http://localhost/sites/retitled").Site.RootWeb.FindList(Guid.Parse(Jobs));
            Assert.Equal("Choice", jobs.FindField("Priority").TypeAsString);
            Assert.Equal(new[] { "Plan kickoff:High", "Book room:Normal" }, jobs.Items.Select(i => i.Values["Title"] + ":" + i.Values["Priority"]));
            // After holds the looked-up item's id as text; the null-conditional makes a missing
            // value compare as null and fail.
            Assert.Equal("1", jobs.Items[1].Values["After"]?.ToString());
        }

        /// <summary>
        /// Restores a file into the copy that already holds it, and the Tasks list into a web that
        /// already has it, and checks that nothing is duplicated.
        /// </summary>
        [Fact]
        public async Task AFileOrListAlreadyInTheTargetIsReplacedAndNotDuplicated()
        {
            // An unchanged copy, so both Report.txt and the Tasks list already exist in the
            // target.
            CopySampleSiteTo("existing", site => site);
            var web = Directory.GetDirectories(archive.Snap.SnapFolderPath, "*.config").Single();
            var content = web.Substring(0, web.Length - ".config".Length);
            var profile = new Profile { Name = Environment.UserName, AuthenticationMode = SPAuthenticationMode.Windows };
            // AbsolutePath names the archived content file of Report.txt's version 2.0.
            var file = new RestoreItem(new RestoreSource { Type = RestoreSourceType.File, SiteID = SiteId, WebConfigFolderPath = web, ListConfigFolderPath = Path.Combine(content, Library + ".config"),
                AbsolutePath = Path.Combine(content, Library, "Reports", "Report.txt.v2.0.content") },
                new RestoreTarget { ID = Library, Url = "http://localhost/sites/existing/Shared Documents/Reports", Profile = profile });
            var list = new RestoreItem(new RestoreSource { Type = RestoreSourceType.List, SiteID = SiteId, WebConfigFolderPath = web,
                ListConfigFolderPath = Path.Combine(content, Tasks + ".config"), AbsolutePath = Path.Combine(content, Tasks) },
                new RestoreTarget { ID = WebId, Url = "http://localhost/sites/existing", Type = RestoreTargetType.Web, Profile = profile });

            // The file run goes first and the list run second; their rows are joined for the
            // checks below.
            var rows = (await RestoreAsync(file)).Concat(await RestoreAsync(list)).ToArray();

            var root = SiteStore.Open("http://localhost/sites/existing").Site.RootWeb;
            Assert.Single(root.FindList(Guid.Parse(Library)).Items, i => i.Name == "Report.txt");
            Assert.Single(root.Lists, l => l.Title == "Tasks");
            // The list still holds its two items in order, not a second set of them.
            Assert.Equal(new[] { "Plan kickoff", "Book room" }, root.Lists.Single(l => l.Title == "Tasks").Items.Select(i => i.Values["Title"]));
            // The existing Tasks list is logged as Ignored, which matches its items staying
            // unchanged above.
            Assert.Contains(rows, r => r.StartsWith("\"Tasks\"") && r.EndsWith(",\"Ignored\""));
        }

        // A file whose archived versions carry no check-in comment entry at all, as an archive may hold them.
        [Fact]
        public async Task AFileArchivedWithoutACheckInCommentIsRestored()
        {
            CopySampleSiteTo("nocomment", site => site.Replace("\"Report.txt\"", "\"Old.txt\""));
            // A uniquely named temporary copy of the snapshot, so metadata can be edited without
            // touching the shared fixture.
            var snap = Path.Combine(Path.GetTempPath(), "nocomment-" + Guid.NewGuid().ToString("N"));
            foreach (var file in Directory.GetFiles(archive.Snap.SnapFolderPath, "*", SearchOption.AllDirectories))
            {
                // The relative path is what follows the snapshot root and one separator; TrimEnd
                // makes the cut right whether or not the root ends in a slash, e.g. root /a/snap/
                // and file /a/snap/w/x give w/x.
                var copy = Path.Combine(snap, file.Substring(archive.Snap.SnapFolderPath.TrimEnd('/', '\\').Length + 1));
                Directory.CreateDirectory(Path.GetDirectoryName(copy));
                // Every .metadata line that mentions CheckinComment is dropped; all other files
                // are copied as they are.
                if (file.EndsWith(".metadata")) File.WriteAllLines(copy, File.ReadAllLines(file).Where(l => !l.Contains("CheckinComment")));
                else File.Copy(file, copy);
            }
            // The web and content folders come from the edited copy, not the shared snapshot.
            var web = Directory.GetDirectories(snap, "*.config").Single();
            var content = web.Substring(0, web.Length - ".config".Length);

            var rows = await RestoreAsync(new RestoreItem(new RestoreSource { Type = RestoreSourceType.File, SiteID = SiteId, WebConfigFolderPath = web,
                ListConfigFolderPath = Path.Combine(content, Library + ".config"), AbsolutePath = Path.Combine(content, Library, "Reports", "Report.txt.v2.0.content") },
                new RestoreTarget { ID = Library, Url = "http://localhost/sites/nocomment/Shared Documents/Reports", Profile = new Profile { Name = Environment.UserName, AuthenticationMode = SPAuthenticationMode.Windows } }));

            var report = SiteStore.Open("http://localhost/sites/nocomment").Site.RootWeb.FindList(Guid.Parse(Library)).FindItemByUrl("/sites/nocomment/Shared Documents/Reports/Report.txt");
            // Both versions arrive with their own titles even though their metadata has no comment
            // entry.
            Assert.Equal("Quarterly report/Report draft", report.Values["Title"] + "/" + report.Versions.Single().Values["Title"]);
            Assert.Equal(2, rows.Count(r => r.EndsWith("\"File restored successfully.\",\"Done\"")));
        }

        // Ann is contoso\ann in the archived site, fabrikam\ann with another id in the target site collection.
        [Fact]
        public async Task AUserOfAMappedDomainIsFoundUnderTheTargetDomain()
        {
            CopySampleSiteTo("mapped", site =>
            {
                // The copy gets another site id, so it is a different site collection.
                var json = JObject.Parse(site.Replace("\"Report.txt\"", "\"Old.txt\"").Replace(SiteId, "6e2c3d8f-2b1a-4d54-8a66-3a1e4c7f8b02"));
                // Single throws unless exactly one user has id 9; that user gets id 19 and a login
                // under the other domain.
                var ann = json["Users"].Single(u => (int)u["Id"] == 9);
                ann["Id"] = 19;
                ann["LoginName"] = "i:0#.w|fabrikam\\ann";
                return json.ToString();
            });
            var web = Directory.GetDirectories(archive.Snap.SnapFolderPath, "*.config").Single();
            var content = web.Substring(0, web.Length - ".config".Length);
            var item = new RestoreItem(new RestoreSource { Type = RestoreSourceType.File, SiteID = SiteId, WebConfigFolderPath = web, ListConfigFolderPath = Path.Combine(content, Library + ".config"),
                AbsolutePath = Path.Combine(content, Library, "Reports", "Report.txt.v2.0.content") },
                new RestoreTarget { ID = Library, Url = "http://localhost/sites/mapped/Shared Documents/Reports", Profile = new Profile { Name = Environment.UserName, AuthenticationMode = SPAuthenticationMode.Windows } });

            // The mapping reaches settings.DomainMapping through the params array of RestoreAsync.
            await RestoreAsync(item, new DomainMapping { Source = "contoso", Target = "fabrikam" });

            var report = SiteStore.Open("http://localhost/sites/mapped").Site.RootWeb.FindList(Guid.Parse(Library)).FindItemByUrl("/sites/mapped/Shared Documents/Reports/Report.txt");
            // The editor resolves to 19, the mapped login's id in the target, rather than to the
            // archived id 9.
            Assert.Equal(19, report.EditorId);
        }

        // Runs one restore item as the handler's ExecuteAsync does for it; returns the rows of RestoredItems.csv.
        static async Task<string[]> RestoreAsync(RestoreItem item, params DomainMapping[] mappings)
        {
            // GetUninitializedObject runs no constructor, so every field the run uses is set here:
            // public fields directly, private ones by name through reflection, where an unknown
            // name makes GetField return null and SetValue throw.
            var handler = (RestoreHandler)FormatterServices.GetUninitializedObject(typeof(RestoreHandler));
            var hidden = BindingFlags.Instance | BindingFlags.NonPublic;
            handler.settings = new RestoreSettings();
            handler.settings.RestoreItems.Add(item);
            // Settings hold only this one item plus the given mappings, which may be none.
            handler.settings.DomainMapping.AddRange(mappings);
            handler._allTargetLists = new ConcurrentDictionary<Guid, SPListCache>();
            typeof(RestoreHandler).GetField("restoreStats", hidden).SetValue(handler, new RestoreStatistics());
            typeof(RestoreHandler).GetField("licenseManager", hidden).SetValue(handler, new ProductStatisticsManager());
            typeof(RestoreHandler).GetField("cancelSource", hidden).SetValue(handler, new CancellationTokenSource());
            // The log writer is built around the handler itself.
            typeof(RestoreHandler).GetField("MigrationLogWriter", hidden).SetValue(handler, new RestoreLogWriterService(handler));
            // Both calls must return true; && skips Prepare when the statistics fail to load, and
            // the test stops here.
            Assert.True(handler.licenseManager.LoadStatistics() && handler.Prepare());

            handler.authMode = item.Target.Profile.AuthenticationMode;
            // Credentials are looked up by the profile's name, here the current user, and the
            // claims context for the target URL is what RestoreClient connects through.
            handler.credentials = global::Core.Utilities.CredentialProvider.GetCredentials(item.Target.Profile.Name);
            handler.claimsContext = await SPClaimsContext.CreateContextAsync(item.Target.Url, handler.authMode, handler.credentials);
            await new RestoreClient(handler, handler.claimsContext).RunRestoreAsync(item);
            // All queued log writes are awaited and the writer is disposed before the log file is
            // read back.
            await handler.LogWriterService.WhenAllCompleted();
            handler.LogWriterService.Dispose();
            // Skip(1) drops the header line of the log in the current run's timestamp logs folder.
            return File.ReadAllLines(Path.Combine(Product.RestoreTimestampLogsFolder, RestoreLogWriterService.RESTORE_LOG_FILE_NAME)).Skip(1).ToArray();
        }

        // A copy of the sample site at another URL of the stand-in, changed as the test needs.
        static void CopySampleSiteTo(string name, Func<string, string> change)
        {
            // SHAREPOINT_STANDIN_ROOT must be set; with it missing, Path.Combine throws on the
            // null.
            var sites = Path.Combine(Environment.GetEnvironmentVariable("SHAREPOINT_STANDIN_ROOT"), "localhost", "sites");
            foreach (var file in Directory.GetFiles(Path.Combine(sites, "demo"), "*", SearchOption.AllDirectories))
            {
                // Each file keeps its path relative to the demo folder under sites/name, and an
                // existing copy is overwritten.
                var copy = Path.Combine(sites, name, file.Substring(Path.Combine(sites, "demo").Length + 1));
                Directory.CreateDirectory(Path.GetDirectoryName(copy));
                File.Copy(file, copy, true);
            }
            var json = Path.Combine(sites, name, "site.json");
            // Every /sites/demo in site.json becomes /sites/name before the test's change runs, so
            // the change already sees the new URLs.
            File.WriteAllText(json, change(File.ReadAllText(json).Replace("/sites/demo", "/sites/" + name)));
        }

        /// <summary>
        /// Sample content files are read from the data folder beside the test assembly.
        /// </summary>
        static string Sample(string file) =>
            Path.Combine(Path.GetDirectoryName(typeof(RestoreJobTests).Assembly.Location), "data", "sharepoint", "localhost", "sites", "demo", "files", file);
    }
}
