/*
 * Stores the reply IDs of one message as a JSON array in a file named after the message ID with a
 * _Replies.json suffix inside a given folder. SaveAsync writes RepliesID through the file-system
 * handler, and LoadMessageRepliesAsync reads the same file back into a new list without touching
 * RepliesID. Both methods log and swallow errors.
 */
using Core.FileSystem;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;

namespace Core.Archive.Models
{
	public class MessageReplies
	{
		private FileSystemHandler fileSystemHandler;

		public MessageReplies()
		{
			fileSystemHandler = FileSystemHandler.CreateHandler();
		}

		[JsonProperty]
		public List<string> RepliesID { get; set; } = new List<string>();

		/// <summary>
		/// Writes RepliesID as a JSON array, for example two IDs a and b become ["a","b"]; an error
		/// is only logged, so the caller cannot see that the save failed.
		/// </summary>
		public async Task SaveAsync(string path, string messageID)
		{
			try
			{
				var filePath = Path.Combine(path, $"{messageID}_Replies.json");
				using var fileStream = fileSystemHandler.CreateFile(filePath);

				using var streamWriter = new StreamWriter(fileStream);

				var messageReplies = JsonConvert.SerializeObject(RepliesID);

				await streamWriter.WriteAsync(messageReplies);
				await streamWriter.FlushAsync();

				streamWriter.Close();
			}
			catch (Exception ex)
			{
				Diagnostics2.ErrorLogger.GetInstance().WriteError(Guid.Empty, nameof(MessageReplies), nameof(SaveAsync), ex.Message);
			}
		}

		/// <summary>
		/// Returns null, not an empty list, when the file does not exist or reading fails, so
		/// callers must check the result.
		/// </summary>
		public async Task<List<string>> LoadMessageRepliesAsync(string path, string messageID)
		{
			try
			{
				var filePath = Path.Combine(path, $"{messageID}_Replies.json");
				var fileCache = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal).CreateFileCache(filePath);

				if (fileCache.Exists)
				{
					using var fileStream = fileCache.OpenRead();
					using var stream = new StreamReader(fileStream);
					using var reader = new JsonTextReader(stream);

					// Reads the whole JSON token before converting; content that is not a string
					// array throws and ends in the null return.
					var jo = JToken.ReadFrom(reader);
					return jo.ToObject<List<string>>();
				}
			}
			catch (Exception ex)
			{
				Diagnostics2.ErrorLogger.GetInstance().WriteError(Guid.Empty, nameof(MessageReplies), nameof(LoadMessageRepliesAsync), ex.Message);
			}
			return default;
		}
	}
}
