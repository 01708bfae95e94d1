/*
 * Archives one Teams channel to disk: it creates the channel's folders, writes the channel's
 * schema JSON, then walks the channel's messages and their replies and writes each as a JSON file.
 * Attachments are not downloaded inline. Each message or reply that has them is queued as a bundle
 * on a bounded dataflow pipeline, which downloads them from SharePoint in parallel while message
 * enumeration continues. ArchiveChannelsAsync is the entry point, and it always ends by completing
 * the pipeline and waiting for queued downloads to drain. Once that happens the blocks accept no
 * more bundles, so each instance archives its channel only once.
 */
using System;
using System.Collections.Generic;
using Pelvera.SharePoint.Core;
using Pelvera.SharePoint.Core.Extensions;
using Pelvera.SharePoint.Core.Teams;
using System.IO;
using System.Threading.Tasks;
using System.Threading;
using Microsoft.SharePoint.Client;
using Core.Archive.Models;
using System.Linq;
using System.Threading.Tasks.Dataflow;
using App.Messaging;
using Diagnostics2;

namespace Core.Archive.Teams
{
    public class ChannelArchive : SPObjectArchiveBase
    {
        /// <summary>
        /// Client ID passed to ClientApplicationContext.Create to build the context that fetches
        /// attachment content.
        /// </summary>
        private const string ArchiveAppClientId = "YOUR_ARCHIVE_APP_CLIENT_ID";

        private readonly string channelFolderPath; //(TemporaryArchivePath) + Teams + Team + Channel

        private readonly string teamIdFolderPath;

        private readonly string exportConfigFolderPath; //(TemporaryArchivePath) + Teams + Team + Channel Config 

        private readonly ArchiveClient client;

        private readonly TeamArchive teamArchive;

        private readonly ChannelCache channel;

        /// <summary>
        /// Entry point of the attachment pipeline; message and reply handlers post bundles here.
        /// </summary>
        private BufferBlock<AttachmentBundle> attachmentsArchiveBlock;

        /// <summary>
        /// Consumer linked to the buffer that runs DownloadAttachmentsAsync for each bundle.
        /// </summary>
        private ActionBlock<AttachmentBundle> attachmentsActionBlock;

        public ChannelArchive(TeamArchive teamArchive, ChannelCache channelCache) : base(teamArchive.Client, Guid.Empty, channelCache.Name)
        {
            this.teamArchive = teamArchive;
            channel = channelCache;
            client = teamArchive.Client;
            // Colons in the channel ID become underscores so the ID can be a folder name, for
            // example "a:b" becomes "a_b".
            channelFolderPath = Path.Combine(this.teamArchive.TeamFolderPath, channel.Id.Replace(":", "_"));
            teamIdFolderPath = Path.Combine(this.teamArchive.TeamsFolderPath, this.teamArchive.TeamCache.ID.ToString());
            // The channel's config folder sits beside its message folder and takes the same
            // sanitised ID plus ".config".
            exportConfigFolderPath = Path.Combine(this.teamArchive.TeamFolderPath, channel.Id.Replace(":", "_") + ".config");
            CreateAttachmentPipeline();
        }

        private void CreateAttachmentPipeline()
        {
            // The buffer holds at most one bundle per processor. When it is full, SendAsync in the
            // message handlers waits, so message enumeration cannot run far ahead of the
            // downloads.
            attachmentsArchiveBlock = new BufferBlock<AttachmentBundle>(new DataflowBlockOptions
            {
                BoundedCapacity = Environment.ProcessorCount
            });
            // Parallelism and queue size of the downloads come from threshold settings; each item
            // downloads one message's attachments into that message's folder.
            attachmentsActionBlock = new ActionBlock<AttachmentBundle>(
            async item => { await DownloadAttachmentsAsync(item.Attachments, item.Path); },
            new ExecutionDataflowBlockOptions
            {
                BoundedCapacity = Convert.ToInt16(Product.RepoSettings.Threshold.MaxConcurrentFileUploadCount),
                MaxDegreeOfParallelism = Core.Settings.ThresholdSettings.MaxDegreeOfParallelism
            });
            // Completion propagates, so completing the buffer also completes the action block once
            // every buffered bundle has been handed over and processed.
            attachmentsArchiveBlock.LinkTo(attachmentsActionBlock, new DataflowLinkOptions { PropagateCompletion = true });
        }

        /// <summary>
        /// Returns false if any directory cannot be created, and the caller then skips the whole
        /// channel. The exception is logged, not rethrown.
        /// </summary>
        private bool PrepareFolders()
        {
            bool print = true;
            try
            {
                FileHandler.CreateDirectoryIfNotExists(Product.ArchiveTimestampFolder);
                FileHandler.CreateDirectoryIfNotExists(teamArchive.TeamFolderPath);
                FileHandler.CreateDirectoryIfNotExists(teamArchive.TeamConfigFolderPath);
                FileHandler.CreateDirectoryIfNotExists(channelFolderPath);
                FileHandler.CreateDirectoryIfNotExists(exportConfigFolderPath);
            }
            catch (Exception exception)
            {
                print = false;
                ErrorLogger.GetInstance().WriteError(Guid.Empty,"ChannelArchive","PrepareAsync",exception.Message);
            }
            return print;
        }

        /// <summary>
        /// Config is written before messages, and the channel counter is incremented even if
        /// writing the config failed, because ArchiveConfigAsync logs its own errors.
        /// </summary>
        internal async Task ArchiveChannelsAsync()
        {
            try
            {
                if (PrepareFolders())
                {
                    if (client.CanProceed && client.HaveLicensedUnits)
                    {
                        client.ArchiveStats.statusMessage = $"Archiving '{channel.Name}'...";
                        await Task.Run(() => ArchiveConfigAsync());
                        Interlocked.Increment(ref client.ArchiveStats.channelsExportedCount);
                        await ArchiveMessagesAsync();
                    }
                }
            }
            catch (Exception exception)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty,"ChannelArchive","ArchiveChannelsAsync",exception.Message);
            }
            // Outside the try so that the pipeline is completed and drained even when preparation
            // or enumeration throws.
            await CompleteArchiveAsync();
        }

        private async Task ArchiveMessagesAsync()
        {
            try
            {
                if (client.CanProceed && client.HaveLicensedUnits)
                {
                    // ArchiveMessageAsync is invoked for each top-level message; it returns false
                    // without writing anything when the client can no longer proceed.
                    await channel.GetChannelMessagesAsync(ArchiveMessageAsync);
                }
            }
            catch (Exception exception)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty,"ChannelArchive","ArchiveConversationMessageAsync",exception.Message);
            }
        }

        /// <summary>
        /// Writes each reply of a conversation as JSON, queues its attachments, and then saves the
        /// list of reply IDs in a folder named after the conversation.
        /// </summary>
        private async Task CheckRepliesAsync(ConversationCache conversationCache)
        {
            try
            {
                if (client.CanProceed && client.HaveLicensedUnits)
                {
                    var messageReplies = new MessageReplies();
                    var path = string.Empty;
                    // The callback returns true only for replies it archived. Replies with blank
                    // schema JSON, or replies met after the client check fails, return false.
                    await conversationCache.GetMessageRepliesAsync(async replyMessage =>
                    {
                        if (!string.IsNullOrWhiteSpace(replyMessage.MessageSchemaJson))
                        {
                            // The path is assigned before the client check, so a reply skipped by
                            // that check still leads to a reply-ID list being saved, possibly an
                            // empty one.
                            path = Path.Combine(channelFolderPath, conversationCache.Id);
                            FileHandler.CreateDirectory(path);
                            if (client.CanProceed && client.HaveLicensedUnits)
                            {
                                // The counter is incremented before the write, so a failed write
                                // is still counted.
                                Interlocked.Increment(ref client.ArchiveStats.messagesExportedCount);
                                var fileName = replyMessage.Id + ".json";
                                await WriteTextFileAsync(Path.Combine(channelFolderPath, fileName), replyMessage.MessageSchemaJson);
                                messageReplies.RepliesID.Add(replyMessage.Id);
                                if (replyMessage.Attachments.Count() > 0)
                                {
                                    var replyMessageChildFolderPath = Path.Combine(channelFolderPath, replyMessage.Id);
                                    FileHandler.CreateDirectory(replyMessageChildFolderPath);
                                    await attachmentsArchiveBlock.SendAsync(new AttachmentBundle
                                    {
                                        Attachments = replyMessage.Attachments,
                                        Path = Path.Combine(channelFolderPath, replyMessage.Id)
                                    });
                                }
                                return true;
                            }
                        }
                        return false;
                    });
                    // An empty path means no reply had schema JSON, so no reply list is written.
                    if (!string.IsNullOrEmpty(path))
                    {
                        await messageReplies.SaveAsync(path, conversationCache.Id);
                    }
                }
            }
            catch (Exception exception)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty,"ChannelArchive","CheckIfMessageRepliesAvailableOrNot",exception.Message);
            }
        }

        /// <summary>
        /// One application context is created per bundle and shared by all of its attachments.
        /// Attachments without a ContentUrl are skipped and not counted.
        /// </summary>
        private async Task DownloadAttachmentsAsync(List<AttachmentCache> attachments, string path)
        {
            try
            {
                var claimsContextOfArchiveApp = ClientApplicationContext.Create(ArchiveAppClientId, client.Handler.TeamCacheFilePath);
                foreach (var attachment in attachments)
                {
                    if (attachment.ContentUrl != null)
                    {
                        // The counter is incremented before the path check, so rejected names are
                        // counted too.
                        Interlocked.Increment(ref client.ArchiveStats.listAttachmentFilesExportedCount);
                        // Leading slashes are trimmed so that Path.Combine does not treat the name
                        // as rooted and discard the target folder.
                        var downloadPath = Path.Combine(path, attachment.Name.TrimStart('/'));
                        if (!IsInsideFolder(path, downloadPath))
                        {
                            ErrorLogger.GetInstance().WriteError(Guid.Empty,"ChannelArchive","DownloadAttachmentsAsync",$"Attachment name '{attachment.Name}' resolves outside the archive folder.");
                            continue;
                        }
                        // An attachment that fails is logged, and the message's other attachments are
                        // still downloaded.
                        try
                        {
                            // A SharePoint context is built for each attachment URL, and its web
                            // URL and access token are used to open a CSOM client context.
                            using (var spClaimsContext = await claimsContextOfArchiveApp.CreateSharePointContextAsync(attachment.ContentUrl, client.Handler.SPScopes))
                            {
                                await spClaimsContext.Web.MountAsync();
                                using (var stream = FileHandler.CreateFile(downloadPath))
                                {
                                    using (var clientContext = client.Context.CreateClientContext(spClaimsContext.Web.Url, spClaimsContext.AccessToken))
                                    {
                                        var webToDownload = clientContext.Web;
                                        var fileToDownload = webToDownload.GetFileByUrl(attachment.ContentUrl);
                                        // The ClientResult stream has no value until ExecuteQuery
                                        // runs, which is why the copy comes after the query.
                                        var result = fileToDownload.OpenBinaryStream();
                                        clientContext.Load(webToDownload);
                                        clientContext.Load(fileToDownload);
                                        clientContext.ExecuteQueryWithIncrementalRetry(4, 80);
                                        result?.Value.CopyTo(stream);
                                    }
                                    // The length is read before Close, while the stream is still
                                    // open, and is then added to the archived-size total.
                                    var streamLength = stream.Length;
                                    stream.Close();
                                    Interlocked.Add(ref client.ArchiveStats.archivedSizeKb, streamLength);
                                }
                            }
                        }
                        catch (Exception exception)
                        {
                            // If the download throws after the file was created, the file stays on
                            // disk and the error is logged together with the attachment name.
                            ErrorLogger.GetInstance().WriteError(Guid.Empty,"ChannelArchive","DownloadAttachmentsAsync",attachment.Name,exception.Message);
                        }
                    }
                }
            }
            catch (Exception exception)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty,"ChannelArchive","DownloadAttachmentsAsync",exception.Message);
            }
        }

        /// <summary>
        /// The folder gets exactly one trailing separator, so a sibling such as "C:\a\m2\f" does
        /// not match the prefix "C:\a\m". GetFullPath resolves "..", so "C:\a\m\..\x" becomes
        /// "C:\a\x" and is rejected. The comparison ignores case.
        /// </summary>
        private static bool IsInsideFolder(string folderPath, string filePath)
        {
            var folder = Path.GetFullPath(folderPath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
            var fullPath = Path.GetFullPath(filePath);
            return fullPath.StartsWith(folder, StringComparison.OrdinalIgnoreCase);
        }

        private async Task ArchiveConfigAsync()
        {
            try
            {
                if (client.CanProceed && client.HaveLicensedUnits)
                {
                    // The channel's schema JSON is written as Channel.json in the channel's
                    // ".config" folder.
                    await WriteTextFileAsync(Path.Combine(exportConfigFolderPath, "Channel.json"), channel.ChannelSchemaJson);
                }
            }
            catch (Exception exception)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty,"ChannelArchive","ArchiveConfigAsync",exception.Message);
            }
        }

        private async Task CompleteArchiveAsync()
        {
            try
            {
                // Marking the buffer complete lets queued bundles finish. Awaiting both
                // completions makes the caller wait until every download has ended, and an
                // exception from either completion is logged.
                if (attachmentsArchiveBlock != null)
                {
                    attachmentsArchiveBlock.Complete();
                    await Task.WhenAll(attachmentsArchiveBlock.Completion, attachmentsActionBlock.Completion).ConfigureAwait(false);
                }
            }
            catch (Exception exception)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty,"ChannelArchive","CompleteArchiveAsync",exception.Message);
            }
        }

        /// <summary>
        /// The message JSON goes in the channel folder, named after the message ID. Attachments go
        /// in a subfolder with the same ID, and replies are handled only after the attachment
        /// bundle has been queued.
        /// </summary>
        private async Task<bool> ArchiveMessageAsync(ConversationCache message)
        {
            if (client.CanProceed && client.HaveLicensedUnits)
            {
                Interlocked.Increment(ref client.ArchiveStats.messagesExportedCount);

                var fileName = message.Id + ".json";
                await WriteTextFileAsync(Path.Combine(channelFolderPath, fileName), message.MessageSchemaJson);
                if ((from c in message.Attachments
                     select c).Count() > 0)
                {
                    string str = Path.Combine(channelFolderPath, message.Id);
                    FileHandler.CreateDirectory(str);
                    // Waits here whenever the bounded buffer is full.
                    await attachmentsArchiveBlock.SendAsync(new AttachmentBundle
                    {
                        Attachments = message.Attachments,
                        Path = str
                    });
                }
                await CheckRepliesAsync(message);
                return true;
            }
            return false;
        }

    }
}
