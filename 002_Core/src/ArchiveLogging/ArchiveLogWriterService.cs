/*
 * Writes a CSV log of archived items to ArchivedItems.csv in the archive job's list configuration
 * folder. PrepareLogFile must run first: it creates the folder, opens the file for overwrite in
 * UTF-8 and writes a nine-column header. Until that writer exists, ValidateBuffering returns
 * false. OnBufferedExecution formats each ItemRecord as one row in the same column order and
 * flushes it. Failures are logged rather than thrown, and Dispose flushes and releases the writer.
 */
using Pelvera.SharePoint.Core.Extensions;
using System;
using System.Text;
using System.IO;
using Core.Utilities;
using System.Threading.Tasks;
using Core.FileSystem;
using Diagnostics2;

namespace ArchiveLogging
{
    /// <summary>
    /// Writes the log of archived items
    /// </summary>
    internal sealed class ArchiveLogWriterService : BufferedExecutionService<ItemRecord>, IDisposable
    {
        #region Constants


        /// <summary>
        /// Archive Log file name
        /// </summary>
        public const string ARCHIVE_LOG_FILE_NAME = "ArchivedItems.csv";

        #endregion

        #region Fields

        /// <summary>
        /// File handler to be utilised for Archive
        /// </summary>
        private StreamWriter fileWriter;

        /// <summary>
        /// File system handler for file access
        /// </summary>
        private readonly FileSystemHandler _fileHandler;

        /// <summary>
        /// Archive instance
        /// </summary>
        private readonly SPListArchive archiveJob;
        #endregion

        /// <summary>
        /// The job's ListConfigFolderPath decides where the log goes, and the file handler is
        /// created once and reused for every later file operation.
        /// </summary>
        internal ArchiveLogWriterService(SPListArchive archive) : base("ArchiveLogWriterService", 100, 1, 1)
        {
            archiveJob = archive;
            _fileHandler = FileSystemHandler.CreateHandler();


        }


        internal bool PrepareLogFile()
        {
            var reponse = true;
            try
            {
                string listService = archiveJob.ListConfigFolderPath;
                _fileHandler.CreateDirectoryIfNotExists(listService);
                // Passing false means an existing log is overwritten each time the file is
                // prepared, not appended to.
                fileWriter = _fileHandler.StreamWriter(string.Format("{0}\\{1}", listService, ARCHIVE_LOG_FILE_NAME), false, Encoding.UTF8);
                // Column order here must match the row layout built in OnBufferedExecution, so a
                // change to one needs the same change to the other.
                string CSVHeader = string.Format("{0},{1},{2},{3},{4},{5},{6},{7},{8}",
                    "ItemID".DoubleQuoted(),//{0}
                    "Source".DoubleQuoted(),//{1}
                    "Target".DoubleQuoted(),//{2}
                    "Version".DoubleQuoted(),//{3}
                    "Size".DoubleQuoted(),//{4}
                    "Modified".DoubleQuoted(),//{5}
                    "ActionResult".DoubleQuoted(),//{6}
                    "Remarks".DoubleQuoted(), //{7}
                    "Status".DoubleQuoted()//{8}

                    );
                fileWriter.WriteLine(CSVHeader);
                // Flushing puts the header on disk before any rows are buffered behind it.
                fileWriter.Flush();

            }
            catch (Exception e)
            {
                // Any failure yields false after logging; if it happened before the writer opened,
                // fileWriter stays null and ValidateBuffering keeps rejecting records.
                reponse = false;
                ErrorLogger.CreateLogger().WriteError(Guid.Empty, "ArchiveLogWriterService", "Prepare", e.Message);
            }
            return reponse;
        }

        protected override bool ValidateBuffering(ItemRecord response)
        {
            // Only a writer opened by PrepareLogFile, and not yet released by Dispose, lets
            // records through.
            return fileWriter != null;
        }

        protected override async Task OnBufferedExecution(ItemRecord data)
        {
            // Blocks on the shared throttling state before each row is written.
            Pelvera.SharePoint.Core.SPClaimsContext.WaitIfThrottled();

            try
            {


                var entry = string.Format("{0},{1},{2},{3},{4},{5},{6},{7},{8}",
                    data.ID.DoubleQuoted(),//{0}
                    data.RelativeUrl.DoubleQuoted(),//{1}
                    data.TargetUrl.DoubleQuoted(),//{2}
                     data.UIVersionString.DoubleQuoted(),//{3}
                       data.Size.ToString().DoubleQuoted(),//{4}
                    data.Modified.DoubleQuoted(),//{5}
                    data.ActionResult,//{6}
                    data.Remarks.DoubleQuoted(), //{7}
                    data.Status.DoubleQuoted()//{8}
                );


                // Each row is flushed right away, so the file stays current if the process stops,
                // at the cost of one flush per record.
                await fileWriter.WriteLineAsync(entry);
                await fileWriter.FlushAsync();


            }
            catch (Exception e)
            {

                // The error is logged and swallowed, so one bad record does not stop the rows
                // after it.
                ErrorLogger.CreateLogger().WriteError(Guid.Empty, "ArchiveLogWriterService", "OnBufferedExecution", e.Message);
            }
        }

        public void Dispose()
        {
            // The null check and the reset below make Dispose safe to repeat, and afterwards
            // ValidateBuffering rejects new records.
            if (fileWriter != null)
            {
                fileWriter.Flush();
                fileWriter.Close();
                fileWriter.Dispose();
                fileWriter = null;
            }
        }
    }
}
