/*
 * Abstract base for writers that turn rows of string metadata into an output file: subclasses
 * supply document creation, header and row writing, and finalization, and the static factory
 * returns an XLSX-backed writer that wraps a shared XlsxFile. FilePath and FileExtension expose
 * the destination given to the constructor and whatever extension a subclass assigns.
 */
using System.Collections.Generic;
using XlsxMetadataExport;

namespace Core.FileWriter
{
    public abstract class MetadataFileWriter
    {
        protected string FileName;
        protected readonly string MetadataFileType;
        protected string Extension;
        protected string DestinationPath;

        public MetadataFileWriter(string metadataFileType, string filePath)
        {
            this.MetadataFileType = metadataFileType;
            this.DestinationPath = filePath;
        }

        public static MetadataFileWriter CreateInstance(string filePath, string metadataFileType, XlsxFile xlsxFile, string fileName)
        {
            return new XlsxMetadataFileWriter(metadataFileType, xlsxFile);
        }

        internal abstract void CreateDocument();

        internal abstract void WriteContent();

        internal abstract void WriteColumns(List<string> headerColumns);

        internal abstract void WriteMetadata(Dictionary<string, Dictionary<string, string>> UpdatedDataRowValues, List<string> columnList);

        internal abstract void FinalizeDocument();

        public string FilePath { get { return this.DestinationPath; } }

        /// <summary>
        /// Extension is never assigned in this class, so this returns null unless a subclass sets
        /// it.
        /// </summary>
        public string FileExtension { get { return this.Extension; } }

        internal virtual void OnBeforeSave() { }
    }
}
