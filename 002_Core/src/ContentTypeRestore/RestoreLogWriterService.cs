/*
 * Writes restore results to RestoredItems.csv, a UTF-8 CSV file in the timestamped restore logs
 * folder. PrepareLogFile must run first: it creates the folder, opens the writer and writes the
 * header row. Until the writer is open, ValidateBuffering returns false. Each entry handled by the
 * BufferedExecutionService base is formatted as one CSV row in OnBufferedExecution, then written
 * and flushed. Dispose flushes, closes and nulls the writer, so ValidateBuffering returns false
 * again afterwards.
 */
using ContentTypeRestore;
using Core.FileSystem;
using Core.Utilities;
using Diagnostics2;
using System;
using System.IO;
using System.Text;
using System.Threading.Tasks;
using Pelvera.SharePoint.Core.Extensions;

namespace ContentTypeRestore
{
    internal sealed class RestoreLogWriterService : BufferedExecutionService<RestoreLogEntry>, IDisposable
	{
		public const string RESTORE_LOG_FILE_NAME = "RestoredItems.csv";


		#region Data Member

		private StreamWriter logWriter;
		private readonly FileSystemHandler fileSystemHandler;
		private readonly Core.Restore.RestoreHandler restoreHandler;

		#endregion

		#region Constructor

		internal RestoreLogWriterService(Core.Restore.RestoreHandler restoreHandler) : base("RestoreLogWriterService", 100, 1, 1)
		{
			this.restoreHandler = restoreHandler;
			fileSystemHandler = FileSystemHandler.CreateHandler();
		}

		#endregion

		#region Public Methods

		internal bool PrepareLogFile()
		{
			var result = true;
			try
			{
				var logsFolder = Core.Product.RestoreTimestampLogsFolder;
				fileSystemHandler.CreateDirectoryIfNotExists(logsFolder);
				logWriter = fileSystemHandler.StreamWriter(Path.Combine(logsFolder, RESTORE_LOG_FILE_NAME), false, Encoding.UTF8);

				var headers = string.Format("{0},{1},{2},{3},{4},{5},{6},{7}",
					"Source".DoubleQuoted(),
					"Target".DoubleQuoted(),
					"Version".DoubleQuoted(),
					"Size".DoubleQuoted(),
					"Modified".DoubleQuoted(),
					"ActionResult".DoubleQuoted(),
					"Remarks".DoubleQuoted(),
					"Status".DoubleQuoted());

				logWriter.WriteLine(headers);
				// Flushing right after the header puts it on disk before any row arrives, so the
				// file has a header even when no entries follow.
				logWriter.Flush();
			}
			catch (System.Exception ex)
			{
				// A false result tells the caller logging is unavailable. If the failure came
				// before the writer opened, logWriter stays null and ValidateBuffering keeps
				// returning false.
				result = false;
				ErrorLogger.Instance().WriteError(System.Guid.Empty, "RestoreLogWriterService", "Prepare", new string[]
				{
					ex.Message
				});
			}
			return result;
		}

		#endregion

		#region BufferedExecutionService Implementation

		protected override bool ValidateBuffering(RestoreLogEntry data)
		{
			return logWriter != null;
		}

		protected override async Task OnBufferedExecution(RestoreLogEntry data)
		{
			try
			{
				// Column order matches the header row, so Name falls under Source and TargetUrl
				// under Target. ActionResult is an int written unquoted; Size is turned to text
				// and quoted like the other fields.
				var log = string.Format("{0},{1},{2},{3},{4},{5},{6},{7}",
					data.Name.DoubleQuoted(),
					data.TargetUrl.DoubleQuoted(),
					data.UIVersionString.DoubleQuoted(),
					data.Size.ToString().DoubleQuoted(),
					data.Modified.DoubleQuoted(),
					data.ActionResult,
					data.Remarks.DoubleQuoted(),
					data.Status.DoubleQuoted());

				await logWriter.WriteLineAsync(log);
				// Flushing after every row keeps the file current if the process stops partway
				// through a restore.
				await logWriter.FlushAsync();
			}
			catch (System.Exception ex)
			{
				// The exception is logged and not rethrown, so one failed row does not end this
				// call with an error.
				ErrorLogger.Instance().WriteError(System.Guid.Empty, "RestoreLogWriterService", "OnBufferedExecution", new string[]
				{
					ex.Message
				});
			}
		}

		#endregion

		#region IDisposable

		public void Dispose()
		{
			if (logWriter != null)
			{
				logWriter.Flush();
				logWriter.Close();
				logWriter.Dispose();
				logWriter = null;
			}
		}

		#endregion
	}
}
