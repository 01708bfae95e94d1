using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Core.Export;
using Core.Export.Model;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using Xunit;

namespace Tests.Core
{
    // Export (J11): archived content to a folder, with its metadata as an .xlsx sheet.
    public class ExportTests : IClassFixture<SampleArchive>
    {
        readonly SampleArchive archive;

        public ExportTests(SampleArchive archive) { this.archive = archive; }

        [Fact]
        public async Task ExportingALibraryWritesItsFilesAndVersionsAndReplacesAnEarlierMetadataSheet()
        {
            var web = Directory.GetDirectories(archive.Snap.SnapFolderPath, "*.config").Single();
            var library = Directory.GetDirectories(web.Substring(0, web.Length - ".config".Length), "*.config")
                .Single(d => File.ReadAllText(Path.Combine(d, "List.xml")).Contains("Documents"));
            var target = Path.Combine(archive.Root, "export");
            Directory.CreateDirectory(target);
            File.WriteAllText(Path.Combine(target, "Documents.xlsx"), "an earlier export");

            var settings = new ExportSettings { Type = ExportType.List, WebConfigPath = web, ListConfigPath = library,
                AbsolutePath = library.Substring(0, library.Length - ".config".Length), TargetPath = target };
            var sizes = new List<long>();
            await new ExportHandler(settings, (message, size) => { sizes.Add(size); return Task.CompletedTask; }).ExecuteAsync();

            var sample = Path.Combine(Path.GetDirectoryName(typeof(ExportTests).Assembly.Location), "data", "sharepoint", "localhost", "sites", "demo", "files");
            Assert.Equal(File.ReadAllText(Path.Combine(sample, "report-v2.txt")), File.ReadAllText(Path.Combine(target, "Documents", "Reports", "Report.txt")));
            Assert.Equal(File.ReadAllText(Path.Combine(sample, "report-v1.txt")), File.ReadAllText(Path.Combine(target, "Documents", "Reports", "v1.0", "Report.txt")));
            Assert.Equal(2, sizes.Count(s => s > 0));
            using (var sheet = SpreadsheetDocument.Open(Path.Combine(target, "Documents.xlsx"), false))
            {
                var strings = sheet.WorkbookPart.SharedStringTablePart?.SharedStringTable.Elements<SharedStringItem>().Select(i => i.InnerText).ToList();
                var cells = sheet.WorkbookPart.WorksheetParts.Single().Worksheet.Descendants<Cell>()
                    .Select(c => c.DataType?.Value == CellValues.SharedString ? strings[int.Parse(c.CellValue.Text)] : c.InnerText).ToList();
                Assert.Contains("Source Path", cells);
                Assert.Contains("Quarterly report", cells);
                Assert.Contains("Report draft", cells);
            }
        }
    }
}
