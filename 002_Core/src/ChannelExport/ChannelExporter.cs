/*
 * Exports one archived channel, stored as one JSON file per message, into a message log and copies
 * each message's attachments into a shared Attachments folder. ExportChannelAsync goes through the
 * channel's *.json files and passes each message to the writer, followed by its replies and then
 * its attachments. Reply ids go into exportedIds, so a reply file met later in the enumeration is
 * not written again as a top-level message. PrepareWriter runs before any write, FlushAsync awaits
 * the writer, and Dispose releases it. Failures are logged and not rethrown.
 */
using Diagnostics2;
using App.Messaging;
using Core.Archive.Teams;
using Core.Export;
using Core.Export.Teams;
using Core.FileSystem;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading.Tasks;

namespace ChannelExport
{
	/// <summary>
	/// One instance serves one channel. Its id and file-name sets span every export call made on
	/// it.
	/// </summary>
	internal class ChannelExporter : FSObjectBase, IDisposable
	{
		public ChannelExporter(ExportClient client, ArchiveChannelCache channel, string channelFolderPath) : base(client)
		{
			this.client = client;
			this.channel = channel;
			this.channelFolderPath = channelFolderPath;
			this.writer = new MessageLogWriterService(this);
			this.fileHandler = FileSystemHandler.CreateHandler();
			this.exportedIds = new HashSet<string>();
			this.attachmentNames = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
		}

		internal async Task ExportChannelAsync()
		{
			try
			{
				this.writer.PrepareWriter();
				FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);
				foreach (FileSystemInfoCache cache in this.client.Traversor.EnumerateFiles(this.channel.ElementContentFolderPath, "*.json"))
				{
					try
					{
						dynamic json = await this.ReadJsonObjectAsync(cache);
						MessageInfo info = new MessageInfo(json, false);
						// Only ExportRepliesAsync adds to exportedIds, so this check skips
						// messages already written as replies.
						if (!this.exportedIds.Contains(info.Id))
						{
							await this.writer.ExecuteAsync(info);
							await this.ExportRepliesAsync(info);
							await this.ExportAttachmentsAsync(info.Id);
						}
						info = null;
					}
					catch (Exception ex)
					{
						// A failing file is logged and the loop continues with the next one. The
						// outer catch handles failures in PrepareWriter or in the enumeration
						// itself.
						ErrorLogger.GetInstance().WriteError(Guid.Empty, "FSChannelExport", "ExecuteAsync", new string[]
						{
							"Inner loop",
							ex.Message
						});
					}
				}
			}
			catch (Exception ex2)
			{
				ErrorLogger.GetInstance().WriteError(Guid.Empty, "FSChannelExport", "ExecuteAsync", new string[]
				{
					ex2.Message
				});
			}
		}

		internal async Task ExportMessageAsync()
		{
			try
			{
				this.writer.PrepareWriter();
				// Exports the single message file at the export settings' AbsolutePath. It runs
				// the same write, replies and attachments steps as the channel loop.
				FileSystemInfoCache cache = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal).CreateFileCache(this.client.Handler.ExportSettings.AbsolutePath);
				dynamic json = await this.ReadJsonObjectAsync(cache);
				MessageInfo info = new MessageInfo(json, false);
				if (!this.exportedIds.Contains(info.Id))
				{
					await this.writer.ExecuteAsync(info);
					await this.ExportRepliesAsync(info);
					await this.ExportAttachmentsAsync(info.Id);
				}
				info = null;
			}
			catch (Exception ex)
			{
				ErrorLogger.GetInstance().WriteError(Guid.Empty, "FSChannelExport", "ExecuteMessageAsync", new string[]
				{
					ex.Message
				});
			}
		}

		public string StripHTML(string input)
		{
			// The non-greedy pattern removes each tag on its own, so "<b>Hi</b> <i>x</i>" becomes
			// "Hi x".
			return Regex.Replace(input, "<.*?>", string.Empty);
		}

		private async Task ExportRepliesAsync(MessageInfo info)
		{
			try
			{
				FileSystemTraversor traversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);
				// For message id "42", the reply list is read from content/42/42_Replies.json, an
				// array of reply ids.
				string repliesPath = Path.Combine(this.channel.ElementContentFolderPath, info.Id, info.Id + "_Replies.json");
				if (traversor.IsFile(repliesPath))
				{
					FileSystemInfoCache repliesCache = traversor.CreateFileCache(repliesPath);
					// Replies are written in order of their id text, so "10" comes before "9".
					foreach (JToken token in this.ReadJsonArray(repliesCache).OrderBy(t => t.ToString()))
					{
						string replyId = token.ToString();
						// The id is recorded before the existence check, so a reply whose file is
						// missing still counts as exported.
						this.exportedIds.Add(replyId);
						FileSystemTraversor replyTraversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);
						string replyPath = Path.Combine(this.channel.ElementContentFolderPath, replyId + ".json");
						FileSystemInfoCache replyCache = replyTraversor.CreateFileCache(replyPath);
						if (!replyCache.Exists)
						{
							continue;
						}
						dynamic json = await this.ReadJsonObjectAsync(replyCache);
						// The true flag builds the message as a reply. Replies of replies are not
						// looked up.
						MessageInfo reply = new MessageInfo(json, true);
						await this.writer.ExecuteAsync(reply);
						await this.ExportAttachmentsAsync(reply.Id);
						reply = null;
					}
				}
			}
			catch (Exception ex)
			{
				ErrorLogger.GetInstance().WriteError(Guid.Empty, "FSChannelExport", "CheckIfReplyMessagesync", new string[]
				{
					ex.Message
				});
			}
		}

		private async Task ExportAttachmentsAsync(string messageId)
		{
			try
			{
				FileSystemTraversor traversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);
				string messageFolder = Path.Combine(this.channel.ElementContentFolderPath, messageId);
				string path = Path.Combine(this.channelFolderPath, "Attachments");
				// The Attachments folder is created even when the message has no folder of its
				// own.
				this.fileHandler.CreateDirectoryIfNotExists(path);
				if (traversor.IsDirectory(messageFolder))
				{
					foreach (FileSystemInfoCache file in traversor.EnumerateFiles(messageFolder, "*.*"))
					{
						// Every file in the message folder except .json files is treated as an
						// attachment. The comparison is exact text.
						if (file.Extension != ".json")
						{
							// All attachments share one flat folder. A file name already taken by
							// another message's attachment is prefixed with this message's id, so
							// both files are kept.
							string target = Path.Combine(this.channelFolderPath, "Attachments", this.attachmentNames.Add(file.Name) ? file.Name : messageId + "_" + file.Name);
							// If messages "7" and "9" both hold report.pdf, the first copy keeps
							// the name report.pdf and the second becomes 9_report.pdf. The name
							// set ignores case.
							await this.CopyFileAsync(file.FullName, target);
						}
					}
				}
			}
			catch (Exception ex)
			{
				ErrorLogger.GetInstance().WriteError(Guid.Empty, "FSChannelExport", "ExportAttachmentsAsync", new string[]
				{
					ex.Message
				});
			}
		}

		public Task FlushAsync()
		{
			// Callers await this to wait for the writer's outstanding work before disposing.
			return this.writer.WhenAllCompleted();
		}

		public void Dispose()
		{
			this.writer.Dispose();
		}

		public string ChannelFolderPath
		{
			get
			{
				return this.channelFolderPath;
			}
		}

		private MessageLogWriterService writer;

		private ArchiveChannelCache channel;

		private string channelFolderPath;

		private ExportClient client;

		protected readonly FileSystemHandler fileHandler;

		/// <summary>
		/// Ids of replies already written for this channel.
		/// </summary>
		private HashSet<string> exportedIds;

		/// <summary>
		/// Attachment names already used in the Attachments folder, compared without regard to
		/// case.
		/// </summary>
		private HashSet<string> attachmentNames;
	}
}
