using System.IO;
using System.Linq;
using Core;
using Core.Archive;
using Core.Archive.Models;
using Core.Utilities;

namespace Tests.Core
{
    // The archive the archive job makes of the sample site (ArchiveJobTests runs the job, behind the licence check),
    // with the repository's Detail.xml that CreateRepo writes before a first run; shared by the tests that read archives.
    public sealed class SampleArchive
    {
        public SampleArchive()
        {
            new ArchiveJobTests().ArchivingASiteWritesItsTreeMetadataAndCsvRows().GetAwaiter().GetResult();
            Name = Product.ArchiveName;
            Root = Path.GetDirectoryName(Product.CommonArchiveRepositoryFolderPath);
            Repository = new ArchiveRepository(Name);
            Directory.CreateDirectory(Repository.RepoSettingsFolderPath);
            XmlSerializationManager<ArchiveSettings>.Serialize(Product.RepoSettings, Path.Combine(Repository.RepoSettingsFolderPath, "Detail.xml"));
            Snap = Repository.Snaps.Result.Single();
        }

        public string Name { get; }
        public string Root { get; }
        public ArchiveRepository Repository { get; }
        public ArchiveSnap Snap { get; }
    }
}
