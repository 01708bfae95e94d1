namespace App.Messaging
{
    using Core.Export.Teams;
    using Core.FileSystem;
    using Core.Native;
    using Core.Utilities;
    using System;
    using System.Globalization;
    using System.IO;
    using System.Text;
    using System.Threading.Tasks;

    /// <summary>
    /// Writes the information to Message.txt from preexported message.info object.
    /// </summary>
    internal sealed class MessageLogWriterService : BufferedExecutionService<Core.Export.Teams.MessageInfo>, IDisposable
    {
        #region Fields

        /// <summary>
        /// The archive log file name
        /// </summary>
        public const string ARCHIVE_LOG_FILE_NAME = "Message.txt";

        /// <summary>
        /// The stream writer for Message.txt.
        /// </summary>
        private StreamWriter writer;

        /// <summary>
        /// The file system handler.
        /// </summary>
        private readonly FileSystemHandler fileSystemHandler;

        /// <summary>
        /// The channel exporter.
        /// </summary>
        private readonly ChannelExport.ChannelExporter channelExporter;

        #endregion

        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="MessageLogWriterService"/> class.
        /// </summary>
        /// <param name="channelExporter">The channel exporter.</param>
        internal MessageLogWriterService(ChannelExport.ChannelExporter channelExporter) : base("MessageLogWriterService", 100, 1, 1)
        {
            // The exporter supplies ChannelFolderPath, which PrepareWriter reads, so it must be
            // set before PrepareWriter is called.
            this.channelExporter = channelExporter;
            this.fileSystemHandler = FileSystemHandler.CreateHandler();
        }

        #endregion

        #region Methods

        /// <summary>
        /// Prepares this instance to write the data.
        /// </summary>
        internal bool PrepareWriter()
        {
            bool success = true;
            try
            {
                this.fileSystemHandler.CreateDirectoryIfNotExists(this.channelExporter.ChannelFolderPath);
                // Opens Message.txt with append set to false, so a second call replaces any log
                // already in the channel folder rather than adding to it.
                this.writer = this.fileSystemHandler.StreamWriter(string.Format("{0}\\{1}", this.channelExporter.ChannelFolderPath, ARCHIVE_LOG_FILE_NAME), false, Encoding.UTF8);
            }
            catch (Exception exception)
            {
                // On failure the writer stays null, and ValidateBuffering then rejects every item,
                // so nothing is written for this channel.
                success = false;
                Diagnostics2.ErrorLogger.GetInstance().WriteError(Guid.Empty, "ArchiveLogWriterService", "Prepare", new[] { exception.Message });
            }

            return success;
        }

        /// <summary>
        /// Validates the buffering for a single item.
        /// </summary>
        /// <param name="data">The data.</param>
        /// <returns><c>true</c> if the item passes pre-execution check; otherwise; <c>false</c>.</returns>
        protected override bool ValidateBuffering(MessageInfo data)
        {
            // Items are buffered only once PrepareWriter has opened the file; before that, or
            // after Dispose, they are refused.
            return writer != null;
        }

        /// <summary>
        /// Logic that should run for the single item.
        /// </summary>
        /// <param name="data">The data.</param>
        /// <returns>Task bool result.</returns>
        protected override async Task OnBufferedExecution(MessageInfo data)
        {
            try
            {
                StringBuilder stringBuilder = new StringBuilder();
                string tab = string.Empty;
                // Replies are indented by one tab and get a "Replies" heading, while each
                // top-level message starts after a rule of 100 '=' characters.
                if (data.IsReply)
                {
                    tab = "\t";
                    stringBuilder.AppendFormat("Replies\n");
                }
                else
                {
                    await this.writer.WriteLineAsync("".PadRight(100, '='));
                }

                // Dates are parsed with the invariant culture and read as UTC when they carry no
                // zone; if parsing fails, the raw string is written unchanged.
                if (DateTime.TryParse(data.Date, CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal, out DateTime parsedDate))
                {
                    stringBuilder.AppendFormat("{0}ID\t\t: {1}\n{0}From\t\t: {2}\n{0}Sent\t\t: {3}\n{0}Message\t\t: {4}\n", tab, data.Id, data.From, parsedDate, data.Message);
                }
                else
                {
                    stringBuilder.AppendFormat("{0}ID\t\t: {1}\n{0}From\t\t: {2}\n{0}Sent\t\t: {3}\n{0}Message\t\t: {4}\n", tab, data.Id, data.From, data.Date, data.Message);
                }
                if (!string.IsNullOrEmpty(data.Attachments))
                {
                    // Trailing spaces and then one trailing comma are removed, so "a.png, b.pdf, "
                    // becomes "a.png, b.pdf".
                    stringBuilder.AppendFormat("{0}Attachments\t: {1}\n", tab, data.Attachments.Trim().TrimEnd(','));
                }

                await this.writer.WriteLineAsync(stringBuilder.ToString());

                // Flushing after every message keeps the file current if the job stops midway, at
                // the cost of one disk write per item.
                await this.writer.FlushAsync();
            }
            catch (Exception exception)
            {
                // A failed item is logged and skipped, so the rest of the channel is still
                // written.
                Diagnostics2.ErrorLogger.GetInstance().WriteError(Guid.Empty, "ArchiveLogWriterService", "OnBufferedExecution", new[] { exception.Message });
            }
        }

        /// <summary>
        /// Perform application-defined tasks associated with freeing, releasing, or resetting unmanaged resources.
        /// </summary>
        public void Dispose()
        {
            // The null check lets Dispose be called more than once, and also when PrepareWriter
            // failed.
            if (writer != null)
            {
                this.writer.Flush();
                this.writer.Close();
                this.writer.Dispose();
                this.writer = null;
            }
        }

        #endregion
    }
}
