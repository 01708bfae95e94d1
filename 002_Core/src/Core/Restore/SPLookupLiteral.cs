/*
 * Maps a lookup field value on an item being restored to the ID of the matching item in the
 * restore target. The constructor picks one of two strategies, and every read of Metadata runs
 * that strategy again. The in-place strategy returns the stored field value unchanged. The
 * out-of-place strategy first finds the archived lookup list. For each source ID it then walks
 * that list's archived files, takes the file name of the match, and looks up the item with that
 * name in the list at the same relative path under the target web. Multi-value results are joined
 * in ";#ID;#" form, and most failures are logged and returned as "0" or an empty string.
 */
using Diagnostics2;
using Pelvera.SharePoint.Core;
using Core.Archive;
using Core.Archive.Models;
using Core.FileSystem;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace Core.Restore
{
	public class SPLookupLiteral
	{
		private readonly LookupValueStrategy strategy;

		private string key;

		private SPItemRestore spItem;

		private SPFieldCache targetField;

		private bool isLatestVersion;

		/// <summary>
		/// Nothing is cached, so each read of this property repeats the whole lookup, including any
		/// traversal.
		/// </summary>
		public Task<string> Metadata => strategy.GetMetadataValueAsync();

		public SPLookupLiteral(string key, SPItemRestore spItem, SPFieldCache targetField, bool isLatestVersion)
		{
			this.key = key;
			this.spItem = spItem;
			this.targetField = targetField;
			this.isLatestVersion = isLatestVersion;
			// Only an item whose ListGuid equals its WebGuid takes the in-place path; any other
			// pair is resolved out of place.
			if (spItem.ListGuid == spItem.WebGuid)
			{
				strategy = new InPlaceLookupStrategy(this);
			}
			else
			{
				strategy = new OutOfPlaceLookupStrategy(this);
			}
		}

		private abstract class LookupValueStrategy
		{
			protected readonly SPLookupLiteral owner;

			protected readonly string fieldName;

			protected readonly SPItemRestore spItem;

			protected readonly SPFieldCache fieldCache;

			protected readonly bool isLatestVersion;

			internal abstract Task<string> GetMetadataValueAsync();

			/// <summary>
			/// The strategies copy the owner's settings once, at construction.
			/// </summary>
			protected LookupValueStrategy(SPLookupLiteral c)
			{
				owner = c;
				fieldName = c.key;
				spItem = c.spItem;
				fieldCache = c.targetField;
				isLatestVersion = c.isLatestVersion;
			}

			/// <summary>
			/// For example, key "Product" becomes "ProductId" only when both REST and latest
			/// version hold; every other case keeps "Product".
			/// </summary>
			internal protected virtual string GetFieldName(bool isRestServerProtocol)
			{
				if (isRestServerProtocol && isLatestVersion)
				{
					return fieldName + "Id";
				}
				return fieldName;
			}

			internal protected virtual string[] SplitValue(string value)
			{
				return value.Split(';');
			}

			/// <summary>
			/// Example: starting from empty, adding "5" gives ";#5;#", and then adding "7" gives
			/// ";#5;#;#7;#".
			/// </summary>
			internal protected virtual string GetValue(string value, string lookupId)
			{
				string text = ";#";
				if (string.IsNullOrEmpty(value))
				{
					value = text + lookupId + text;
				}
				else
				{
					value = value + text + lookupId + text;
				}
				return value;
			}
		}

		private sealed class InPlaceLookupStrategy : LookupValueStrategy
		{
			internal InPlaceLookupStrategy(SPLookupLiteral c)
				: base(c)
			{
			}

			internal override Task<string> GetMetadataValueAsync()
			{
				try
				{
					ListMetadataSettings listMetadata = spItem.FileInfoCache.ContainingList.ListMetadata;
					string empty2 = string.Empty;
					// A key missing from FieldNameMap throws here and is caught, so the caller
					// gets "0" rather than an exception.
					empty2 = ((!(listMetadata.ServerProtocolName == "Rest")) ? GetFieldName(isRestServerProtocol: false) : GetFieldName(isRestServerProtocol: true));
					return Task.FromResult(spItem.FieldNameMap[empty2]);
				}
				catch (Exception ex)
				{
					ErrorLogger.Instance().WriteError(Guid.Empty, "SPLookupLiteral", "InPlaceRestoreHandler", "GetMetadataValue", ex.Message);
				}
				return Task.FromResult("0");
			}
		}

		private sealed class OutOfPlaceLookupStrategy : LookupValueStrategy
		{
			internal OutOfPlaceLookupStrategy(SPLookupLiteral c)
				: base(c)
			{
			}

			internal override async Task<string> GetMetadataValueAsync()
			{
				ListMetadataSettings listMetadata = spItem.FileInfoCache.ContainingList.ListMetadata;
				// Failures from here to the protocol branch are outside any try and fault the
				// returned task. Examples are no archived field with this name (archiveFieldCache
				// is null) or a LookupList that is not a GUID.
				ArchiveFieldCache archiveFieldCache = (await spItem.FileInfoCache.ContainingList.Fields).FirstOrDefault((ArchiveFieldCache c) => string.Equals(c.InternalName, fieldName, StringComparison.InvariantCultureIgnoreCase));
				Guid archiveLookupId = new Guid(archiveFieldCache.LookupList);
				List<ArchiveListCache> source = await archiveFieldCache.ParentList.ParentWeb.AllLists;
				ArchiveListCache lookupList = source.Where((ArchiveListCache c) => c.ID == archiveLookupId).FirstOrDefault();
				FileSystemTraversor traversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.ArchiveFolderTraversal);
				if (listMetadata.ServerProtocolName == "Rest")
				{
					try
					{
						string text2 = string.Empty;
						string restFieldName = GetFieldName(isRestServerProtocol: true);
						string empty = string.Empty;
						text2 = spItem.FieldNameMap[restFieldName];
						if (fieldCache.FieldType == "LookupMulti")
						{
							int num = 0;
							string[] array = SplitValue(text2);
							string[] array2;
							// For the latest version, every ';'-separated part is treated as an ID
							// and looked up as it stands.
							if (isLatestVersion)
							{
								array2 = array;
								for (int i = 0; i < array2.Length; i++)
								{
									string lookupId = array2[i];
									string value = await TraverseUsingRESTAsync(traversor, lookupList, lookupId);
									empty = GetValue(empty, value);
								}
							}
							else
							{
								// For example, "3;#Alpha;#5;#Beta" splits into "3", "#Alpha", "#5"
								// and "#Beta", so the IDs 3 and 5 are looked up.
								array2 = array;
								for (int i = 0; i < array2.Length; i++)
								{
									if (num < array.Count())
									{
										string productLookupId = array[num].TrimStart('#');
										string value2 = await TraverseUsingRESTAsync(traversor, lookupList, productLookupId);
										empty = GetValue(empty, value2);
										// The counter steps by two while the loop index steps by
										// one, so only the IDs at even positions are passed to the
										// traversal, with the leading '#' trimmed; display text
										// is skipped.
										Interlocked.Add(ref num, 2);
									}
								}
							}
							return empty;
						}
						// A single lookup keeps only the first part, so "3;#Alpha" resolves the ID
						// "3".
						text2 = SplitValue(text2)[0];
						return await TraverseUsingRESTAsync(traversor, lookupList, text2);
					}
					catch (Exception ex2)
					{
						// After logging, control falls through to the empty-string return at the
						// end.
						ErrorLogger.Instance().WriteError(Guid.Empty, "SPLookupLiteral", "OutOfPlaceRestoreHandler", "GetMetadataValue-Rest", ex2.Message);
					}
				}
				else if (listMetadata.ServerProtocolName == "Soap")
				{
					try
					{
						string soapFieldName = fieldName;
						// The SOAP path always uses the plain field name and the paired ID and
						// text layout, whatever the version.
						if (fieldCache.FieldType == "LookupMulti")
						{
							string[] array2 = SplitValue(spItem.FieldNameMap[soapFieldName]);
							int num = 0;
							string empty = string.Empty;
							for (int i = 0; i < array2.Length; i++)
							{
								if (num != array2.Count())
								{
									string value3 = await TraverseUsingSOAPAsync(traversor, lookupList, array2[num].TrimStart('#'));
									empty = GetValue(empty, value3);
									Interlocked.Add(ref num, 2);
								}
							}
							return empty;
						}
						string text5 = SplitValue(spItem.FieldNameMap[soapFieldName])[0];
						return await TraverseUsingSOAPAsync(traversor, lookupList, text5);
					}
					catch (Exception ex3)
					{
						ErrorLogger.Instance().WriteError(Guid.Empty, "SPLookupLiteral", "OutOfPlaceRestoreHandler", ex3.Message);
					}
				}
				// This point is reached for a protocol other than Rest or Soap, or after an error
				// in either branch was caught and logged.
				return string.Empty;
			}

			private async Task<string> TraverseUsingSOAPAsync(FileSystemTraversor traversor, ArchiveListCache lookupList, string metaValue)
			{
				string fileName = string.Empty;
				try
				{
					// The callback stops the walk at the first file whose "ID" property matches
					// case-insensitively, and the closure captures its "FileLeafRef" into
					// fileName.
					await traversor.TraverseAsync(lookupList, FileSystemTraversalOption.Files, async delegate(FileSystemInfoCache source, string path, NameLiteral nameLiteral)
					{
						string metaId = string.Empty;
						Dictionary<string, string> properties = await source.Properties;
						properties.TryGetValue("ID", out metaId);
						if (string.Equals(metaId, metaValue, StringComparison.InvariantCultureIgnoreCase))
						{
							properties.TryGetValue("FileLeafRef", out fileName);
							return FileSystemTraversalCallbackResult.Break;
						}
						return FileSystemTraversalCallbackResult.Continue;
					}, "*.*");
					// For example, "12;#Report.docx" yields "Report.docx". If no file matched,
					// fileName is empty, so the indexing throws and is logged, and the empty name
					// is passed on.
					fileName = fileName.Split('#')[1];
				}
				catch (Exception ex)
				{
					ErrorLogger.Instance().WriteError(Guid.Empty, "SPLookupLiteral", "TraverseUsingSOAPAsync", ex.Message);
				}
				// The item lookup runs even after a failed traversal, and then ends in its own "0"
				// fallback.
				return await GetItemIdAsync(lookupList, fileName);
			}

			private async Task<string> TraverseUsingRESTAsync(FileSystemTraversor traversor, ArchiveListCache lookupList, string metaValue)
			{
				string fileName = string.Empty;
				try
				{
					// Unlike the SOAP variant, this keeps the "FileLeafRef" value whole.
					await traversor.TraverseAsync(lookupList, FileSystemTraversalOption.Files, async delegate(FileSystemInfoCache source, string path, NameLiteral nameLiteral)
					{
						string metaId = string.Empty;
						Dictionary<string, string> properties = await source.Properties;
						properties.TryGetValue("ID", out metaId);
						if (string.Equals(metaId, metaValue, StringComparison.InvariantCultureIgnoreCase))
						{
							properties.TryGetValue("FileLeafRef", out fileName);
							return FileSystemTraversalCallbackResult.Break;
						}
						return FileSystemTraversalCallbackResult.Continue;
					}, "*.*");
				}
				catch (Exception ex)
				{
					ErrorLogger.Instance().WriteError(Guid.Empty, "SPLookupLiteral", "TraverseUsingRESTAsync", ex.Message);
				}
				return await GetItemIdAsync(lookupList, fileName);
			}

			internal async Task<string> GetItemIdAsync(ArchiveListCache lookupList, string fileName)
			{
				try
				{
					string empty2 = string.Empty;
					await spItem.TargetList.ServerRelativeUrl;
					// The list's URL name in its web, which can differ from its title (a generic list
					// lies under "Lists/").
					string title = (await lookupList.ServerRelativeUrl).Substring(lookupList.ParentWeb.ServerRelativeUrl.Length).Trim('/');
					string webServerRelativeUrl = ((!string.IsNullOrEmpty(spItem.RestoreUrl)) ? (spItem.TargetList.ParentWeb.Url.TrimEnd('/') + "/" + spItem.RestoreUrl.TrimEnd('/') + "/" + title) : (spItem.TargetList.ParentWeb.Url.TrimEnd('/') + "/" + title));
					SPListCache list = await spItem.TargetList.ParentWeb.GetListByUrlAsync(new Uri(webServerRelativeUrl));
					empty2 = await list.AbsoluteUrl;
					empty2 += $"/{fileName}";
					// The file name is appended to the target list's absolute URL, and the ID of
					// the item at that URL becomes the new lookup ID.
					return (await list.GetItemByUrlAsync(new Uri(empty2))).ID;
				}
				catch (Exception ex)
				{
					ErrorLogger.Instance().WriteError(Guid.Empty, "SPLookupLiteral", "GetItemIdAsync", fileName, ex.Message);
				}
				// Any failure, including an unknown list or file, yields "0", which multi-value
				// callers still append as an entry.
				return "0";
			}
		}
	}
}
