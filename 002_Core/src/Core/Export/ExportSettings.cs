using Core.Export.Model;

namespace Core.Export
{
    /// <summary>
    /// What to export from an archive and where to write it.
    /// </summary>
    public class ExportSettings
    {
        public ExportType Type { get; set; }

        public string AbsolutePath { get; set; }

        public string TargetPath { get; set; }

        public string WebConfigPath { get; set; }

        public string ListConfigPath { get; set; }

        public string TeamConfigPath { get; set; }

        public string ChannelConfigPath { get; set; }

        public bool CreateMetadataForEachFile { get; set; }
    }
}
