using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Core;
using Core.Export;
using Core.Export.Model;
using Core.FileSystem;
using Xunit;

namespace Tests.Core
{
    // Browsing and export of an archived Teams channel: its messages as Message.txt and its attachments in a
    // folder beside it.
    public class ChannelExportTests
    {
        [Fact]
        public async Task ExportingAChannelWritesItsMessagesAndAttachments()
        {
            await new ArchiveJobTests().ArchivingATeamWritesItsChannelMessagesAndReplies();
            var team = Directory.GetDirectories(Product.ArchiveTimestampFolder, "*.config").Single();
            var channel = Directory.GetDirectories(team.Substring(0, team.Length - ".config".Length), "*.config").Single();
            var target = Path.Combine(Path.GetDirectoryName(Product.CommonArchiveRepositoryFolderPath), "channel-export");
            Directory.CreateDirectory(target);

            var settings = new ExportSettings { Type = ExportType.Channel, TeamConfigPath = team, ChannelConfigPath = channel, TargetPath = target };
            await new ExportHandler(settings, (message, size) => Task.CompletedTask).ExecuteAsync();

            var messages = File.ReadAllText(Path.Combine(target, "General", "Message.txt"));
            Assert.Contains("Welcome to the team", messages);
            Assert.Contains("Thanks!", messages.Substring(messages.IndexOf("Replies")));
            var sample = Path.Combine(Path.GetDirectoryName(typeof(ChannelExportTests).Assembly.Location), "data", "sharepoint", "localhost", "sites", "demo", "files", "report-v2.txt");
            Assert.Equal(File.ReadAllText(sample), File.ReadAllText(Path.Combine(target, "General", "Attachments", "Report.txt")));
        }

        // A snapshot holding a site and then a team: the team's folder comes first by name, and a walk of the snapshot (as
        // the search index and the snapshot export take it) gives the team's channel and messages, then the web's files
        // as list items.
        [Fact]
        public async Task ATeamArchivedAfterASiteListsItsChannelAndMessagesAndTheSiteItsFiles()
        {
            var archive = new SampleArchive();
            await ArchiveJobTests.ArchiveTeamIntoLastSnapAsync();
            var files = new List<FileSystemInfoCache>();
            await FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.ArchiveFolderTraversal).TraverseAsync(archive.Snap.SnapFolderPath,
                FileSystemTraversalOption.Files | FileSystemTraversalOption.Folders | FileSystemTraversalOption.Recursive,
                (info, path, name) => { if (!info.IsDirectory) files.Add(info); return Task.FromResult(FileSystemTraversalCallbackResult.Continue); });

            var messages = files.TakeWhile(f => f.ParentTeam != null).ToList();
            Assert.Equal("General", (await messages.First().ParentTeam.AllChannels).Single().Name);
            Assert.All(messages, m => Assert.Equal("General", m.ContainingChannel.Name));
            Assert.Contains(messages, m => m.Properties.Result.Values.Any(text => text.Contains("Welcome to the team")));
            var report = files.Single(f => f.ContainingList?.Title == "Documents");
            Assert.Null(report.ParentTeam);
            Assert.Equal("Quarterly report", (await report.Properties)["Title"]);
        }
    }
}
