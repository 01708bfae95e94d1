/*
 * Archives one cached list item to local disk. ArchiveItemAsync picks one of three paths. A folder
 * becomes a directory plus metadata files. A document-library file gets its latest content, each
 * older version as a .content file, a metadata file and a versions file. Any other list item gets
 * a metadata file, its attachments and a versions file. Each path builds its target under
 * listFolderPath from the item's URL relative to the list. Each stage first checks
 * client.CanProceed and HaveLicensedUnits and logs its own exceptions rather than rethrowing them.
 * Shared counters in client.ArchiveStats are updated with Interlocked because version downloads
 * run on the thread pool.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Web;
using System.Xml;
using Core;
using Core.Archive;
using Core.Archive.Models;
using Core.Native;
using Diagnostics2;
using Newtonsoft.Json.Linq;
using Pelvera.SharePoint.Core;
using Pelvera.SharePoint.Core.Extensions;
using Pelvera.SharePoint.Core.ListManagement;

namespace ArchiveLogging
{
	/// <summary>
	/// Wraps a single SPItemCache and writes it beneath listFolderPath. Logged outcomes go to the
	/// owning list archive's log writer.
	/// </summary>
	internal sealed class SPItemArchive : SPObjectArchiveBase
	{
		/// <summary>
		/// Builds the list's local folder itself: ArchiveTimestampFolder, then a scope ID, then the
		/// list ID, for example ArchiveTimestampFolder\&lt;scopeId&gt;\&lt;listId&gt;.
		/// </summary>
		public SPItemArchive(ArchiveClient client, SPItemCache item) : base(client, item.ContainingList.ID, item.ItemUrl)
		{
			this.client = client;
			this.item = item;
			// OneDrive and site-collection jobs key the folder by the site ID, so lists from
			// different webs of one site share a parent. Every other job type keys it by the
			// parent web's ID.
			if (this.client.Handler.TypeOfArchive == ArchiveJobType.OneDrive || this.client.Handler.TypeOfArchive == ArchiveJobType.SiteCollections)
			{
				string path = System.IO.Path.Combine(Product.ArchiveTimestampFolder, item.ContainingList.ParentWeb.Context.Site.ID.ToString());
				this.listFolderPath = System.IO.Path.Combine(path, item.ContainingList.ID.ToString());
			}
			else
			{
				string path2 = System.IO.Path.Combine(Product.ArchiveTimestampFolder, item.ContainingList.ParentWeb.ID.ToString());
				this.listFolderPath = System.IO.Path.Combine(path2, item.ContainingList.ID.ToString());
			}
			// The extensions are copied into a list owned by this instance. IsServerRenderedFile
			// matches against this list.
			this.serverRenderingFileExtensions = new List<string>();
			this.serverRenderingFileExtensions.AddRange(Product.GeneralSettings.ServerRenderingFileExtensions);
		}

		/// <summary>
		/// Takes the folder path from the list archive, so items land in the same directory as the
		/// list's own output.
		/// </summary>
		public SPItemArchive(SPListArchive listArchive, SPItemCache item) : base(listArchive.Client, item.ContainingList.ID, item.ItemUrl)
		{
			this.listArchive = listArchive;
			this.client = listArchive.Client;
			this.item = item;
			this.listFolderPath = this.listArchive.ListFolderPath;
			this.serverRenderingFileExtensions = new List<string>();
			this.serverRenderingFileExtensions.AddRange(Product.GeneralSettings.ServerRenderingFileExtensions);
		}

		/// <summary>
		/// The folder check comes first, so a folder inside a document library is archived as a
		/// folder and never through the document download path.
		/// </summary>
		internal async Task ArchiveItemAsync()
		{
			if (this.item.IsFolder)
			{
				await this.ArchiveFolderAsync();
			}
			else if (this.item.ContainingList.BaseType == SPBaseType.DocumentLibrary)
			{
				await this.DownloadDocumentLibraryVersionAsync();
			}
			else
			{
				await this.DownloadGenericListItemAsync();
			}
		}

		/// <summary>
		/// Writes a non-library item as a zero-padded ID file set inside the folder that mirrors
		/// its position in the list. Permissions are written if the item is unique, then
		/// attachments, then the metadata and versions files. Any exception is written to
		/// ErrorLogger and stops the remaining steps.
		/// </summary>
		private async Task DownloadGenericListItemAsync()
		{
			if (this.client.CanProceed && this.client.HaveLicensedUnits)
			{
				try
				{
					string titleForLog = this.item.Title;
					string itemUri = await this.item.ServerRelativeUrl;
					string contentSource = await this.item.ContainingList.ServerRelativeUrl;
					this.client.ArchiveStats.statusMessage = "Archiving '" + titleForLog + "'...";
					string folderPath = string.Empty;
					// Strips the list's URL from the item's URL to get the path inside the list.
					// For example, item "/sites/a/Lists/T/Sub/Deep/5_.000" in list
					// "/sites/a/Lists/T" gives "Sub/Deep/5_.000", and folderPath becomes
					// "Sub\Deep". A path with no slash means the item sits at the list root.
					string text = itemUri.Substring(contentSource.Length).Trim(new char[] { '/' });
					if (text.Contains("/"))
					{
						folderPath = text.Substring(0, text.LastIndexOf("/"));
						folderPath = folderPath.Replace("/", "\\");
					}
					string itemTargetFolderPath = string.IsNullOrWhiteSpace(folderPath) ? this.listFolderPath : (this.listFolderPath + "\\" + folderPath);
					this.FileHandler.CreateDirectoryIfNotExists(itemTargetFolderPath);
					// The item is logged as archived once its folder exists. The attachment and
					// metadata steps that follow report through their own log and ErrorLogger
					// calls.
					await this.LogActionAsync(1, "Done", "List item archived successfully", itemTargetFolderPath);
					if (await this.item.IsUnique)
					{
						await this.WriteListItemPermissionsAsync(this.item, itemTargetFolderPath);
					}
					// Pads the numeric ID to eight digits, so ID "42" becomes "00000042". A
					// non-numeric ID makes int.Parse throw, which the catch below logs.
					string guid = string.Format("{0:00000000}", int.Parse(this.item.ID));
					if (this.item.HasAttachments)
					{
						// Attachments go into a subfolder named by the padded ID, next to that
						// ID's .metadata file.
						string metadataFolder = itemTargetFolderPath + "\\" + guid;
						this.FileHandler.CreateDirectoryIfNotExists(metadataFolder);
						await this.DownloadListItemAttachmentsAsync(metadataFolder);
					}
					string metadatafilePath = itemTargetFolderPath + "\\" + guid + ".metadata";
					await this.CreateMetadataFileAsync(metadatafilePath);
					// The item counter is raised after the metadata file is attempted.
					// CreateMetadataFileAsync logs its own errors, so the counter is raised even
					// when that file could not be written.
					Interlocked.Increment(ref this.client.ArchiveStats.listItemsExportedCount);
					// For list items WriteVersionMetadataAsync ignores the name passed in and
					// rebuilds the same padded-ID name, giving "00000042.versions.metadata".
					await this.WriteVersionMetadataAsync(itemTargetFolderPath, guid).ConfigureAwait(false);
				}
				catch (Exception ex)
				{
					ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPItemArchive", "DownLoadGenericListItemAsync", new string[]
					{
						ex.Message
					});
				}
			}
		}

		/// <summary>
		/// The parameter is the attachment folder the caller created. Each attachment has its own
		/// try block, so one failure does not stop the others. A lost licence or a stop signal
		/// returns at once and leaves the remaining attachments unprocessed.
		/// </summary>
		private async Task DownloadListItemAttachmentsAsync(string metadataFilePath)
		{
			try
			{
				IList<SPAttachmentCache> attachments = await this.item.Attachments;
				foreach (SPAttachmentCache attachment in attachments)
				{
					try
					{
						if (!this.client.CanProceed || !this.client.HaveLicensedUnits)
						{
							return;
						}
						this.client.ArchiveStats.statusMessage = "Archiving '" + attachment.Name + "'...";
						// Resolves the attachment URL against the web URL to get an absolute
						// address. A literal '#' is escaped as %23 so the request does not treat
						// the rest of the name as a URI fragment.
						string text = new Uri(new Uri(this.item.ContainingList.ParentWeb.Url), attachment.Url).AbsoluteUri;
						if (text.Contains("#"))
						{
							text = text.Replace("#", "%23");
						}
						// The leading slash is trimmed so Path.Combine does not treat the name as
						// a rooted path that would discard the folder.
						string attachmentFile = Path.Combine(metadataFilePath, attachment.Name.TrimStart(new char[] { '/' }));
						// When the file already exists, a new name is built from the name
						// template. Author and editor IDs are looked up by value in
						// client.userinfo, a name-to-ID map. If no entry matches, FirstOrDefault
						// yields a default pair whose Key is null.
						if (this.FileHandler.Exists(attachmentFile))
						{
							await this.LogActionAsync(0, "Done", "List attachment overwrite", attachmentFile);
							int authorId = 0;
							int.TryParse(this.item.AuthorId, out authorId);
							int editorId = 0;
							int.TryParse(this.item.EditorId, out editorId);
							KeyValuePair<string, int> authorMetadata = this.client.userinfo.Where(u => u.Value == authorId).FirstOrDefault();
							KeyValuePair<string, int> editorMetadata = this.client.userinfo.Where(u => u.Value == editorId).FirstOrDefault();
							string nameTag = await this.GetNameTagAsync(attachmentFile, authorMetadata.Key, editorMetadata.Key);
							string extension = Path.GetExtension(attachmentFile);
							// With the fixed template, "report.pdf" becomes "report_1.pdf", or
							// "report_2.pdf" if "_1" is already taken. The extension is then
							// reattached.
							nameTag = nameTag.Trim();
							attachmentFile = Path.Combine(metadataFilePath, nameTag + extension);
						}
						using (FileStream outputFile = this.FileHandler.CreateFile(attachmentFile))
						{
							try
							{
								// There are three download routes. With the offline feature set,
								// the cached copy is tried first and RPC is the fallback.
								// Server-rendered extensions use RPC, except under OnlineJobTask
								// authentication. Everything else uses HTTP, with RPC as the
								// fallback for a non-success status.
								if (attachment.HasSupport(SPAttachmentCache.FeatureSupported.OfflineAvailableFeatureSet))
								{
									bool flag = await attachment.CopyToAsync(outputFile);
									if (!flag)
									{
										if (this.DownloadFileUsingRpcLegacy(this.item.Context, this.item.ContainingList.ParentWeb.Url, attachment.Url, outputFile))
										{
											ErrorLogger.GetInstance().WriteLine(Guid.Empty, "SPItemArchive", "DownloadListItemAttachmentsAsync", new string[]
											{
												"Rpc handled",
												attachment.Url
											});
										}
										else
										{
											await this.LogActionAsync(-1, "Failed", "List attachment could not be archived", attachmentFile);
											ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPItemArchive", "DownloadListItemAttachmentsAsync", new string[]
											{
												"List attachment could not be archived"
											});
										}
									}
								}
								else if (this.IsServerRenderedFile(attachmentFile) && this.client.ContentSource.Profile.AuthenticationMode != SPAuthenticationMode.OnlineJobTask)
								{
									if (this.DownloadFileUsingRpcLegacy(this.item.Context, this.item.ContainingList.ParentWeb.Url, attachment.Url, outputFile))
									{
										ErrorLogger.GetInstance().WriteLine(Guid.Empty, "SPItemArchive", "DownloadListItemAttachmentsAsync", new string[]
										{
											"Rpc handled",
											attachment.Url
										});
									}
									else
									{
										await this.LogActionAsync(-1, "Failed", "List attachment could not be archived", attachmentFile);
										ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPItemArchive", "DownloadListItemAttachmentsAsync", new string[]
										{
											"List attachment could not be archived"
										});
									}
								}
								else
								{
									SPClaimsContext spclaimsContext = this.item.Context;
									string serverRelativeUrl = await this.item.ServerRelativeUrl;
									// ResponseHeadersRead returns once the headers arrive, so the
									// body is streamed into the file instead of being buffered in
									// memory first.
									using (HttpResponseMessage httpResponseMessage = await spclaimsContext.DownloadFileContentAsync(serverRelativeUrl, text, HttpCompletionOption.ResponseHeadersRead, CancellationToken.None))
									{
										if (httpResponseMessage == null)
										{
											await this.LogActionAsync(-1, "Failed", "List attachment could not be archived", attachmentFile);
											ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPItemArchive", "DownloadListItemAttachmentsAsync", new string[]
											{
												"List attachment could not be archived"
											});
										}
										else if (httpResponseMessage.IsSuccessStatusCode)
										{
											await httpResponseMessage.Content.CopyToAsync(outputFile);
											await this.LogActionAsync(1, "Done", "List attachment archived successfully", attachmentFile);
										}
										else if (this.DownloadFileUsingRpcLegacy(this.item.Context, this.item.ContainingList.ParentWeb.Url, attachment.Url, outputFile))
										{
											ErrorLogger.GetInstance().WriteLine(Guid.Empty, "SPItemArchive", "DownloadListItemAttachmentsAsync", new string[]
											{
												"Rpc handled",
												attachment.Url
											});
										}
										else
										{
											await this.LogActionAsync(-1, "Failed", "List attachment could not be archived", attachmentFile);
											ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPItemArchive", "DownloadListItemAttachmentsAsync", new string[]
											{
												"List attachment could not be archived"
											});
										}
									}
								}
								// The length is read before Close because a closed FileStream
								// cannot report it. The counters below run after whichever route
								// was taken above.
								long length = outputFile.Length;
								outputFile.Close();
								Interlocked.Add(ref this.client.ArchiveStats.archivedSizeKb, length);
								Interlocked.Increment(ref this.client.ArchiveStats.listAttachmentFilesExportedCount);
								// TotalBytes in the statistics manager is raised only for 365
								// contexts. ArchiveStats is raised for every version.
								if (this.client.Context.Version == SPVersionFamily.ThreeSixtyFive)
								{
									Interlocked.Add(ref this.client.statisticsManager.TotalBytes, length);
								}
							}
							catch (Exception ex)
							{
								await this.LogActionAsync(-1, "Failed", "List attachment could not be archived", attachmentFile);
								ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPItemArchive", "DownloadAttachmentsFromListItem - CreateFile", new string[]
								{
									ex.Message
								});
							}
						}
					}
					catch (Exception ex2)
					{
						await this.LogActionAsync(-1, "Failed", "List attachment could not be archived", "");
						ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPItemArchive", "DownLoadListItemAttachmentsAsync", new string[]
						{
							ex2.Message,
							ex2.StackTrace
						});
					}
				}
			}
			catch (Exception ex3)
			{
				await this.LogActionAsync(-1, "Failed", "List attachment could not be archived", "");
				ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPItemArchive", "DownLoadListItemAttachmentsAsync", new string[]
				{
					ex3.Message
				});
			}
		}

		private bool DownloadFileUsingRpcLegacy(SPClaimsContext ctx, string webURL, string sourceRelativeURL, FileStream outputFile)
		{
			bool result = false;
			string text = string.Empty;
			string text2 = string.Empty;
			try
			{
				string versionId = "-1";
				text = new Uri(new Uri(webURL), sourceRelativeURL).OriginalString;
				text = HttpUtility.UrlDecode(text);
				// Assumes the decoded absolute URL starts with webURL exactly. The prefix is
				// removed by length, not by matching.
				text2 = text.Substring(webURL.Length).TrimStart(new char[]
				{
					'/'
				});
				result = ctx.DownloadDocument(this.item.ContainingList.ParentWeb.Url, text2, true, versionId, outputFile);
			}
			catch (Exception ex)
			{
				result = false;
				ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPItemArchive", "DownloadFileUsingRpcLegacy", new string[]
				{
					text,
					ex.Message
				});
			}
			return result;
		}

		/// <summary>
		/// Replaces each known placeholder in the name template "[FileName]_[Index]". [Index] is
		/// replaced by the first number, starting at 1, for which no file with that name exists in
		/// the target folder.
		/// </summary>
		private async Task<string> GetNameTagAsync(string path, string createdBy, string modifiedBy)
		{
			string nameTag = "[FileName]_[Index]";
			try
			{
				// The folder name is the second-to-last segment of the item URL, so
				// "/sites/a/Lists/T/5_.000" gives "T". On any exception the method returns the tag
				// as built so far, which may still contain placeholders.
				string[] array = (await this.item.ServerRelativeUrl).Split(new char[]
				{
					'/'
				});
				int num = array.Count<string>();
				string text = array[num - 2];
				// Each Replace changes the tag only if its token appears in the template. With the
				// fixed template above, only [FileName] and [Index] take effect.
				nameTag = nameTag.Replace("[Timestamp]", DateTime.Now.ToString("yyyyMMdd-HHmmss"));
				nameTag = nameTag.Replace("[TaskName]", Product.ArchiveName);
				nameTag = nameTag.Replace("[GUID]", Guid.NewGuid().ToString("N"));
				nameTag = nameTag.Replace("[CreatedDate]", Convert.ToDateTime(this.item.Created, CultureInfo.InvariantCulture).ToString("yyyyMMdd-HHmmss"));
				nameTag = nameTag.Replace("[ModifiedDate]", Convert.ToDateTime(this.item.Modified, CultureInfo.InvariantCulture).ToString("yyyyMMdd-HHmmss"));
				nameTag = nameTag.Replace("[CreatedBy]", createdBy);
				nameTag = nameTag.Replace("[ModifiedBy]", modifiedBy);
				nameTag = nameTag.Replace("[FolderName]", text);
				nameTag = nameTag.Replace("[FileName]", Path.GetFileNameWithoutExtension(path));
				nameTag = nameTag.Replace("[DocID]", this.item.ID.ToString());
				nameTag = nameTag.Replace("[VersionNumber]", this.item.UIVersion);
				nameTag = nameTag.Replace("[ListName]", this.item.ContainingList.Title);
				if (nameTag.Contains("[Index]"))
				{
					// [Index] is first swapped for a marker, so each retry can substitute a fresh
					// number into the same base. Candidates are dir\name_1.ext, dir\name_2.ext and
					// so on, until FileSystemHelper reports a free name.
					int k = 1;
					nameTag = nameTag.Replace("[Index]", "<i>");
					string text2 = nameTag.Replace("<i>", k.ToString());
					string text3 = string.Format("{0}\\{1}{2}", Path.GetDirectoryName(path), text2, Path.GetExtension(path));
					while (FileSystemHelper.Exists(text3))
					{
						k++;
						text2 = nameTag.Replace("<i>", k.ToString());
						// GetDirectoryName of the previous candidate is the same directory each
						// time, because only the file name part changes.
						text3 = string.Format("{0}\\{1}{2}", Path.GetDirectoryName(text3), text2, Path.GetExtension(path));
					}
					nameTag = text2;
				}
			}
			catch (Exception ex)
			{
				ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPItemArchive", "GetNameTag", new string[]
				{
					ex.Message
				});
			}
			return nameTag;
		}

		/// <summary>
		/// Archives a library file in a fixed order: target folder, permissions if the item is
		/// unique, latest version, then each older version in turn. The versions file is written
		/// only when the version list is non-empty.
		/// </summary>
		private async Task DownloadDocumentLibraryVersionAsync()
		{
			if (this.client.CanProceed && this.client.HaveLicensedUnits)
			{
				try
				{
					string fileName = await this.item.Name;
					this.client.ArchiveStats.statusMessage = "Archiving '" + fileName + "'...";
					string itemServerRelativeUrl = await this.item.ServerRelativeUrl;
					string contentSource = await this.item.ContainingList.ServerRelativeUrl;
					string folderPath = string.Empty;
					string text = itemServerRelativeUrl.Substring(contentSource.Length).Trim(new char[] { '/' });
					if (text.Contains("/"))
					{
						folderPath = text.Substring(0, text.LastIndexOf("/"));
						folderPath = folderPath.Replace("/", "\\");
					}
					string itemTargetFolderPath = string.IsNullOrWhiteSpace(folderPath) ? this.listFolderPath : (this.listFolderPath + "\\" + folderPath);
					this.FileHandler.CreateDirectoryIfNotExists(itemTargetFolderPath);
					if (await this.item.IsUnique)
					{
						await this.WriteListItemPermissionsAsync(this.item, itemTargetFolderPath);
					}
					// The latest version is awaited before any older version starts, so its
					// content and metadata files exist first.
					await this.ArchiveLatestVersionAsync(itemServerRelativeUrl, fileName, itemTargetFolderPath).ConfigureAwait(false);
					IList<SPItemVersionCache> versions = await this.item.Versions;
					foreach (SPItemVersionCache version in versions)
					{
						// Versions are awaited one at a time, so their downloads never overlap.
						// Task.Run inside only moves each one onto the thread pool.
						await this.DownloadFileVersionAsync(version, fileName, itemTargetFolderPath).ConfigureAwait(false);
					}
					if (versions.Count > 0)
					{
						await this.WriteVersionMetadataAsync(itemTargetFolderPath, fileName).ConfigureAwait(false);
					}
				}
				catch (Exception ex)
				{
					ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPItemArchive", "DownloadDocumentLibraryVersionAsync", new string[]
					{
						ex.Message
					});
				}
			}
		}

		/// <summary>
		/// Writes one older version to
		/// "&lt;folder&gt;\&lt;fileName&gt;.v&lt;VersionString&gt;.content", for example
		/// "Docs\report.docx.v1.0.content". The plain contentfilePath is passed only so the
		/// server-rendered check sees the real extension, not ".content".
		/// </summary>
		private Task DownloadFileVersionAsync(SPItemVersionCache version, string fileName, string itemTargetFolderPath)
		{
			return Task.Run(async () =>
			{
				try
				{
					if (this.client.CanProceed && this.client.HaveLicensedUnits)
					{
						string versionUrl = version.VersionUrl.SanitizeUrl();
						this.client.ArchiveStats.statusMessage = "Archiving '" + fileName + " v" + version.VersionString + "'...";
						string archivedFileName = string.Concat(new string[]
						{
							itemTargetFolderPath,
							"\\",
							fileName,
							".v",
							version.VersionString,
							".content"
						});
						string contentfilePath = itemTargetFolderPath + "\\" + fileName;
						// On success the size added comes from version.Size as reported by the
						// server, not from the bytes written.
						if ((await this.DownloadFileAsync(versionUrl, archivedFileName, contentfilePath)).Result)
						{
							Interlocked.Add(ref this.client.ArchiveStats.archivedSizeKb, version.Size);
							Interlocked.Increment(ref this.client.ArchiveStats.libraryFileVersionsExportedCount);
							await this.LogVersionActionAsync(version, 1, "Done", "File version archived successfully", archivedFileName);
						}
						else
						{
							await this.LogVersionActionAsync(version, -1, "Failed", "File version not archived successfully", archivedFileName);
						}
					}
				}
				catch (Exception ex)
				{
					ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPItemArchive", "DownloadFileVersionAsync", new string[]
					{
						ex.Message
					});
				}
			});
		}

		/// <summary>
		/// Writes the current content as "&lt;fileName&gt;.v&lt;UIVersionString&gt;.content",
		/// alongside the older versions, plus "&lt;fileName&gt;.metadata". The two writes go to
		/// different files and run concurrently. Each catches its own errors, so the catch here
		/// mainly covers building the paths.
		/// </summary>
		private Task ArchiveLatestVersionAsync(string itemServerRelativeUrl, string fileName, string itemTargetFolderPath)
		{
			return Task.Run(async () =>
			{
				try
				{
					if (this.client.CanProceed && this.client.HaveLicensedUnits)
					{
						string archivedFileName = string.Concat(new string[]
						{
							itemTargetFolderPath,
							"\\",
							fileName,
							".v",
							this.item.UIVersionString,
							".content"
						});
						string contentfilePath = itemTargetFolderPath + "\\" + fileName;
						string metadatafilePath = itemTargetFolderPath + "\\" + fileName + ".metadata";
						// DownloadFileAsync rebuilds this same absolute URL to recognise the
						// latest version, so both places must build it the same way.
						string itemUrl = new Uri(this.item.ContainingList.ParentWeb.Url).SanitizeUrl(itemServerRelativeUrl);
						await Task.WhenAll(new Task[]
						{
							this.ArchiveFileAsync(itemUrl, archivedFileName, contentfilePath),
							this.CreateMetadataFileAsync(metadatafilePath)
						});
					}
				}
				catch (Exception ex)
				{
					await this.LogActionAsync(-1, "Failed: File could not be archived", ex.Message, "");
					ErrorLogger.GetInstance().WriteError(this.ObjectId, "SPItemArchive", "ArchiveLatestVersionAsync", new string[]
					{
						ex.Message
					});
				}
			});
		}

		/// <summary>
		/// On success, counts one library item and one library file and adds the item's size.
		/// Exception messages have their CRLF pairs removed before logging, so each log entry stays
		/// on one line.
		/// </summary>
		private async Task ArchiveFileAsync(string sourcePath, string destinationPath, string originalFilePath)
		{
			try
			{
				if (this.client.CanProceed && this.client.HaveLicensedUnits)
				{
					CreateFileResult result = await this.DownloadFileAsync(sourcePath, destinationPath, originalFilePath);
					if (result.Result)
					{
						Interlocked.Increment(ref this.client.ArchiveStats.libraryItemsExportedCount);
						Interlocked.Increment(ref this.client.ArchiveStats.libraryFilesExportedCount);
						Interlocked.Add(ref this.client.ArchiveStats.archivedSizeKb, await this.item.Size);
						await this.LogActionAsync(1, "Done", "File archived successfully", destinationPath);
					}
					else
					{
						await this.LogActionAsync(-1, "Failed: File could not be archived", result.Remarks, destinationPath);
					}
				}
			}
			catch (Exception ex)
			{
				string err = ex.Message.Replace("\r\n", "").ToString();
				await this.LogActionAsync(-1, "Failed: File could not be archived", err, "");
				ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPItemArchive", "ArchiveLatestVersionAsync", new string[]
				{
					err
				});
			}
		}

		/// <summary>
		/// Returns Result true only when the output file could be created, no exception was thrown
		/// and one of the download paths succeeded. Failures also show in errorCount and
		/// CurrentState.
		/// </summary>
		private async Task<CreateFileResult> DownloadFileAsync(string sourcePath, string destinationPath, string originalPath)
		{
			bool result = false;
			string remarks = string.Empty;
			bool failed = false;
			try
			{
				using (FileStream outputFile = this.FileHandler.CreateFile(destinationPath))
				{
					SPClaimsContext context = this.item.Context;
					string serverRelativeUrl = await this.item.ServerRelativeUrl;
					// An older version is fetched from its own URL, sourcePath; only the latest
					// version is the item's own content, which the offline copy holds.
					bool latestVersion = sourcePath == new Uri(this.item.ContainingList.ParentWeb.Url).SanitizeUrl(serverRelativeUrl);
					// CurrentState is shared job-level state. Each download overwrites it, so it
					// reflects whichever download finished last.
					if (this.item.HasSupport(SPItemCache.FeatureSupported.OfflineAvailableFeatureSet))
					{
						bool flag = latestVersion && await this.item.CopyToAsync(outputFile);
						if (flag)
						{
							this.client.Handler.jobStatistics.ArchiveStatistics.CurrentState = State.Completed;
						}
						else if (this.DownloadFileUsingRpcLegacy(context, this.item.ContainingList.ParentWeb.Url, sourcePath, outputFile))
						{
							this.client.Handler.jobStatistics.ArchiveStatistics.CurrentState = State.Completed;
						}
						else
						{
							this.client.Handler.jobStatistics.ArchiveStatistics.CurrentState = State.faulted;
							Interlocked.Increment(ref this.client.ArchiveStats.errorCount);
							failed = true;
						}
					}
					else if (this.IsServerRenderedFile(originalPath) && this.client.ContentSource.Profile.AuthenticationMode != SPAuthenticationMode.OnlineJobTask)
					{
						if (this.DownloadFileUsingRpcLegacy(context, this.item.ContainingList.ParentWeb.Url, sourcePath, outputFile))
						{
							this.client.Handler.jobStatistics.ArchiveStatistics.CurrentState = State.Completed;
						}
						else
						{
							this.client.Handler.jobStatistics.ArchiveStatistics.CurrentState = State.faulted;
							Interlocked.Increment(ref this.client.ArchiveStats.errorCount);
							failed = true;
						}
					}
					else
					{
						// The item's server-relative URL and the requested sourcePath are both
						// passed. For an older version these differ.
						using (HttpResponseMessage httpResponseMessage = await context.DownloadFileContentAsync(serverRelativeUrl, sourcePath, HttpCompletionOption.ResponseHeadersRead, CancellationToken.None))
						{
							if (httpResponseMessage == null)
							{
								this.client.Handler.jobStatistics.ArchiveStatistics.CurrentState = State.faulted;
								Interlocked.Increment(ref this.client.ArchiveStats.errorCount);
								failed = true;
							}
							else if (httpResponseMessage.IsSuccessStatusCode)
							{
								await httpResponseMessage.Content.CopyToAsync(outputFile);
								await outputFile.FlushAsync();
								this.client.Handler.jobStatistics.ArchiveStatistics.CurrentState = State.Completed;
							}
							else if (this.DownloadFileUsingRpcLegacy(context, this.item.ContainingList.ParentWeb.Url, sourcePath, outputFile))
							{
								this.client.Handler.jobStatistics.ArchiveStatistics.CurrentState = State.Completed;
							}
							else
							{
								this.client.Handler.jobStatistics.ArchiveStatistics.CurrentState = State.faulted;
								Interlocked.Increment(ref this.client.ArchiveStats.errorCount);
								failed = true;
							}
						}
					}
					// Close runs before the result is set. Disposing again at the end of the using
					// block has no further effect on a closed stream.
					outputFile.Close();
					result = !failed;
					remarks = failed ? "File could not be downloaded" : string.Empty;
				}
			}
			catch (Exception ex)
			{
				// This path also covers CreateFile throwing, so a file that could not even be
				// created still counts as an error.
				Interlocked.Increment(ref this.client.ArchiveStats.errorCount);
				this.client.Handler.jobStatistics.ArchiveStatistics.CurrentState = State.faulted;
				result = false;
				remarks = ex.Message;
				ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPItemArchive", "DownloadFileAsync", new string[]
				{
					sourcePath,
					destinationPath,
					ex.Message
				});
			}
			return new CreateFileResult
			{
				Result = result,
				Remarks = remarks
			};
		}

		/// <summary>
		/// Writes the item's properties XML text to the given path unchanged. The StreamWriter uses
		/// its default UTF-8 encoding. A null stream from CreateFile is logged, not treated as an
		/// exception.
		/// </summary>
		private async Task CreateMetadataFileAsync(string metadatafilePath)
		{
			try
			{
				if (this.client.CanProceed && this.client.HaveLicensedUnits)
				{
					string txtMetadata = await this.item.ItemPropertiesXml;
					using (FileStream metadataFile = this.FileHandler.CreateFile(metadatafilePath))
					{
						if (metadataFile == null)
						{
							ErrorLogger.GetInstance().WriteError(this.item.ContainingList.ID, "SPItemArchive", "CreateMetadataFileAsync", new string[]
							{
								this.item.ID,
								metadatafilePath,
								"Unable to create metadata file"
							});
						}
						else
						{
							using (StreamWriter sw = new StreamWriter(metadataFile))
							{
								await sw.WriteAsync(txtMetadata);
								await sw.FlushAsync();
								sw.Close();
							}
						}
					}
				}
			}
			catch (Exception ex)
			{
				ErrorLogger.GetInstance().WriteError(this.item.ContainingList.ID, "SPItemArchive", "CreateMetadataFileAsync", new string[]
				{
					this.item.ID,
					metadatafilePath,
					ex.Message
				});
			}
		}

		/// <summary>
		/// Queries the per-version field values after WaitIfThrottled, then names the file by item
		/// kind. Folders get "&lt;name&gt;.folder.versions.metadata". Library files get
		/// "&lt;fileName&gt;.versions.metadata". Other list items get
		/// "&lt;paddedId&gt;.versions.metadata". No file is written when the collection is empty.
		/// </summary>
		private async Task WriteVersionMetadataAsync(string itemTargetFolderPath, string itemName)
		{
			try
			{
				if (this.client.CanProceed && this.client.HaveLicensedUnits)
				{
					SPClaimsContext.WaitIfThrottled();
					string fileName = string.Empty;
					FileMetadataCollection itemVersionProperties = await this.GetItemVersionPropertiesAsync();
					if (this.item.IsFolder)
					{
						fileName = itemName + ".folder.versions.metadata";
					}
					else if (this.item.ContainingList.BaseType == SPBaseType.DocumentLibrary)
					{
						fileName = itemName + ".versions.metadata";
					}
					else
					{
						fileName = string.Format("{0:00000000}", int.Parse(this.item.ID)) + ".versions.metadata";
					}
					string versionsfilePath = itemTargetFolderPath + "\\" + fileName;
					if (itemVersionProperties.MetadataCollection.Count > 0)
					{
						itemVersionProperties.Save(versionsfilePath);
					}
				}
			}
			catch (Exception ex)
			{
				ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPItemArchive", "WriteVersionMetadataAsync", new string[]
				{
					ex.Message,
					ex.StackTrace
				});
			}
		}

		/// <summary>
		/// Reads all versions of the item, with fields expanded, through M365Context. Each field of
		/// each version becomes one FileMetadata entry, tagged with that version's _UIVersionString
		/// and Modified, so 3 versions of 10 fields give 30 entries. Exceptions are logged, and
		/// whatever was collected so far is returned.
		/// </summary>
		private async Task<FileMetadataCollection> GetItemVersionPropertiesUsingOAuthAsync()
		{
			FileMetadataCollection result = new FileMetadataCollection();
			string siteId = await this.item.ContainingList.ParentWeb.SiteID;
			string itemPath = string.Format("v1.0/sites/{0}/lists/{1}/items/{2}/versions?expand=fields",
				siteId, this.item.ContainingList.ID, this.item.ID
				);
			try
			{
				string responseString = await this.client.M365Context.GetResponseStringAsync(itemPath, CancellationToken.None);
				if (!string.IsNullOrWhiteSpace(responseString))
				{
					dynamic parsedResponse = JObject.Parse(responseString);
					foreach (dynamic fieldVersion in (IEnumerable)parsedResponse["value"])
					{
						dynamic version = fieldVersion["fields"];
						// Enumerating the parsed fields object yields its properties, so
						// field.Name is the field's internal name.
						foreach (dynamic field in (IEnumerable)version)
						{
							FileMetadata fileMetadata = new FileMetadata();
							dynamic value = version[field.Name];
							fileMetadata.Name = field.Name;
							fileMetadata.Version = version._UIVersionString;
							fileMetadata.Modified = version.Modified;
							fileMetadata.Value = Convert.ToString(value);
							result.MetadataCollection.Add(fileMetadata);
						}
					}
				}
			}
			catch (Exception ex)
			{
				ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPItemArchive", itemPath, new string[]
				{
					"GetItemVersionPropertiesUsingOauthAsync",
					ex.Message
				});
			}
			return result;
		}

		/// <summary>
		/// Lists jobs query the lists web service field by field. Every other job type uses the
		/// REST path above. Any failure is logged, and a possibly partial collection is returned.
		/// </summary>
		private async Task<FileMetadataCollection> GetItemVersionPropertiesAsync()
		{
			FileMetadataCollection itemVersionProperties = new FileMetadataCollection();
			try
			{
				if (this.client.ContentSource.TypeOfArchive == ArchiveJobType.Lists)
				{
					using (Lists listsData = new Lists(this.client.Context))
					{
						listsData.Url = this.item.ContainingList.ParentWeb.Url + "/_vti_bin/lists.asmx";
						string listId = this.item.ContainingList.ID.ToString();
						XmlNode versions = await ListsHelper.GetVersionCollectionAsync(listsData, listId, this.item.ID, "_UIVersionString").ConfigureAwait(false);
						// FirstChild equals LastChild when the collection has one child or none.
						// In that case the item gets no version metadata.
						if (versions.FirstChild == versions.LastChild)
						{
							return itemVersionProperties;
						}
						IList<SPFieldCache> fieldCollection = await this.item.ContainingList.Fields;
						foreach (SPFieldCache field in fieldCollection)
						{
							try
							{
								XmlNode valueProperties;
								// The Modified field's history is the same collection already
								// fetched, so it is reused instead of queried again.
								if (field.InternalName == "Modified")
								{
									valueProperties = versions;
								}
								else
								{
									valueProperties = await ListsHelper.GetVersionCollectionAsync(listsData, listId, this.item.ID, field.InternalName).ConfigureAwait(false);
								}
								if (valueProperties != null)
								{
									// Walks every version row while index points into the field's
									// own rows. The field may have fewer rows, so index-- followed
									// by index++ keeps the pointer in place when a version row
									// does not match. For example, with versions v3, v2, v1 and
									// field rows for v3 and v1, v3 matches row 0, v2 gets an empty
									// value, and v1 matches row 1. This relies on both collections
									// being in the same order.
									int index = 0;
									int childCount = valueProperties.ChildNodes.Count;
									foreach (XmlElement versionProperty in versions.ChildNodes)
									{
										// Once the field rows run out, version is null,
										// IsMetadataFound returns false, and the entry gets an
										// empty value.
										XmlNode version = (childCount > index) ? valueProperties.ChildNodes[index] : null;
										try
										{
											if (versionProperty.HasAttribute("_UIVersionString"))
											{
												// A field row without Modified produces no entry,
												// and the pointer stays on that same row for the
												// next version.
												if (version != null && version.Attributes["Modified"] == null)
												{
													index--;
												}
												else
												{
													FileMetadata fileMetadata = this.CreateVersionMetadata(field, versionProperty);
													if (this.IsMetadataFound(versionProperty, version))
													{
														// The value is the attribute named by the field's
														// internal name. An absent attribute gives an empty
														// string.
														fileMetadata.Value = ((version == null) ? null : version.Attributes[field.InternalName]?.Value) ?? string.Empty;
													}
													else
													{
														index--;
													}
													itemVersionProperties.MetadataCollection.Add(fileMetadata);
												}
											}
										}
										catch (Exception ex)
										{
											ErrorLogger.GetInstance().WriteError(this.item.ContainingList.ID, "SPItemArchive", "GetItemVersionPropertiesAsync", new string[]
											{
												"resultMetadata enumeration",
												this.item.ContainingList.Title,
												this.item.ID,
												field.DisplayName,
												field.InternalName,
												ex.Message
											});
										}
										index++;
									}
								}
							}
							catch (Exception ex2)
							{
								ErrorLogger.GetInstance().WriteError(this.item.ContainingList.ID, "SPItemArchive", "GetItemVersionPropertiesAsync", new string[]
								{
									"Fields",
									this.item.ContainingList.Title,
									this.item.ID,
									field.DisplayName,
									field.InternalName,
									ex2.Message
								});
							}
						}
					}
				}
				else
				{
					itemVersionProperties = await this.GetItemVersionPropertiesUsingOAuthAsync();
				}
			}
			catch (Exception ex3)
			{
				ErrorLogger.GetInstance().WriteError(this.item.ContainingList.ID, "SPItemArchive", "GetItemVersionPropertiesAsync", new string[]
				{
					"Fields",
					this.item.ContainingList.Title,
					this.item.ID,
					ex3.Message
				});
			}
			return itemVersionProperties;
		}

		/// <summary>
		/// Builds an entry like the two-argument overload below, but also reads the value from the
		/// given field row. A null row or a missing attribute gives an empty Value.
		/// </summary>
		private FileMetadata CreateVersionMetadata(SPFieldCache field, XmlElement versionProperty, XmlNode value)
		{
			FileMetadata fileMetadata = new FileMetadata();
			try
			{
				fileMetadata.Name = field.InternalName;
				if (versionProperty.HasAttribute("Modified"))
				{
					fileMetadata.Modified = versionProperty.Attributes["Modified"]?.Value ?? string.Empty;
				}
				if (versionProperty.HasAttribute("_UIVersionString"))
				{
					fileMetadata.Version = versionProperty.Attributes["_UIVersionString"]?.Value ?? string.Empty;
				}
				fileMetadata.Value = ((value == null) ? null : value.Attributes[field.InternalName]?.Value) ?? string.Empty;
			}
			catch (Exception ex)
			{
				ErrorLogger.GetInstance().WriteError(this.ObjectId, "SPItemArchive", "WriteMetadataForSingleVersion", new[] { ex.Message });
			}
			return fileMetadata;
		}

		/// <summary>
		/// Copies the field name and the row's Modified and _UIVersionString. Value starts empty
		/// for the caller to fill.
		/// </summary>
		private FileMetadata CreateVersionMetadata(SPFieldCache field, XmlElement versionProperty)
		{
			FileMetadata fileMetadata = new FileMetadata();
			try
			{
				fileMetadata.Name = field.InternalName;
				if (versionProperty.HasAttribute("Modified"))
				{
					fileMetadata.Modified = versionProperty.Attributes["Modified"]?.Value ?? string.Empty;
				}
				if (versionProperty.HasAttribute("_UIVersionString"))
				{
					fileMetadata.Version = versionProperty.Attributes["_UIVersionString"]?.Value ?? string.Empty;
				}
				fileMetadata.Value = string.Empty;
			}
			catch (Exception ex)
			{
				ErrorLogger.GetInstance().WriteError(this.ObjectId, "SPItemArchive", "WriteMetadataForSingleVersion", new[] { ex.Message });
			}
			return fileMetadata;
		}

		/// <summary>
		/// A null node or a missing attribute parses an empty string, so the method returns false.
		/// Parsing uses the current culture.
		/// </summary>
		private bool TryGetAttributeDate(XmlNode oldNode, string attribute, out DateTime result)
		{
			XmlAttribute xmlAttribute = ((oldNode == null) ? null : oldNode.Attributes[attribute]);
			string value;
			if (xmlAttribute == null)
			{
				value = null;
			}
			else
			{
				value = xmlAttribute.Value;
			}
			if (value == null)
			{
				value = string.Empty;
			}
			return DateTime.TryParse(value, out result);
		}

		/// <summary>
		/// Returns true only when both nodes carry a Modified date that parses and the two dates
		/// are equal after TrimMilliseconds on each. A parse failure, a null node or an exception
		/// returns false.
		/// </summary>
		private bool IsMetadataFound(XmlElement node, XmlNode oldNode)
		{
			try
			{
				DateTime t = DateTime.MinValue;
				DateTime t2 = DateTime.MinValue;
				if (this.TryGetAttributeDate(node, "Modified", out t) && this.TryGetAttributeDate(oldNode, "Modified", out t2))
				{
					DateTime t3 = t.TrimMilliseconds();
					DateTime t4 = t2.TrimMilliseconds();
					return t3.Equals(t4);
				}
			}
			catch (Exception ex)
			{
				ErrorLogger.GetInstance().WriteError(this.ObjectId, "SPItemArchive", "IsMetadataFound", new string[]
				{
					ex.Message
				});
			}
			return false;
		}

		/// <summary>
		/// Returns the text after the last '#', so "12;#Value" gives "Value". With no '#',
		/// LastIndexOf returns -1 and the whole string is returned.
		/// </summary>
		public string GetTag(string value)
		{
			return value.Substring(value.LastIndexOf('#') + 1);
		}

		/// <summary>
		/// Wraps the sequence in an iterator, so callers receive a lazy IEnumerable rather than the
		/// underlying collection object.
		/// </summary>
		private static IEnumerable<T> Enumerate<T>(IEnumerable<T> items)
		{
			foreach (T obj in items)
			{
				yield return obj;
			}
		}

		/// <summary>
		/// A value wrapped in ";#" is split as a multi-value string. Anything else is split on ';'
		/// with empty parts dropped, so "a;b;;c" gives a, b and c.
		/// </summary>
		private string[] SplitValue(string value)
		{
			if (this.IsMultiValueString(value))
			{
				return this.SplitMultiValueString(value);
			}
			return value.Split(new char[] { ';' }, StringSplitOptions.RemoveEmptyEntries);
		}

		/// <summary>
		/// A bare ";#" also satisfies both tests.
		/// </summary>
		internal bool IsMultiValueString(string value)
		{
			return value.StartsWith(";#") && value.EndsWith(";#");
		}

		/// <summary>
		/// Splits on ";#" and joins back any piece that ends in ';', so a doubled ";;#" inside a
		/// value becomes a literal ";#". For example, ";#x;#y;#" gives x and y, and ";#a;;#b;#"
		/// gives the single value "a;#b". Blank pieces are dropped.
		/// </summary>
		internal string[] SplitMultiValueString(string content)
		{
			string text = string.Empty;
			List<string> list = new List<string>();
			StringBuilder stringBuilder = new StringBuilder();
			string[] array = content.Split(new string[]
			{
				";#"
			}, StringSplitOptions.None);
			foreach (string text2 in array)
			{
				try
				{
					if (text2.EndsWith(";"))
					{
						stringBuilder.AppendFormat("{0}#", text2);
					}
					else
					{
						stringBuilder.Append(text2);
						text = stringBuilder.ToString();
						if (!string.IsNullOrWhiteSpace(text))
						{
							list.Add(text);
						}
						stringBuilder.Clear();
					}
				}
				catch (Exception ex)
				{
					ErrorLogger.GetInstance().WriteError(this.ObjectId, "SPItemArchive", "SplitComplexStringLiteral", new string[]
					{
						content,
						ex.Message
					});
				}
			}
			// Flushes a value still pending when the last piece ended in ';'.
			text = stringBuilder.ToString();
			if (!string.IsNullOrWhiteSpace(text))
			{
				list.Add(text);
			}
			return list.ToArray();
		}

		/// <summary>
		/// Tries the web's locale, then the current culture. Both attempts assume UTC and adjust to
		/// UTC. The invariant-culture fallback applies neither style, and Parse throws when nothing
		/// fits; that is caught and returns false with MinValue. A null or empty value returns
		/// false without parsing. LocaleId.Result blocks until the locale is available.
		/// </summary>
		internal bool TryParseLocalizedDate(string value, out DateTime parsedDate)
		{
			try
			{
				if (!string.IsNullOrEmpty(value))
				{
					CultureInfo cultureInfo = new CultureInfo(this.client.Context.Web.LocaleId.Result, false);
					if (!DateTime.TryParse(value, cultureInfo, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal, out parsedDate)
						&& !DateTime.TryParse(value, CultureInfo.CurrentCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal, out parsedDate))
					{
						parsedDate = DateTime.Parse(value, CultureInfo.InvariantCulture);
						if (parsedDate == DateTime.MinValue)
						{
							parsedDate = Convert.ToDateTime(value, CultureInfo.InvariantCulture);
						}
					}
					return true;
				}
				parsedDate = DateTime.MinValue;
				return false;
			}
			catch (Exception ex)
			{
				parsedDate = DateTime.MinValue;
				ErrorLogger.GetInstance().WriteError(this.ObjectId, "SPItemArchive", "TryParse", new string[]
				{
					value,
					ex.Message
				});
				return false;
			}
		}

		/// <summary>
		/// Matches the name's end against each configured extension, ignoring case. An empty list
		/// matches nothing, while an empty entry matches every name.
		/// </summary>
		private bool IsServerRenderedFile(string sourceUrl)
		{
			return this.serverRenderingFileExtensions.Any((string c) => sourceUrl.EndsWith(c, StringComparison.InvariantCultureIgnoreCase));
		}

		/// <summary>
		/// Creates the folder's directory under its parent's mirrored path and counts it as a
		/// library or list folder. Its metadata files go beside that directory, not inside it. For
		/// example, folder "/sites/a/Docs/A/B" in list "/sites/a/Docs" gives directory Root\A\B and
		/// metadata file Root\A\B.folder.metadata.
		/// </summary>
		public async Task ArchiveFolderAsync()
		{
			string rootFolderPath = this.listFolderPath;
			try
			{
				if (!this.client.CanProceed || !this.client.HaveLicensedUnits)
				{
					return;
				}
				SPFolderCache folder = await this.item.GetFolderCacheAsync();
				this.client.ArchiveStats.statusMessage = "Archiving '" + folder.Name + "'...";
				string folderName = folder.Name;
				string serverRelativeUrl = folder.ServerRelativeUrl;
				string contentSource = await this.item.ContainingList.ServerRelativeUrl;
				string folderPath = string.Empty;
				string text = serverRelativeUrl.Substring(contentSource.Length).Trim(new char[] { '/' });
				if (text.Contains("/"))
				{
					folderPath = text.Substring(0, text.LastIndexOf("/"));
					folderPath = folderPath.Replace("/", "\\");
				}
				string itemTargetFolderPath;
				if (!string.IsNullOrWhiteSpace(folderPath))
				{
					itemTargetFolderPath = this.listFolderPath + "\\" + folderPath;
				}
				else
				{
					itemTargetFolderPath = this.listFolderPath ?? "";
				}
				string statusFolderPath = itemTargetFolderPath + "\\" + folderName;
				this.FileHandler.CreateDirectoryIfNotExists(statusFolderPath);
				await this.LogActionAsync(1, "Done", "Folder archived successfully", statusFolderPath);
				if (this.item.ContainingList.BaseType == SPBaseType.DocumentLibrary)
				{
					Interlocked.Increment(ref this.client.ArchiveStats.libraryItemsExportedCount);
					Interlocked.Increment(ref this.client.ArchiveStats.libraryFoldersExportedCount);
				}
				else
				{
					Interlocked.Increment(ref this.client.ArchiveStats.listItemsExportedCount);
					Interlocked.Increment(ref this.client.ArchiveStats.listFoldersExportedCount);
				}
				string metadatafilePath = Path.Combine(itemTargetFolderPath, folderName + ".folder.metadata");
				await this.CreateMetadataFileAsync(metadatafilePath);
				await this.WriteVersionMetadataAsync(itemTargetFolderPath, folderName).ConfigureAwait(false);
			}
			catch (Exception ex)
			{
				await this.LogActionAsync(-1, "Failed", "Folder could not be archived", "");
				ErrorLogger.GetInstance().WriteError(this.ObjectId, "SPItemArchive", "ArchiveFolderAsync", new string[]
				{
					rootFolderPath ?? string.Empty,
					ex.Message
				});
			}
		}

		/// <summary>
		/// Writes one ItemRecord through the owning list archive's log writer. For folders the URL
		/// comes from the folder cache. The URL is made absolute against the web URL. Nothing is
		/// written once the job can no longer proceed.
		/// </summary>
		private async Task LogActionAsync(int actionResult, string status, string remarks, string itemTargetFolderPath)
		{
			if (!this.client.CanProceed || !this.client.HaveLicensedUnits)
			{
				return;
			}
			string itemUrl = await this.item.ServerRelativeUrl;
			if (this.item.IsFolder)
			{
				itemUrl = (await this.item.GetFolderCacheAsync()).ServerRelativeUrl;
			}
			itemUrl = new Uri(this.item.ContainingList.ParentWeb.Url).SanitizeUrl(itemUrl);
			ItemRecord record = new ItemRecord
			{
				ID = this.item.ID,
				RelativeUrl = itemUrl,
				TargetUrl = itemTargetFolderPath,
				Modified = this.item.Modified,
				Size = await this.item.Size,
				UIVersionString = this.item.UIVersionString,
				Remarks = remarks,
				ActionResult = actionResult,
				Status = status
			};
			await this.listArchive.LogWriterService.ExecuteAsync(record);
		}

		/// <summary>
		/// Like LogActionAsync, but the record takes the version's own URL, size and version
		/// string. The URL is left as the version reports it, not made absolute.
		/// </summary>
		private async Task LogVersionActionAsync(SPItemVersionCache version, int actionResult, string status, string remarks, string itemTargetFolderPath)
		{
			if (!this.client.CanProceed || !this.client.HaveLicensedUnits)
			{
				return;
			}
			string itemUrl = await this.item.ServerRelativeUrl;
			if (this.item.IsFolder)
			{
				itemUrl = (await this.item.GetFolderCacheAsync()).ServerRelativeUrl;
			}
			itemUrl = version.VersionUrl;
			ItemRecord record = new ItemRecord
			{
				ID = this.item.ID,
				RelativeUrl = itemUrl,
				TargetUrl = itemTargetFolderPath,
				Modified = this.item.Modified,
				Size = version.Size,
				UIVersionString = version.VersionString,
				Remarks = remarks,
				ActionResult = actionResult,
				Status = status
			};
			await this.listArchive.LogWriterService.ExecuteAsync(record);
		}

		/// <summary>
		/// Reports whether the wrapped item is a folder, as ArchiveItemAsync uses to pick its path.
		/// </summary>
		public bool IsFolder
		{
			get
			{
				return this.item.IsFolder;
			}
		}

		/// <summary>
		/// Source of every URL, ID, version and property read in this class.
		/// </summary>
		private SPItemCache item;

		/// <summary>
		/// Root local folder for the list. Every target path is built beneath it with backslash
		/// separators.
		/// </summary>
		private string listFolderPath;

		/// <summary>
		/// Shared job client that supplies the proceed and licence checks, the connection contexts
		/// and the counters updated with Interlocked.
		/// </summary>
		private ArchiveClient client;

		/// <summary>
		/// Owning list archive, whose LogWriterService receives every record from both logging
		/// methods.
		/// </summary>
		private SPListArchive listArchive;

		/// <summary>
		/// Extensions that send a file to the RPC route, as tested by IsServerRenderedFile.
		/// </summary>
		private readonly List<string> serverRenderingFileExtensions;

		internal string defaultValue = string.Empty;

		/// <summary>
		/// Result reports whether the output file was downloaded and written without throwing.
		/// Remarks carries the reason when it was not.
		/// </summary>
		private struct CreateFileResult
		{
			internal bool Result { get; set; }

			internal string Remarks { get; set; }
		}

		public enum FileType
		{
			/// <summary>
			/// Scope values for a download: 0 for the latest version only, 1 for all versions.
			/// </summary>
			LatestVersion = 0,
			AllVersions = 1
		}
	}
}
