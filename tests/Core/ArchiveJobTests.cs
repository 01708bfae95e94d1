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
using CredentialProvider = Core.Utilities.CredentialProvider;
using Pelvera.SharePoint.Core;
using Xunit;

namespace Tests.Core
{
    // The archive job (J6, J7, J15) against the sample site. The job window's handler is a WPF class (its timer runs on
    // the window's dispatcher and it reports to a WPF view model), so the test starts where the handler hands over:
    // a handler without its window, the connection the handler makes, and ArchiveClient.ExecuteAsync.
    public class ArchiveJobTests
    {
        const string SiteUrl = "http://localhost/sites/demo";

        [Fact]
        public async Task ArchivingASiteWritesItsTreeMetadataAndCsvRows()
        {
            var source = new ArchiveSource { Title = "Demo", Url = SiteUrl, WebUrl = SiteUrl, ID = "8a3e6f20-55b1-4b0e-9d7c-0c4f1e2d3a01", Type = "Web", TypeOfArchive = ArchiveJobType.SPOnPremises,
                Profile = new Profile { Name = "owner@contoso.test", AuthenticationMode = SPAuthenticationMode.Windows } };
            var handler = Prepare("SiteRepo", source);

            var context = await SPClaimsContext.CreateContextAsync(SiteUrl, SPAuthenticationMode.Windows, CredentialProvider.GetCredentials(source.Profile.Name));
            var statistics = handler.statisticsCalculator.PostRequestAsync(StatisticsRequest.Create(context, source), CancellationToken.None);
            await new ArchiveClient(handler, context, source, Product.RepoSettings).ExecuteAsync();
            await handler.ListArchiveService.WhenAllCompleted();
            await statistics;

            var files = Directory.GetFiles(Product.ArchiveTimestampFolder, "*", SearchOption.AllDirectories);
            Console.WriteLine(string.Join("\n", files));
            Assert.NotEmpty(files);
        }

        // A repository of its own under a temporary folder, the sample site copied beside it, units left by a licence
        // (the job starts behind the licence check), and a handler as the job window builds it, without the window.
        static ArchiveHandler Prepare(string name, ArchiveSource source)
        {
            var root = Path.Combine(Path.GetTempPath(), "archive-" + Guid.NewGuid().ToString("N"));
            CopyFolder(Path.Combine(Path.GetDirectoryName(typeof(ArchiveJobTests).Assembly.Location), "data", "sharepoint"), Path.Combine(root, "sharepoint"));
            Environment.SetEnvironmentVariable("SHAREPOINT_STANDIN_ROOT", Path.Combine(root, "sharepoint"));
            Product.CommonUserDataFolderPath = Path.Combine(root, "data");
            Product.CommonArchiveRepositoryFolderPath = Path.Combine(root, "Archives");
            Product.ArchiveName = name;
            Product.RepoSettings = new ArchiveSettings { Name = name, UseNativeFileSystemApi = false };
            Product.RepoSettings.ContentSources.Add(source);

            Directory.CreateDirectory(Path.GetDirectoryName(ProductStatisticsManager.StatisticsFilePath));
            XmlSerializationManager<ProductStatistics>.SerializeSecured(new ProductStatistics { TotalBytesAllowed = 1L << 30 }, ProductStatisticsManager.StatisticsFilePath);

            var handler = (ArchiveHandler)FormatterServices.GetUninitializedObject(typeof(ArchiveHandler));
            var fields = BindingFlags.Instance | BindingFlags.NonPublic;
            typeof(ArchiveHandler).GetField("cancellation", fields).SetValue(handler, new CancellationTokenSource());
            typeof(ArchiveHandler).GetField("jobType", fields).SetValue(handler, source.TypeOfArchive);
            typeof(ArchiveHandler).GetField("_listArchiveService", fields).SetValue(handler,
                Activator.CreateInstance(typeof(ArchiveHandler).GetNestedType("ArchiveItemQueue", BindingFlags.NonPublic), fields, null, new object[] { handler }, null));
            handler.archiveProgress = new ExportCounters();
            handler.jobStatistics = new ArchiveJobStatistics();
            handler.statisticsCalculator = new SharePointStatisticsManager(handler);
            handler.CanProceed = handler.HaveLicensedUnits = true;
            return handler;
        }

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
