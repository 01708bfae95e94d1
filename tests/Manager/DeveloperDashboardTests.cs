/*
 * Runs the developer dashboard's RunForFolder over the shared sample archive's snapshot folder,
 * with ErrorLogger writing to a fresh folder. It then checks that the snapshot's entries are
 * unchanged and that the log has a RunForFolder line for each of them.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Diagnostics2;
using Manager.ViewModel;
using Tests.Core;
using Xunit;

namespace Tests.Manager
{
    // The developer dashboard: "Update Metadata" goes through every snapshot folder with RunForFolder.
    public class DeveloperDashboardTests : IClassFixture<SampleArchive>
    {
        readonly SampleArchive archive;

        public DeveloperDashboardTests(SampleArchive archive) { this.archive = archive; }

        [Fact]
        public async Task GoingThroughASnapshotLogsEachFileAndFolderAndLeavesThemInPlace()
        {
            string folder = archive.Snap.SnapFolderPath;
            var before = Directory.GetFileSystemEntries(folder, "*", SearchOption.AllDirectories);
            string logs = Path.Combine(archive.Root, "dashboard-" + Guid.NewGuid().ToString("N"));

            ErrorLogger.Initialize(logs, "Dashboard", null);
            await new DeveloperDashboardViewModel().RunForFolder(folder);
            // Logging is disposed before the log is read, so the log folder's only file is read
            // after writing has stopped.
            ErrorLogger.DisposeLoggingService();

            Assert.Equal(before, Directory.GetFileSystemEntries(folder, "*", SearchOption.AllDirectories));
            string log = File.ReadAllText(Directory.GetFiles(logs).Single());
            // Each entry must be the last tab-separated field of a line and be followed by a line
            // end, so an entry cannot match as a prefix of a longer path.
            Assert.All(before, entry => Assert.Contains("\tRunForFolder\t" + entry + Environment.NewLine, log));
        }
    }
}
