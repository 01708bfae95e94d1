/*
 * Writes one CSV row per SharePoint list item into ListItems.csv through the buffered execution
 * base class. PrepareLogFile must run first: it opens the writer and writes the header, and
 * ValidateBuffering returns false until then. Each row is flushed as it is written, and Dispose
 * flushes and releases the writer. ItemRecord is a separate property holder that the writer does
 * not use.
 */
using System;
using System.IO;
using System.Text;
using System.Threading.Tasks;
using Core.FileSystem;
using Core.Utilities;
using Diagnostics2;
using Pelvera.SharePoint.Core;
using Pelvera.SharePoint.Core.Extensions;

namespace ArchiveLogging
{
    sealed class ItemCsvWriter : BufferedExecutionService<SPItemCache>, IDisposable
    {
        public const string SCAN_LOG_FILE_NAME = "ListItems.csv";
        #region Private Fields
        /// <summary>
        /// Null until PrepareLogFile opens it and again after Dispose; ValidateBuffering reads this
        /// null state.
        /// </summary>
        private StreamWriter logWriter;
        private readonly FileSystemHandler fileSystem;
        #endregion

        #region Constructor
        internal ItemCsvWriter() : base("ScanArchiveService", 100, 1, 1)
        {
            fileSystem = FileSystemHandler.CreateHandler();
        }
        #endregion

        /// <summary>
        /// Returns false after logging the exception message if any step throws, so callers should
        /// check the result before queuing items.
        /// </summary>
        internal bool PrepareLogFile(string folderPath)
        {
            bool isSuccessful = true;

            try
            {
                fileSystem.CreateDirectoryIfNotExists(folderPath);
                // The folder and file name are joined with a backslash.
                logWriter = fileSystem.StreamWriter($"{folderPath}\\{SCAN_LOG_FILE_NAME}", false, Encoding.UTF8);

                // The column order must stay in step with the row format in OnBufferedExecution.
                var log = "ItemID,AbsoluteURL,Version,Size,Modified";
                logWriter.WriteLine(log);
                logWriter.Flush();
            }
            catch (Exception ex)
            {
                isSuccessful = false;
                ErrorLogger.GetCurrentSession().WriteError(Guid.Empty, "ScanLogWriterService", "Prepare", ex.Message);
            }
            return isSuccessful;
        }

        protected override bool ValidateBuffering(SPItemCache data)
        {
            // Items are accepted only while a writer is open.
            return logWriter != null;
        }

        protected override async Task OnBufferedExecution(SPItemCache data)
        {
            //Throttling management
            SPClaimsContext.WaitIfThrottled();
            try
            {
                var path = await data.ServerRelativeUrl;
                // For folders, the URL comes from the folder cache instead of the item itself.
                if (data.IsFolder) path = (await data.GetFolderCacheAsync()).ServerRelativeUrl;

                var site = data.ContainingList.ParentWeb.Url;
                path = new Uri(site).SanitizeUrl(path);
                var size = await data.Size;

                var sb = new StringBuilder();
                // Every value passes through DoubleQuoted before it is joined with commas.
                sb.AppendFormat("{0},{1},{2},{3},{4:yyyy-MM-dd HH:mm:ss}", data.ID.DoubleQuoted(), path.DoubleQuoted(), data.UIVersionString.DoubleQuoted(), size.ToString().DoubleQuoted(), data.Modified.DoubleQuoted());

                logWriter.WriteLine(sb.ToString());
                // Flushing each row keeps written rows on disk even if Dispose never runs.
                logWriter.Flush();
            }
            catch (Exception e)
            {
                // The error is logged per item, so one failing item does not stop later rows.
                ErrorLogger.GetCurrentSession().WriteError(Guid.Empty, "ScanLogWriterService", nameof(OnBufferedExecution), e.Message);
            }
        }
        /// <summary>
        /// Perform cleanup
        /// </summary>
        public void Dispose()
        {
            // Nulling the writer afterwards makes a second Dispose call do nothing.
            if (logWriter != null)
            {
                logWriter.Flush();
                logWriter.Close();
                logWriter.Dispose();
                logWriter = null;
            }
        }
    }
    class ItemRecord
    {
        #region Properties and Variables
        internal string ID { get; set; }
        internal string RelativeUrl { get; set; }
        internal string TargetUrl { get; set; }
        internal string UIVersionString { get; set; }
        internal long Size { get; set; }
        internal string Modified { get; set; }
        internal int ActionResult { get; set; }
        internal string Remarks { get; set; }
        internal string Status { get; set; }
        #endregion
    }
}
