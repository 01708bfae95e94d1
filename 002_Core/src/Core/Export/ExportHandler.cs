/*
 * Entry point for one export: holds the settings and an optional status callback. ExecuteAsync
 * runs an ExportClient only when ProductStatisticsManager loads its statistics, otherwise it logs
 * a warning; the client reads settings back through ExportSettings and reports progress through
 * UpdateStatusAsync, which stores the message and forwards it with a size.
 */
using System;
using System.Threading.Tasks;
using Core.Export.Model;
using Diagnostics2;

namespace Core.Export
{
    public class ExportHandler
    {
        private readonly ProductStatisticsManager archiveStatsHandler;
        private readonly ExportSettings exportSettings;
        private string statusMessage;
        /// <summary>
        /// May be null; UpdateStatusAsync then only stores the message.
        /// </summary>
        internal Func<string, long, Task> statusCallback;
        public ExportHandler(ExportSettings exportSettings, Func<string, long, Task> status)
        {
            archiveStatsHandler = new ProductStatisticsManager();
            this.exportSettings = exportSettings;
            statusCallback = status;
        }
        public async Task ExecuteAsync()
        {
            try
            {
                // A false result skips the export entirely and only writes a warning.
                if (this.archiveStatsHandler.LoadStatistics())
                {
                    ExportClient exportClient = new ExportClient(this);
                    // ConfigureAwait(false) lets the export continue without returning to the
                    // caller's synchronization context.
                    await exportClient.RunExportAsync().ConfigureAwait(false);
                }
                else
                {
                    ErrorLogger.GetInstance().WriteWarning(Guid.Empty, nameof(ExportHandler), nameof(this.ExecuteAsync), "Unable to load eval restrictor component");
                }
            }
            catch (Exception ex)
            {
                // Exceptions are logged and swallowed, so callers cannot detect failure from the
                // returned task.
                ErrorLogger.GetInstance().WriteError(Guid.Empty, nameof(ExportHandler), nameof(this.ExecuteAsync), ex.Message);
            }
        }

        internal Task UpdateStatusAsync(string message, long size)
        {
            this.statusMessage = message;
            // Returns the callback's task so callers can await delivery; a null callback gives an
            // already completed task.
            return this.statusCallback != null ? this.statusCallback(message, size) : Task.CompletedTask;
        }

        public string StatusMessage
        {
            get
            {
                return this.statusMessage;
            }
            set
            {
                this.statusMessage = value;
            }
        }

        internal ExportSettings ExportSettings
        {
            get
            {
                return this.exportSettings;
            }
        }
    }
}
