/*
 * Resolves a restored item's stored field value into a value for the restore target, mostly user
 * fields, mapping users through the item's domain lookup. The outer class picks one of two nested
 * strategies at construction by comparing the item's list and web GUIDs. It exposes Metadata and
 * UserId, and each read starts a fresh async call on that strategy. The base strategy copies the
 * outer fields once in its constructor, so those fields must be set before the strategy is
 * created. Failures inside lookups are logged and give a fallback value instead of an exception.
 */
using System;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Diagnostics2;
using Pelvera.SharePoint.Core;

namespace ContentTypeRestore
{
    internal class RestoreFieldValueResolver
    {
        /// <summary>
        /// Chosen once per instance: the in-place strategy when ListGuid equals WebGuid, otherwise
        /// the out-of-place one.
        /// </summary>
        private readonly ValueResolverBase resolver;
        private string key;
        private Core.Restore.SPItemRestore restoreItem;
        private SPFieldCache targetField;
        private bool isLatestVersion;

        /// <summary>
        /// Assigns every field before building the strategy, because the strategy snapshots them in
        /// its own constructor; building it first would leave it with null and false values.
        /// </summary>
        public RestoreFieldValueResolver(string key, SPFieldCache targetField, Core.Restore.SPItemRestore spItem, bool isLatestVersion)
        {
            this.key = key;
            restoreItem = spItem;
            this.targetField = targetField;
            this.isLatestVersion = isLatestVersion;

            if (spItem.ListGuid == spItem.WebGuid)
                resolver = new InPlaceMetadataResolver(this);
            else
                resolver = new OutOfPlaceUserResolver(this);
        }

        /// <summary>
        /// Leaves targetField null and isLatestVersion false, so GetFieldName never adds the "Id"
        /// suffix for strategies built here; UserId reads neither field.
        /// </summary>
        public RestoreFieldValueResolver(string key, Core.Restore.SPItemRestore spItem)
        {
            this.key = key;
            restoreItem = spItem;

            if (spItem.ListGuid == spItem.WebGuid)
                resolver = new InPlaceMetadataResolver(this);
            else
                resolver = new OutOfPlaceUserResolver(this);
        }

        /// <summary>
        /// Not cached: each read of Metadata or UserId runs a new lookup.
        /// </summary>
        public Task<string> Metadata => resolver.GetMetadataValueAsync();

        public Task<string> UserId => resolver.GetUserIdAsync();

        private abstract class ValueResolverBase
        {
            protected readonly RestoreFieldValueResolver owner;
            protected readonly string fieldName;
            protected readonly Core.Restore.SPItemRestore restoreItem;
            protected readonly SPFieldCache targetField;
            protected readonly bool isLatestVersion;

            internal abstract Task<string> GetMetadataValueAsync();

            /// <summary>
            /// Copies the owner's fields at construction; the strategy reads these copies from then
            /// on.
            /// </summary>
            protected ValueResolverBase(RestoreFieldValueResolver c)
            {
                owner = c;
                fieldName = c.key;
                restoreItem = c.restoreItem;
                targetField = c.targetField;
                isLatestVersion = owner.isLatestVersion;
            }

            /// <summary>
            /// To get the user id
            /// </summary>
            protected internal virtual async Task<string> GetUserIdAsync()
            {
                // Holds the raw stored value, which is returned unchanged if the lookup below
                // fails.
                string result = restoreItem.FieldNameMap[fieldName];
                try
                {
                    // Keeps the text before the first '#' and drops trailing ';', so "7;#User"
                    // becomes "7;" and then "7".
                    string userValue = result.Split('#')[0].TrimEnd(';');
                    var spUser = await restoreItem.QueryMappedDomainAsync(restoreItem.FileInfoCache.ContainingList, userValue);
                    result = spUser.UserId.ToString();
                }
                catch (Exception e)
                {
                    ErrorLogger.Instance().WriteError(Guid.Empty, "SPUserLiteral", "RestoreHandlerBase", "GetUserId", e.Message);
                }
                return result;
            }

            /// <summary>
            /// Only under REST and for the latest version does the map key gain an "Id" suffix, so
            /// "Author" becomes "AuthorId"; otherwise the name is used as given.
            /// </summary>
            protected internal virtual string GetFieldName(bool isRestServerProtocol)
            {
                var name = fieldName;
                if (isRestServerProtocol && isLatestVersion)
                {
                    name = fieldName + "Id";
                }
                return name;
            }

            protected internal virtual string GetUserName(string userName)
            {
                // A claims-style name keeps only the part after the last '|'; a name with no '|'
                // is returned as is.
                if (userName.Contains("|"))
                    return userName.Split('|').Last();
                return userName;
            }

            /// <summary>
            /// Appends "id;#name" for the looked-up user and puts ";#" in front when userValue
            /// already has content. Starting empty with user 12 named "prefix|account" gives
            /// "12;#account", and a second user 15 named "x" then gives "12;#account;#15;#x". On an
            /// exception, such as a null result, userValue comes back unchanged.
            /// </summary>
            protected internal virtual string GetUserValue(string userValue, SPUserQueryResult userResult)
            {
                var separator = ";#";
                try
                {
                    var name = GetUserName(userResult.Name);
                    if (string.IsNullOrEmpty(userValue))
                        userValue = userResult.UserId + separator + name;
                    else
                        userValue = userValue + separator + userResult.UserId + separator + name;
                }
                catch (Exception e)
                {
                    ErrorLogger.Instance().WriteError(Guid.Empty, "SPUserLiteral", "RestoreHandlerBase", "GetUserValue", e.Message);
                }
                return userValue;
            }

            /// <summary>
            /// Splits on ";" and keeps empty entries, so "1;#A;#2;#B" yields "1", "#A", "#2", "#B",
            /// with each '#' staying on the part that follows it.
            /// </summary>
            protected internal virtual string[] SplitValue(string value)
            {
                return value.Split(new[] { ";" }, StringSplitOptions.None);
            }
        }

        private sealed class InPlaceMetadataResolver : ValueResolverBase
        {
            internal InPlaceMetadataResolver(RestoreFieldValueResolver c) : base(c) { }

            /// <summary>
            /// Returns the raw map value under the protocol-dependent field name with no user
            /// mapping; on failure it logs and returns an empty string.
            /// </summary>
            internal override async Task<string> GetMetadataValueAsync()
            {
                var listMetadata = restoreItem.FileInfoCache.ContainingList.ListMetadata;
                var result = string.Empty;
                var name = string.Empty;

                try
                {
                    if (listMetadata.ServerProtocolName == "Rest")
                        name = GetFieldName(true);
                    else
                        name = GetFieldName(false);

                    result = restoreItem.FieldNameMap[name];
                }
                catch (Exception e)
                {
                    ErrorLogger.Instance().WriteError(Guid.Empty, "SPUserLiteral", "InPlaceRestoreHandler", "GetMetadataValue", e.Message);
                }
                return result;
            }
        }

        private sealed class OutOfPlaceUserResolver : ValueResolverBase
        {
            internal OutOfPlaceUserResolver(RestoreFieldValueResolver c) : base(c) { }

            /// <summary>
            /// Maps stored user values to target user IDs for REST or SOAP lists; any other
            /// protocol name, or a failure, returns an empty string. Unlike the in-place path it
            /// returns the mapped value, not the raw map entry.
            /// </summary>
            internal override async Task<string> GetMetadataValueAsync()
            {
                var listMetadata = restoreItem.FileInfoCache.ContainingList.ListMetadata;
                var result = string.Empty;
                var name = string.Empty;
                var value = string.Empty;
                try
                {
                    if (listMetadata.ServerProtocolName == "Rest")
                    {
                        name = GetFieldName(true);
                        result = restoreItem.FieldNameMap[name];
                        // Multi-user fields build an "id;#name;#id;#name" string from each mapped
                        // user; single-user fields return only the mapped ID.
                        if (targetField.FieldType == "UserMulti")
                        {
                            string[] userValues = SplitValue(restoreItem.FieldNameMap[name]);
                            var maxCount = 0;

                            // For the latest version, each split part is looked up exactly as it
                            // is.
                            if (isLatestVersion)
                            {
                                foreach (var item in userValues)
                                {
                                    var spUser = await restoreItem.QueryMappedDomainAsync(restoreItem.FileInfoCache.ContainingList, item);
                                    value = GetUserValue(value, spUser);
                                }
                            }
                            else
                            {
                                // For older versions only even positions are read: in "1;#A;#2;#B"
                                // indices 0 and 2 give "1" and "#2", which trims to "2", and the
                                // name parts between them are skipped.
                                foreach (var item in userValues)
                                {
                                    // jump a ";#" - in separated values
                                    if (maxCount == userValues.Count())
                                        break;
                                    var spUser = await restoreItem.QueryMappedDomainAsync(restoreItem.FileInfoCache.ContainingList, userValues[maxCount].TrimStart('#'));
                                    value = GetUserValue(value, spUser);
                                    // Advances two positions per pass to step over the name part;
                                    // with four parts the third pass sees 4 and breaks.
                                    Interlocked.Add(ref maxCount, 2);
                                }
                            }
                            userValues = null;
                        }
                        else
                        {
                            // Only the text before the first ';' is looked up, so "5;#Name" gives
                            // "5"; the result is the mapped user's ID as a string.
                            result = SplitValue(restoreItem.FieldNameMap[name])[0];
                            var spUser = await restoreItem.QueryMappedDomainAsync(restoreItem.FileInfoCache.ContainingList, result);
                            value = "" + spUser.UserId;
                        }
                    }
                    else if (listMetadata.ServerProtocolName == "Soap")
                    {
                        // SOAP never uses the "Id" suffix, and its multi-user case always reads
                        // alternate positions, whatever the version.
                        name = GetFieldName(false);
                        if (targetField.FieldType == "UserMulti")
                        {
                            string[] userValues = SplitValue(restoreItem.FieldNameMap[name]);
                            var maxCount = 0;
                            foreach (var item in userValues)
                            {
                                if (maxCount == userValues.Count())
                                    break;
                                var spUser = await restoreItem.QueryMappedDomainAsync(restoreItem.FileInfoCache.ContainingList, userValues[maxCount].TrimStart('#'));
                                value = GetUserValue(value, spUser);
                                Interlocked.Add(ref maxCount, 2);
                            }
                            userValues = null;
                        }
                        else
                        {
                            result = SplitValue(restoreItem.FieldNameMap[name])[0];
                            var spUser = await restoreItem.QueryMappedDomainAsync(restoreItem.FileInfoCache.ContainingList, result);
                            value = "" + spUser.UserId;
                        }
                    }
                }
                catch (Exception e)
                {
                    ErrorLogger.Instance().WriteError(Guid.Empty, "SPUserLiteral", "OutOfPlaceRestoreHandler", "GetMetadataValue", e.Message);
                }
                return value;
            }
        }

        /// <summary>
        /// Splits on ";" and keeps empty entries, the same split as SplitValue, without needing a
        /// resolver instance.
        /// </summary>
        public static class SplitHelper
        {
            internal static string[] SplitBySemicolon(string c)
            {
                return c.Split(new string[1] { ";" }, StringSplitOptions.None);
            }
        }
    }
}
