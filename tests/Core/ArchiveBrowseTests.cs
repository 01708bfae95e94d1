using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Core.Archive;
using Core.FileSystem;
using Xunit;

namespace Tests.Core
{
    // Browsing an archive (J8): the web and list caches over the archive tree, and the traversal the explorer walks.
    public class ArchiveBrowseTests : IClassFixture<SampleArchive>
    {
        readonly SampleArchive archive;

        public ArchiveBrowseTests(SampleArchive archive) { this.archive = archive; }

        [Fact]
        public async Task TraversingALibraryGivesItsFilesWithPropertiesAndVersions()
        {
            var traversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.ArchiveFolderTraversal);
            var webConfig = Directory.GetDirectories(archive.Snap.SnapFolderPath, "*.config").Single();
            var web = await ArchiveWebCache.CreateCache(traversor.CreateDirectoryCache(webConfig));
            var library = (await web.AllLists).Single(l => l.Title == "Documents");

            var found = new List<FileSystemInfoCache>();
            await traversor.TraverseAsync(library, FileSystemTraversalOption.Files | FileSystemTraversalOption.Folders | FileSystemTraversalOption.Recursive,
                (info, path, name) => { found.Add(info); return Task.FromResult(FileSystemTraversalCallbackResult.Continue); });

            Assert.Equal("Reports", found.Single(f => f.IsDirectory).Name);
            var report = found.Single(f => !f.IsDirectory);
            Assert.Equal("Report.txt", report.ArchiveEntity.Name);
            Assert.Equal("Quarterly report", (await report.Properties)["Title"]);
            Assert.Equal("2.0", (await report.Properties)["_UIVersionString"]);
            Assert.Equal("1.0", report.FileVersions.Single().VersionLabel);
            Assert.NotEqual(File.ReadAllText(report.FullName), File.ReadAllText(report.FileVersions.Single().File.FullName));
        }
    }
}
