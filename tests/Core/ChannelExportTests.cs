using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Core;
using Core.Export;
using Core.Export.Model;
using Xunit;

namespace Tests.Core
{
    // Export (J11) of an archived Teams channel: its messages as Message.txt and its attachments in a folder beside it.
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
    }
}
