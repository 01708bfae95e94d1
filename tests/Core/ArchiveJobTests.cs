using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.Threading;
using System.Threading.Tasks;
using ArchiveLogging;
using Core;
using Core.Archive;
using Core.Archive.Models;
using Core.Utilities;
using Newtonsoft.Json.Linq;
using Xunit;

namespace Tests.Core
{
    // The archive job against the sample site. ArchiveHandler is built by the job window with WPF parts
    // (a timer on the window's dispatcher, a WPF view model), which don't load here, so the tests build the handler's
    // other parts as its constructor does and start at the connect step its ExecuteAsync takes for each source.
    public class ArchiveJobTests
    {
        /// <summary>
        /// The web's archive folder is named after WebId, and the two list ids name the library's
        /// and the Tasks list's folders inside it, each with a .config twin holding the list's CSV
        /// logs.
        /// </summary>
        const string SiteUrl = "http://localhost/sites/demo", WebId = "8a3e6f20-55b1-4b0e-9d7c-0c4f1e2d3a01";
        const string Library = "b1c2d3e4-0000-4000-8000-000000000001", Tasks = "b1c2d3e4-0000-4000-8000-000000000002";
        /// <summary>
        /// Reaches private instance fields, methods and nested-type constructors of the handler and
        /// its helpers.
        /// </summary>
        static readonly BindingFlags Hidden = BindingFlags.Instance | BindingFlags.NonPublic;

        [Fact]
        public async Task ArchivingASiteWritesItsTreeMetadataAndCsvRows()
        {
            // 1L << 30 is 1,073,741,824 licensed bytes, and the empty lambda leaves the site as
            // sampled.
            var web = await ArchiveSiteAsync("SiteRepo", 1L << 30, site => { });

            Assert.True(File.Exists(Path.Combine(web + ".config", "Web.xml")));
            var report = Path.Combine(web, Library, "Reports", "Report.txt");
            // Each version of a file lies beside it as <name>.v<label>.content, so Report.txt with
            // versions 1.0 and 2.0 gives Report.txt.v1.0.content and Report.txt.v2.0.content, next
            // to Report.txt.metadata.
            Assert.Equal(File.ReadAllText(Sample("report-v1.txt")), File.ReadAllText(report + ".v1.0.content"));
            Assert.Equal(File.ReadAllText(Sample("report-v2.txt")), File.ReadAllText(report + ".v2.0.content"));
            Assert.Contains("Quarterly report", File.ReadAllText(report + ".metadata"));
            // List items are named by their id padded to eight digits (item 1 gives 00000001),
            // with their attachments in a folder of that name.
            Assert.Contains("Plan kickoff", File.ReadAllText(Path.Combine(web, Tasks, "00000001.metadata")));
            Assert.Equal(File.ReadAllText(Sample("notes.txt")), File.ReadAllText(Path.Combine(web, Tasks, "00000001", "notes.txt")));
            Assert.True(File.Exists(Path.Combine(web, Tasks, "00000002.metadata")));

            // An archived row per item, file version and attachment; a scanned row per item of the source.
            Assert.Equal(new[] { "1", "2", "2" }, Ids(Path.Combine(web, Library + ".config", "ArchivedItems.csv")));
            // Tasks logs item 1 twice (the item and its notes.txt attachment) and item 2 once. The
            // library's 1, 2, 2 likewise logs item 2 twice, which fits the one file version
            // exported below.
            Assert.Equal(new[] { "1", "1", "2" }, Ids(Path.Combine(web, Tasks + ".config", "ArchivedItems.csv")));
            Assert.Equal(new[] { "1", "2" }, Ids(Path.Combine(web, Library + ".config", "ListItems.csv")));
            Assert.Equal(new[] { "1", "2" }, Ids(Path.Combine(web, Tasks + ".config", "ListItems.csv")));
            // The job statistics: the source as counted alongside, and what was archived.
            var statistics = File.ReadAllText(Path.Combine(Product.ArchiveTimestampLogsFolder, ArchiveJobStatistics.FILE_NAME));
            // The counts are read from the job-level statistics file in the timestamp logs folder:
            // two list items, one library file version and one list attachment exported.
            Assert.Contains("<TotalListItemsCount>2</TotalListItemsCount>", statistics);
            Assert.Contains("<TotalLibraryFileVersionsExported>1</TotalLibraryFileVersionsExported>", statistics);
            Assert.Contains("<TotalListAttachmentFilesExported>1</TotalListAttachmentFilesExported>", statistics);
        }

        [Fact]
        public async Task ArchivingATeamWritesItsChannelMessagesAndReplies()
        {
            // The missing attachment is put first, so it comes before the one that exists. The
            // Single on Report.txt below then proves the remaining attachment was still written
            // exactly once under the team folder.
            var source = TeamSource();
            // The welcome message's first attachment is gone from the site; its other attachment is still archived.
            await RunAsync(Prepare("TeamRepo", source, 1L << 30, site => ((JArray)site["Teams"][0]["Channels"][0]["Messages"][0]["Attachments"]).AddFirst(
                new JObject { ["Id"] = Guid.NewGuid().ToString(), ["Name"] = "Gone.txt", ["ContentUrl"] = "/sites/demo/Shared Documents/Gone.txt" })), "ConnectTeamAsync", source);

            // The team folder is named after the source's Team.ID, and Team.json lies in its
            // .config twin.
            var team = Path.Combine(Product.ArchiveTimestampFolder, source.Team.ID);
            Assert.Contains("Demo Team", File.ReadAllText(Path.Combine(team + ".config", "Team.json")));
            var channel = Path.Combine(team, "19_general0001@thread.tacv2");
            Assert.Contains("Welcome to the team", File.ReadAllText(Path.Combine(channel, "1707120000001.json")));
            Assert.Contains("Thanks!", File.ReadAllText(Path.Combine(channel, "1707120000002.json")));
            // A reply gets its own file in the channel folder and is also listed in <parent
            // id>_Replies.json, inside a folder named after its parent message.
            Assert.Contains("1707120000002", File.ReadAllText(Path.Combine(channel, "1707120000001", "1707120000001_Replies.json")));
            Assert.Equal(File.ReadAllText(Sample("report-v2.txt")), File.ReadAllText(Directory.GetFiles(team, "Report.txt", SearchOption.AllDirectories).Single()));
        }

        [Fact]
        public async Task UniquePermissionsCheckedOutFilesAndEmptyListsAreArchived()
        {
            // The edit marks the library's second item as checked out by user id 9 and locked. It
            // also adds a third list, cloned from Tasks with a new id, title and root folder but
            // no items.
            var web = await ArchiveSiteAsync("RulesRepo", 1L << 30, site =>
            {
                var lists = (JArray)site["RootWeb"]["Lists"];
                var file = (JObject)lists[0]["Items"][1];
                file["CheckedOutById"] = 9;
                file["IsLocked"] = true;
                var empty = (JObject)lists[1].DeepClone();
                empty["Id"] = "b1c2d3e4-0000-4000-8000-000000000003";
                empty["Title"] = "Empty";
                empty["RootFolder"] = new JObject { ["Name"] = "Empty", ["ServerRelativeUrl"] = "/sites/demo/Lists/Empty" };
                empty["Items"] = new JArray();
                lists.Add(empty);
            });

            var report = Path.Combine(web, Library, "Reports", "Report.txt");
            Assert.Equal(File.ReadAllText(Sample("report-v2.txt")), File.ReadAllText(report + ".v2.0.content"));
            Assert.True(File.Exists(report + ".permissions"));
            // Of the Tasks items only item 2 gets a .permissions file.
            Assert.Equal(new[] { "00000002.permissions" }, Directory.GetFiles(Path.Combine(web, Tasks), "*.permissions").Select(Path.GetFileName));
            var emptyConfig = Path.Combine(web, "b1c2d3e4-0000-4000-8000-000000000003.config");
            Assert.True(File.Exists(Path.Combine(emptyConfig, "List.xml")));
            // Directory.GetFiles throws when the folder is missing, so this also requires the
            // empty list's folder to be created, with no file anywhere below it.
            Assert.Empty(Directory.GetFiles(Path.Combine(web, "b1c2d3e4-0000-4000-8000-000000000003"), "*", SearchOption.AllDirectories));
        }

        // A site-collection job over a site with two subsites that hold a list each: every subsite keeps its own Web.xml,
        // and each list's scanned rows lie in the list's folder.
        [Fact]
        public async Task SiblingSubsitesOfASiteCollectionAreArchivedIntoFoldersOfTheirOwn()
        {
            // Each subsite is named a or b, and the name is appended twice to the list id, so
            // subsite a's list id is b1c2d3e4-0000-4000-8000-0000000000aa. The name is appended
            // once to the web id, giving 8a3e6f20-55b1-4b0e-9d7c-0c4f1e2d3a0a.
            await ArchiveSiteAsync("SubsitesRepo", 1L << 30, site => site["RootWeb"]["Webs"] = new JArray(new[] { "a", "b" }.Select(name =>
            {
                var list = (JObject)site["RootWeb"]["Lists"][1].DeepClone();
                list["Id"] = "b1c2d3e4-0000-4000-8000-0000000000" + name + name;
                list["RootFolder"] = new JObject { ["Name"] = "Tasks", ["ServerRelativeUrl"] = "/sites/demo/" + name + "/Lists/Tasks" };
                list["Items"] = new JArray();
                return new JObject { ["Id"] = "8a3e6f20-55b1-4b0e-9d7c-0c4f1e2d3a0" + name, ["Title"] = "Team " + name, ["ServerRelativeUrl"] = "/sites/demo/" + name, ["Lists"] = new JArray(list) };
            })), ArchiveJobType.SiteCollections);

            // Assert.Single per title fails if a subsite's Web.xml is missing or written more than
            // once.
            var webs = Directory.GetFiles(Product.ArchiveTimestampFolder, "Web.xml", SearchOption.AllDirectories).Select(File.ReadAllText).ToList();
            Assert.Single(webs, w => w.Contains("Team a"));
            Assert.Single(webs, w => w.Contains("Team b"));
            Assert.All(Directory.GetFiles(Product.ArchiveTimestampFolder, "List.xml", SearchOption.AllDirectories), l => Assert.True(File.Exists(Path.Combine(Path.GetDirectoryName(l), "ListItems.csv"))));
        }

        // A server-rendered file of an on-premises source is fetched over RPC, each older version from its own URL.
        [Fact]
        public async Task ServerRenderedFilesKeepEachVersionsContent()
        {
            // ServerRenderingFileExtensions is shared global state, so .txt is added only for this
            // test and removed in finally, even when the archive throws.
            Product.GeneralSettings.ServerRenderingFileExtensions.Add(".txt");
            try
            {
                var web = await ArchiveSiteAsync("RpcRepo", 1L << 30, site => { }, profile: new Profile { AuthenticationMode = Pelvera.SharePoint.Core.SPAuthenticationMode.Windows });

                var report = Path.Combine(web, Library, "Reports", "Report.txt");
                Assert.Equal(File.ReadAllText(Sample("report-v1.txt")), File.ReadAllText(report + ".v1.0.content"));
                Assert.Equal(File.ReadAllText(Sample("report-v2.txt")), File.ReadAllText(report + ".v2.0.content"));
            }
            finally
            {
                Product.GeneralSettings.ServerRenderingFileExtensions.Remove(".txt");
            }
        }

        [Fact]
        public async Task WithoutLicensedUnitsNothingIsArchived()
        {
            // Zero licensed bytes go into the statistics file as TotalBytesAllowed, while Handler
            // still sets HaveLicensedUnits. The test expects the web folder never to be created.
            var web = await ArchiveSiteAsync("UnlicensedRepo", 0, site => { });

            Assert.False(Directory.Exists(web));
        }

        // The team archived into the snapshot of the last run, as the job takes a repository's next source.
        internal static Task ArchiveTeamIntoLastSnapAsync() => RunAsync(Handler(Path.GetDirectoryName(Product.CommonArchiveRepositoryFolderPath)), "ConnectTeamAsync", TeamSource());

        static ArchiveSource TeamSource() => new ArchiveSource { Title = "Demo Team", Url = SiteUrl, WebUrl = SiteUrl, Type = "Team", TypeOfArchive = ArchiveJobType.Teams,
            Team = new Team { ID = "2f6c1d3e-0000-4000-8000-000000000001" } };

        // Archives the site as an online source, with its site id as the explorer records it; returns the web's folder.
        static async Task<string> ArchiveSiteAsync(string name, long licensedBytes, Action<JObject> changeSite, ArchiveJobType type = ArchiveJobType.Office365, Profile profile = null)
        {
            // ID is WebId, so the path returned below is this web's folder.
            var source = new ArchiveSource { Title = "Demo", Url = SiteUrl, WebUrl = SiteUrl, ID = WebId, SiteId = "5d1b2c7e-1a0f-4c43-9a55-2f0d3b6e7a01", Type = "Web", TypeOfArchive = type, Profile = profile };
            var handler = Prepare(name, source, licensedBytes, changeSite);
            // The connect step is passed the source, the online cache path read back from the
            // handler's private field, and false.
            await RunAsync(handler, "ConnectSharePointAsync", source, handler.GetType().GetField("online", Hidden).GetValue(handler), false);
            return Path.Combine(Product.ArchiveTimestampFolder, WebId);
        }

        // The handler's connect step for the source, then what ExecuteAsync does after it (the statistics let finish first).
        static async Task RunAsync(ArchiveHandler handler, string connect, params object[] arguments)
        {
            // Invoke returns the method's Task as object; an exception thrown before that Task is
            // returned arrives wrapped in TargetInvocationException.
            await (Task)typeof(ArchiveHandler).GetMethod(connect, Hidden).Invoke(handler, arguments);
            await handler.ListArchiveService.WhenAllCompleted();
            // CompleteAsync is private to SharePointStatisticsManager, so it too is invoked by
            // reflection, on the handler's calculator.
            await (Task)typeof(SharePointStatisticsManager).GetMethod("CompleteAsync", Hidden).Invoke(handler.statisticsCalculator, null);
            // TimerService is a private nested BufferedExecutionService<long> whose non-public
            // constructor takes the handler. One ExecuteAsync(0L) followed by WhenAllCompleted
            // stands in for the window timer.
            var timer = (BufferedExecutionService<long>)Activator.CreateInstance(typeof(ArchiveHandler).GetNestedType("TimerService", BindingFlags.NonPublic), Hidden, null, new object[] { handler }, null);
            await timer.ExecuteAsync(0L);
            await timer.WhenAllCompleted();
        }

        // A repository of its own under a temporary folder with a changed copy of the sample site, the units a licence
        // leaves in the usage statistics (the job starts behind the licence check), and the handler's non-WPF parts.
        static ArchiveHandler Prepare(string name, ArchiveSource source, long licensedBytes, Action<JObject> changeSite)
        {
            // A new GUID folder per call keeps runs from sharing files; nothing here deletes it.
            var root = Path.Combine(Path.GetTempPath(), "archive-" + Guid.NewGuid().ToString("N"));
            CopyFolder(Data(), Path.Combine(root, "sharepoint"));
            // Only the demo site's site.json is parsed, passed to changeSite and written back,
            // before the connect step runs.
            var siteFile = Path.Combine(root, "sharepoint", "localhost", "sites", "demo", "site.json");
            var site = JObject.Parse(File.ReadAllText(siteFile));
            changeSite(site);
            File.WriteAllText(siteFile, site.ToString());
            Environment.SetEnvironmentVariable("SHAREPOINT_STANDIN_ROOT", Path.Combine(root, "sharepoint"));
            Product.CommonUserDataFolderPath = Path.Combine(root, "data");
            Product.CommonArchiveRepositoryFolderPath = Path.Combine(root, "Archives");
            Product.ArchiveName = name;
            Product.RepoSettings = new ArchiveSettings { Name = name, UseNativeFileSystemApi = false };
            Product.RepoSettings.ContentSources.Add(source);
            Directory.CreateDirectory(Product.ArchiveTimestampLogsFolder); // as Startup.Main does
            Directory.CreateDirectory(Path.GetDirectoryName(ProductStatisticsManager.StatisticsFilePath));
            // The licensed bytes become TotalBytesAllowed in the usage statistics file, written
            // with SerializeSecured at the path ProductStatisticsManager names.
            XmlSerializationManager<ProductStatistics>.SerializeSecured(new ProductStatistics { TotalBytesAllowed = licensedBytes }, ProductStatisticsManager.StatisticsFilePath);
            return Handler(root);
        }

        static ArchiveHandler Handler(string root)
        {
            // GetUninitializedObject runs no constructor and no field initializer, so every field
            // the run touches must be set below; any other field stays null or zero.
            var handler = (ArchiveHandler)FormatterServices.GetUninitializedObject(typeof(ArchiveHandler));
            Set(handler, "cancellation", new CancellationTokenSource());
            Set(handler, "_statisticsManager", new ProductStatisticsManager());
            Set(handler, "TeamCache", Path.Combine(root, "Team.bin3"));
            Set(handler, "online", Path.Combine(root, "Online.bin3"));
            Set(handler, "_listArchiveService", Activator.CreateInstance(typeof(ArchiveHandler).GetNestedType("ArchiveItemQueue", BindingFlags.NonPublic), Hidden, null, new object[] { handler }, null));
            handler.archiveProgress = new ExportCounters();
            handler.jobStatistics = new ArchiveJobStatistics();
            handler.statisticsCalculator = new SharePointStatisticsManager(handler);
            // Both flags are set true here, since nothing else sets them once the constructor is
            // skipped.
            handler.CanProceed = handler.HaveLicensedUnits = true;
            return handler;
        }

        /// <summary>
        /// GetField returns null for a name that is not a non-public instance field of that type,
        /// so a renamed field fails here with a NullReferenceException.
        /// </summary>
        static void Set(object target, string field, object value) => target.GetType().GetField(field, Hidden).SetValue(target, value);

        /// <summary>
        /// Builds paths under data/sharepoint next to the test assembly; for example,
        /// Data("localhost") gives &lt;assembly folder&gt;/data/sharepoint/localhost.
        /// </summary>
        static string Data(params string[] path) =>
            Path.Combine(new[] { Path.GetDirectoryName(typeof(ArchiveJobTests).Assembly.Location), "data", "sharepoint" }.Concat(path).ToArray());

        static string Sample(string file) => Data("localhost", "sites", "demo", "files", file);

        /// <summary>
        /// Skips the header line, takes each row's first comma-separated field without quotes and
        /// sorts ordinally. A row starting "2", gives 2, and duplicates are kept.
        /// </summary>
        static string[] Ids(string csv) => File.ReadAllLines(csv).Skip(1).Select(l => l.Split(',')[0].Trim('"')).OrderBy(i => i).ToArray();

        /// <summary>
        /// The relative part is cut after from plus one separator, so from must not end in a
        /// separator. File.Copy fails on an existing target, which a fresh root does not have.
        /// </summary>
        static void CopyFolder(string from, string to)
        {
            foreach (var file in Directory.GetFiles(from, "*", SearchOption.AllDirectories))
            {
                var target = Path.Combine(to, file.Substring(from.Length + 1));
                Directory.CreateDirectory(Path.GetDirectoryName(target));
                File.Copy(file, target);
            }
        }
    }
}
