/*
 * Restores one archived file into a SharePoint document library by uploading its content, writing
 * its archived metadata onto the new list item, restoring its approval state and then its item
 * permissions. CheckIfFileIsLocked drives the work. BeginRestoreAsync first collects field kinds
 * from the target list and deletes any file already at the target URL. Each archived version in
 * FileVersions is then uploaded before the current file, through RestoreFile2013Async when the
 * target context version is above 2 and through RestoreFileSP2010Async otherwise. Both upload
 * methods load the archived values into the shared FieldNameMap, strip file-system keys from it,
 * and walk it key by key, choosing a write per target field from PendingFieldNames, FieldDateKinds
 * and the field type. Around each upload the library's force-checkout, versioning, minor-version
 * and moderation settings are read, changed where needed and written back, including in the
 * failure paths once they were read.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.IO;
using System.Net;
using System.Security;
using System.Text;
using Microsoft.SharePoint.Client;
using Core.Archive;
using Core.Archive.Models;
using Core.FileSystem;
using System.Linq;
using System.Globalization;
using Pelvera.SharePoint.Core;
using Diagnostics2;
using ContentTypeRestore;

namespace Core.Restore
{
    public sealed partial class SPFileRestore : SPItemRestore
    {
        #region Private Fields
        /// <summary>
        /// Version threshold used twice: CheckIfFileIsLocked sends targets whose version cast to
        /// int is above 2 through RestoreFile2013Async and the rest through RestoreFileSP2010Async,
        /// and RestoreFileSP2010Async checks it again before its exception-handling-scope update of
        /// author, editor and dates.
        /// </summary>
        private const int SharePoint2010Version = 2;
        private readonly FileSystemHandler fileSystemHandler;
        #endregion

        #region SPFileRestore
        /// <summary>
        /// Builds a restore for one archived file. relativeUrl is a folder path inside the target
        /// list: when it is null or empty the file goes to the list root, otherwise it is placed
        /// between the list URL and the file name when the target URL is built.
        /// </summary>
        public SPFileRestore(RestoreClient client, SPListCache targetList, FileSystemInfoCache fileSystemInfoCache, string relativeUrl) : base(client, targetList)
        {
            this.FileInfoCache = fileSystemInfoCache;
            this.RestoreUrl = relativeUrl;
        }
        /// <summary>
        /// Same as the first constructor, but also passes restoreList to the base constructor. The
        /// metadata loops read mapped and fallback field definitions from RestoreList and skip
        /// those steps whenever it is null.
        /// </summary>
        public SPFileRestore(RestoreClient client, SPListCache targetList, FileSystemInfoCache fileSystemInfoCache, SPListRestore restoreList,string relativeUrl)
            : base(client, targetList, restoreList)
        {
            this.FileInfoCache = fileSystemInfoCache;
            this.RestoreUrl = relativeUrl;
        }
        #endregion

        #region "Public Methods"
        /// <summary>
        /// Override called by the base restore type; all the work happens in CheckIfFileIsLocked on
        /// the file cache given to the constructor.
        /// </summary>
        internal override async Task RestoreItemCoreAsync()
        {
            await this.CheckIfFileIsLocked(this.FileInfoCache);
        }

        #region "Private Functions"

        /// <summary>
        /// Runs the whole restore for one file. Nothing is uploaded when BeginRestoreAsync returns
        /// false, which happens only when a file already at the target URL could not be deleted.
        /// Archived versions are uploaded first, in the order FileVersions yields them, and the
        /// current file last, so the current file is always written after all its versions;
        /// permissions are restored once, after every upload.
        /// </summary>
        private async Task CheckIfFileIsLocked(FileSystemInfoCache fileSystemInfoCache)
        {
            try
            {
                var result = await this.BeginRestoreAsync();
                if (result)
                {
                    // The target context version decides the upload method: above 2 uses the
                    // content-stream upload of RestoreFile2013Async, 2 or below uses
                    // RestoreFileSP2010Async, which switches to SaveBinaryDirect for large files.
                    if ((int)this.TargetContext.Version > SharePoint2010Version)
                    {
                        // current version is 2013
                        if(fileSystemInfoCache.FileVersions.Count > 0)
                        {
                            foreach(var f in fileSystemInfoCache.FileVersions)
                            {
                                // The status text is replaced before each upload so progress shows
                                // the version being written, e.g. a version labelled 2.0 of a.docx
                                // shows Restoring a.docx v2.0...
                                this.Client.Handler.RestoreStats.StatusMessage = "Restoring " + f.File.ArchiveEntity.Name + " v" + f.VersionLabel + "...";
                                await this.RestoreFile2013Async(f.File);
                            }
                        }
                        this.Client.Handler.RestoreStats.StatusMessage = "Restoring " + fileSystemInfoCache.ArchiveEntity.Name + "...";
                        await this.RestoreFile2013Async(fileSystemInfoCache);
                    }
                    else
                    {
                        // current version is 2010 or lower
                        if (fileSystemInfoCache.FileVersions.Count > 0)
                        {
                            foreach (var f in fileSystemInfoCache.FileVersions)
                            {
                                this.Client.Handler.RestoreStats.StatusMessage = "Restoring " + f.File.ArchiveEntity.Name + " v" + f.VersionLabel + "...";
                                await this.RestoreFileSP2010Async(f.File);
                            }
                        }
                        this.Client.Handler.RestoreStats.StatusMessage = "Restoring " + fileSystemInfoCache.ArchiveEntity.Name + "...";
                        await this.RestoreFileSP2010Async(fileSystemInfoCache);
                    }
                    // Permissions are restored once per file, for the current file's cache, after
                    // the current file and all its versions have been uploaded.
                    this.Client.Handler.RestoreStats.StatusMessage = "Restoring '" + fileSystemInfoCache.ArchiveEntity.Name + "' item permissions...";
                    await this.RestoreItemPermissionsAsync(fileSystemInfoCache);
                }
            }
            catch (Exception ex)
            {
                // Any failure in the sequence, including the permission restore, is logged here
                // and not rethrown, so the caller's task completes normally.
                ErrorLogger.GetInstance().WriteError(
                            Guid.Empty,
                            "SPFileRestore",
                            "PrepareFileAsync",
                            ex.Message);
            }
        }
        /// <summary>
        /// Uploads one file or version through a content stream and writes its metadata in one
        /// client context. The order is: read the library settings, turn force checkout off, queue
        /// the upload, queue the field writes from FieldNameMap, set author, editor and dates,
        /// check in when needed, send one ValidateUpdateListItem call, restore approval state and
        /// finally write back the library settings. The result is reported as Done, or as Failed
        /// when an exception reached the inner catch blocks; errors outside them, such as creating
        /// the context, are only logged.
        /// </summary>
        private async Task RestoreFile2013Async(FileSystemInfoCache fileSystemInfoCache)
        {
            try
            {
                using (ClientContext _spClientContext = this.CreateSiteClientContext())
                {
                    // Stays true while the restore succeeds; each inner catch sets it false, and
                    // at the end true maps to RestoreStatus.Done and false to
                    // RestoreStatus.Failed.
                    var hasError = true;
                    Microsoft.SharePoint.Client.List _spList = null;
                    Microsoft.SharePoint.Client.File _spFile = null;
                    var _forceCheckout = false;
                    var _enableVersioning = false;
                    var _enableMinorVerson = false;
                    var _enableApproval = false;
                    var _filePath = string.Empty;
                    var _fileName = string.Empty;
                    var _checkInComment = string.Empty;
                    var _authorID = string.Empty;
                    var _editorID = string.Empty;
                    var _status = string.Empty;
                    var _status1 = string.Empty;
                    // -1 means no approval code was found. It changes only when the library
                    // moderates content and the archive has _ModerationStatus, or when versions
                    // are preserved; every approval step after the main update is skipped while it
                    // stays -1.
                    var _approvalStatus = -1;
                    // Set only when the library has moderation and minor versions enabled and the
                    // archived entity is a major version; it then forces approval code 0 when the
                    // archive gives none.
                    var _preserveVersions = false;
                    var _isVersioningRequested = false;
                    var _fileRel = string.Empty;
                    // Key of the last field written to the item. At the end it names the single
                    // field sent through ValidateUpdateListItem, unless the archive has a Title
                    // key, which takes precedence.
                    var _msKey = string.Empty;
                    FileStream fileStream = null;
                    // Becomes true only after all four library settings have been read, so the
                    // catch blocks write settings back only when they hold the library's real
                    // values rather than the false defaults above.
                    var _settingsRead = false;

                    // The archived entity's major-version flag, together with the library's
                    // moderation and minor-version settings, decides whether _preserveVersions is
                    // set.
                    _isVersioningRequested = fileSystemInfoCache.ArchiveEntity.IsMajorVersion;
                    _filePath = fileSystemInfoCache.FullName;
                    _fileName = fileSystemInfoCache.ArchiveEntity.Name;
                    // FieldNameMap is replaced on every upload with this file's or version's
                    // archived values. Later steps remove keys from it and read it by key, so it
                    // has to be loaded before RemoveFileFieldsBeforeUpdate and the field loop run.
                    this.FieldNameMap = await fileSystemInfoCache.Properties;

                    // The archived list's metadata supplies the locale used to parse archived date
                    // fields in the loop and the server protocol name that decides how author and
                    // editor are resolved.
                    ListMetadataSettings listMetadataSettings = fileSystemInfoCache.ContainingList.ListMetadata;
                    try
                    {
                        // The target library is found by the title of TargetList and loaded in its
                        // own round trip, so its settings are known before anything is changed.
                        _spList = _spClientContext.Web.Lists.GetByTitle(this.TargetList.Title);
                        _spClientContext.Load(_spList);

                        await _spClientContext.ExecuteQueryAsync();
                        //get the list info
                        _forceCheckout = _spList.ForceCheckout;
                        // The original values are kept in locals; they are what the success path
                        // and every catch write back to the library.
                        _enableVersioning = _spList.EnableVersioning;
                        _enableMinorVerson = _spList.EnableMinorVersions;
                        _enableApproval = _spList.EnableModeration;
                        // Example: a library with moderation and minor versions on, restoring an
                        // archived major version, sets _preserveVersions; the same library
                        // restoring a minor version does not.
                        if (_spList.EnableModeration && _spList.EnableMinorVersions && _isVersioningRequested)
                        {
                            _preserveVersions = true;
                        }

                        _settingsRead = true;
                        // The stream must stay open until the round trip that sends the upload;
                        // the main block disposes it after the settings are restored, and the end
                        // of the method disposes it when an exception skipped that.
                        fileStream = this.FileSystemHandler.OpenFile(_filePath);
                        var webServerRelativeUrl = await this.TargetList.ServerRelativeUrl;

                        // Target URL, e.g. list URL /s/Docs/ with RestoreUrl Sub/ and name r.docx
                        // gives /s/Docs/Sub/r.docx, and with no RestoreUrl gives /s/Docs/r.docx.
                        // TrimEnd keeps exactly one slash between the parts. CheckFileExistsAsync
                        // builds the same URL, so the delete and the upload hit the same place.
                        if (string.IsNullOrEmpty(this.RestoreUrl))
                        {
                            _fileRel = webServerRelativeUrl.TrimEnd('/') + "/" + _fileName;
                        }
                        else
                        {
                            _fileRel = webServerRelativeUrl.TrimEnd('/') + "/" + this.RestoreUrl.TrimEnd('/') + "/" + _fileName;
                        }
                        // The file content is passed as a stream rather than a byte array, so this
                        // path does not read the whole file into memory.
                        FileCreationInformation fileCreationInformation = new FileCreationInformation();

                        fileCreationInformation.ContentStream = fileStream;
                        fileCreationInformation.Url = _fileRel;
                        // Overwrite replaces any file already at the URL instead of failing the
                        // upload.
                        fileCreationInformation.Overwrite = true;

                        // Force checkout is switched off and sent at once, before the upload is
                        // queued; the original value is written back at the end of the success
                        // path and in every catch once the settings were read.
                        if (_forceCheckout)
                        {
                            _spList.ForceCheckout = false;
                            _spList.Update();
                            await _spClientContext.ExecuteQueryAsync();
                        }

                        //Upload file to the target document library
                        Microsoft.SharePoint.Client.Folder myFolder = _spClientContext.Web.GetFolderByServerRelativeUrl(webServerRelativeUrl);
                        // Files.Add and Load are only queued here; the upload goes to the server
                        // at the next ExecuteQueryAsync of this context, which is the check-in
                        // round trip or the ValidateUpdateListItem round trip. ListItemAllFields
                        // refers to the new file's item, so all field writes below are queued
                        // against it before the file exists on the server.
                        _spFile = myFolder.Files.Add(fileCreationInformation);
                        _spClientContext.Load(_spFile);
                        Microsoft.SharePoint.Client.ListItem fileListItem = _spFile.ListItemAllFields;

                        // Clean-Up
                        this.RemoveFileFieldsBeforeUpdate();

                        // The target list's field definitions; each archived key is matched
                        // against them by display name first and internal name second.
                        var _queriedFields = await this.TargetList.Fields;
                        // When the archive has no _CheckinComment, the comment stays empty.
                        if (this.FieldNameMap.ContainsKey("_CheckinComment"))
                            _checkInComment = this.FieldNameMap["_CheckinComment"];
                        //Check out the newly uploaded file
                        if ((!string.IsNullOrEmpty(_checkInComment)) && _forceCheckout)
                        {
                            // The file is checked out only when there is an archived check-in
                            // comment and the library forces checkout, so the CheckIn near the end
                            // can record that comment.
                            _spFile.CheckOut();
                        }
                        // All metadata work below is queued on the item and sent with later round
                        // trips.
                        if (fileListItem != null)
                        {
                            // The approval code comes from the archived _ModerationStatus only
                            // when the library moderates content, mapped by GetModerationStatus,
                            // e.g. Draft gives 3 and unknown text gives 2. Without it, preserved
                            // versions default to 0.
                            if (_spList.EnableModeration && this.FieldNameMap.ContainsKey("_ModerationStatus"))
                            {
                                _status = this.FieldNameMap["_ModerationStatus"];
                                _approvalStatus = this.GetModerationStatus(_status);
                            }
                            else
                            {
                                if (_preserveVersions)
                                {
                                    _approvalStatus = 0;
                                }
                            }
                            // With approval code 0 the item is marked approved, its archived
                            // comment is copied when present, and versioning and moderation are
                            // queued off on the list; these go to the server with the upload's
                            // round trip and are switched back on after the main update while the
                            // code is still 0.
                            if ((_preserveVersions) || (_spList.EnableModeration))
                            {
                                if (_approvalStatus == 0)
                                {
                                    // When the assignment throws, the catch writes only the
                                    // archived moderation comment to the item.
                                    try
                                    {
                                        fileListItem["_ModerationStatus"] = _approvalStatus;
                                        if (this.FieldNameMap.ContainsKey("_ModerationComments"))
                                            fileListItem["_ModerationComments"] = this.FieldNameMap["_ModerationComments"];
                                    }
                                    catch (Exception _exw)
                                    {
                                        _status = this.FieldNameMap["_ModerationComments"];
                                        fileListItem["_ModerationComments"] = _status;
                                    }
                                    fileListItem.Update();
                                    _spList.EnableVersioning = false;
                                    _spList.EnableModeration = false;
                                    _spList.Update();
                                }
                            }
                            // Writes each remaining archived value to the item. Each key runs in
                            // its own try, so a failure is logged and the loop moves to the next
                            // key; most branches end with continue once the value is written.
                            foreach (var key in this.FieldNameMap.Keys)
                            {
                                try
                                {
                                    // Hidden and read-only target fields are never matched.
                                    // Display name is tried first and internal name second, both
                                    // ignoring case; a key matching neither leaves field null.
                                    var field = _queriedFields.FirstOrDefault(c => string.Equals(c.DisplayName, key, StringComparison.InvariantCultureIgnoreCase) && !c.Hidden && !c.ReadOnlyField);
                                    if (field == null) field = _queriedFields.FirstOrDefault(c => string.Equals(c.InternalName, key, StringComparison.InvariantCultureIgnoreCase) && !c.Hidden && !c.ReadOnlyField);

                                    // A mapped field whose ActionResult is -1 is skipped entirely,
                                    // before the fallback or any other handling.
                                    if (this.RestoreList != null)
                                    {
                                        MappedFieldCache bdcLocalFieldCache = this.RestoreList.MappedFields.FirstOrDefault(c => string.Equals(c.ArchiveFieldCache.InternalName, key, StringComparison.InvariantCultureIgnoreCase));
                                        if (bdcLocalFieldCache != null && bdcLocalFieldCache.ActionResult == -1) continue;
                                    }

                                    // A key matching a fallback field by display or internal name
                                    // takes its value from GetFallBackFieldValueAsync, written
                                    // under the archived key, and no other branch runs for it.
                                    if (this.RestoreList != null && this.RestoreList.FieldsBag.FallBackFields.Count > 0)
                                    {
                                        ArchiveFieldCache fallbackFieldCache = this.RestoreList.FieldsBag.FallBackFields.FirstOrDefault(c => string.Equals(c.DisplayName, key, StringComparison.InvariantCultureIgnoreCase) || string.Equals(c.InternalName, key, StringComparison.InvariantCultureIgnoreCase));
                                        if (fallbackFieldCache != null)
                                        {
                                            var value = await this.GetFallBackFieldValueAsync(key, fallbackFieldCache);

                                            fileListItem[key] = value;
                                            continue;
                                        }
                                    }

                                    // When no target field matches but a mapping exists, a
                                    // non-empty value is written under the mapped target field's
                                    // internal name and an empty value writes nothing; both
                                    // continue to the next key, and only a failing write falls
                                    // through.
                                    if (field == null && this.RestoreList != null)
                                    {
                                        MappedFieldCache bdcLocalFieldCache = this.RestoreList.MappedFields.FirstOrDefault(c => string.Equals(c.ArchiveFieldCache.InternalName, key, StringComparison.InvariantCultureIgnoreCase));
                                        if (bdcLocalFieldCache != null)
                                        {
                                            try
                                            {

                                                _msKey = key;
                                                var value = this.FieldNameMap[key];
                                                if (!string.IsNullOrEmpty(value))
                                                    fileListItem[bdcLocalFieldCache.SPFieldCache.InternalName] = value;
                                                continue;
                                            }
                                            catch (Exception ex)
                                            {
                                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFileRestore", "RestoreFileAsync", "BDCField", ex.Message);
                                            }
                                        }
                                    }
                                    // Any key still without a target field is dropped here.
                                    if (field == null) continue;

                                    // Non-empty values pick a strategy by key first and by field
                                    // type after; the order matters, e.g. a TaxKeyword key is
                                    // handled by its own branch before FieldDateKinds or the
                                    // taxonomy field types are checked. Empty values go to the
                                    // else branch at the bottom.
                                    if (!(string.IsNullOrEmpty(this.FieldNameMap[key])))
                                    {
                                        // Moderation keys are never written in this loop; the
                                        // approval steps before and after it handle them.
                                        if (
                                                string.Equals(key, "_ModerationStatus", StringComparison.InvariantCultureIgnoreCase) ||
                                                string.Equals(key, "_ModerationComments", StringComparison.InvariantCultureIgnoreCase)
                                            )
                                            continue;

                                        else if (string.Equals(key, "_dlc_DocIdUrl", StringComparison.InvariantCultureIgnoreCase))
                                        {
                                            // ListGuid and WebGuid on this instance are set just
                                            // before each resolver that receives this instance is
                                            // built.
                                            this.ListGuid = new Guid(this.Client.currentItem.Source.SiteID);
                                            this.WebGuid = this.Client.Context.Site.ID;

                                            // The resolved document ID value is written only when
                                            // non-empty; an empty result leaves the field unset
                                            // and the key falls through to the end of the loop
                                            // body.
                                            string _MetadataSettingDoc = new DocumentIdRestorer(this, key, fileSystemInfoCache.IsLatestVersion).GetMetadata;


                                            if (!string.IsNullOrEmpty(_MetadataSettingDoc))
                                            {
                                                fileListItem[key] = _MetadataSettingDoc;
                                                continue;
                                            }
                                        }

                                        else if (string.Equals(key, "TaxKeyword", StringComparison.InvariantCultureIgnoreCase))
                                        {
                                            // Rebuilds the keyword value for MetaInfo. The scan
                                            // collects after each '#', stops at '|' and keeps each
                                            // label once in first-seen order; a collection reading
                                            // exactly -1 when a ';' arrives is dropped, while
                                            // other collected text stays and joins the next label.
                                            // For example -1;#Alpha|a1;#-1;#Beta|b2 collects Alpha
                                            // and Beta, giving Keywords:SW|Alpha;Beta. Text after
                                            // '|' is skipped, a label without a closing '|' is
                                            // never added, and the loop stops one character before
                                            // the end.
                                            string val = this.FieldNameMap[key];
                                            string valReplaced = string.Empty;

                                            List<string> OldList = new List<string>();

                                            var gd = new StringBuilder();
                                            bool startBuild = false;
                                            for (int i = 0; i < val.Length - 1; i++)
                                            {
                                                char ch = val[i];
                                                if (ch == '#')
                                                {
                                                    startBuild = true;
                                                    continue;
                                                }

                                                if (ch == ';')
                                                {
                                                    if (string.Equals(gd.ToString(), "-1"))
                                                    {
                                                        gd.Clear();
                                                        startBuild = false;
                                                    }
                                                    continue;
                                                }

                                                if (ch == '|')
                                                {
                                                    startBuild = false;
                                                    if (!OldList.Contains(gd.ToString()))
                                                        OldList.Add(gd.ToString());
                                                    gd.Clear();
                                                    continue;
                                                }

                                                if (startBuild)
                                                    gd.Append(ch);
                                            }

                                            foreach (var gd1 in OldList)
                                            {
                                                if (string.IsNullOrEmpty(valReplaced))
                                                {
                                                    valReplaced = gd1;
                                                }
                                                else
                                                {
                                                    valReplaced = valReplaced + ";" + gd1;
                                                }
                                            }

                                            // With no labels collected the value is just the
                                            // Keywords:SW| prefix.
                                            var newVal = "Keywords:SW|" + valReplaced;

                                            // If writing MetaInfo throws, the error is logged and
                                            // the value is written once more after
                                            // ReplaceInvalidChar, which changes it only when the
                                            // error message mentions an invalid character.
                                            try
                                            {
                                                fileListItem["MetaInfo"] = newVal;

                                            }
                                            catch (Exception ex)
                                            {
                                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFileRestore", "RestoreFileAsync", "MetaInfo", ex.Message);

                                                newVal = this.ReplaceInvalidChar(newVal, "MetaInfo", ex.Message, "UpdateFileMetadata-Retry1");
                                                fileListItem["MetaInfo"] = newVal;
                                            }

                                            // The raw TaxKeyword value is then written unchanged
                                            // to its own field, with the same single cleanup retry
                                            // on failure.
                                            try
                                            {
                                                fileListItem[key] = this.FieldNameMap[key];
                                                _msKey = key;
                                                continue;
                                            }
                                            catch (Exception ex)
                                            {
                                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFileRestore", "RestoreFileAsync", "MetaInfo1", ex.Message);

                                                var originalValue = this.FieldNameMap[key];
                                                var reSolveValue = this.ReplaceInvalidChar(originalValue, key, ex.Message, "UpdateFileMetadata-Retry2");
                                                fileListItem[key] = reSolveValue;
                                                continue;
                                            }
                                        }

                                        else if (this.FieldDateKinds.ContainsKey(key))
                                        {
                                            // Dates are parsed with the archived list's locale.
                                            // TryParse overwrites locDT with DateTime.MinValue
                                            // when parsing fails, so the initial Now is never what
                                            // gets written. Afterwards only Kind changes and the
                                            // ticks stay the same: Created, Modified and
                                            // DiscussionLastUpdated are marked Utc, every other
                                            // date field Local.
                                            CultureInfo culture = new CultureInfo(listMetadataSettings.LocaleID);
                                            DateTime locDT = DateTime.Now;

                                            DateTime.TryParse(this.FieldNameMap[key],
                                                culture, DateTimeStyles.None, out locDT);
                                            if (string.Equals(key, "Created", StringComparison.InvariantCultureIgnoreCase) ||
                                                string.Equals(key, "Modified", StringComparison.InvariantCultureIgnoreCase) ||
                                                string.Equals(key, "DiscussionLastUpdated", StringComparison.InvariantCultureIgnoreCase))

                                                locDT = new DateTime(locDT.Ticks, DateTimeKind.Utc);
                                            else locDT = new DateTime(locDT.Ticks, DateTimeKind.Local);
                                            fileListItem[key] = locDT;
                                            _msKey = key;
                                            continue;
                                        }
                                        else if (this.PendingFieldNames.Contains(key))
                                        {
                                            // PendingFieldNames holds the URL fields collected by
                                            // SetURLFields. A value containing #" splits into URL
                                            // and quoted description, e.g. u#"Home" gives Url u
                                            // and Description Home, the last Substring cutting off
                                            // the closing quote. A value with exactly one comma,
                                            // e.g. u, Home, gives Url u and Description Home.
                                            // Anything else is written as the raw string.
                                            try
                                            {
                                                FieldUrlValue _UrlField = new FieldUrlValue();
                                                var _totalString = this.FieldNameMap[key];

                                                string _urlToAssign = _totalString;
                                                string _descriptionAssign = _totalString;
                                                int _indexOfSeparator = _totalString.IndexOf("#\"");
                                                if (_indexOfSeparator != -1 && _indexOfSeparator <= _totalString.Length)
                                                {
                                                    _urlToAssign = _totalString.Substring(0, _indexOfSeparator);
                                                    _descriptionAssign = _totalString.Substring(_indexOfSeparator + 2).Trim();
                                                    _descriptionAssign = _descriptionAssign.Substring(0, _descriptionAssign.Length - 1);

                                                    _UrlField.Url = _urlToAssign;
                                                    _UrlField.Description = _descriptionAssign;
                                                    fileListItem[key] = _UrlField;
                                                }
                                                else if (_totalString.IndexOf(",") != -1 && _totalString.Split(',').Length == 2)
                                                {
                                                    try
                                                    {
                                                        _urlToAssign = _totalString.Split(',')[0];
                                                        _descriptionAssign = _totalString.Split(',')[1].Trim();
                                                    }
                                                    catch (Exception exp1)
                                                    {
                                                        ErrorLogger.GetInstance().WriteError(
                                                                                                Guid.Empty,
                                                                                                "SPFileRestore",
                                                                                                "RestoreFileAsync",
                                                                                                "URLField",
                                                                                                field.InternalName,
                                                                                                exp1.Message);
                                                    }
                                                    _UrlField.Url = _urlToAssign;
                                                    _UrlField.Description = _descriptionAssign;
                                                    fileListItem[key] = _UrlField;


                                                }
                                                else
                                                {
                                                    fileListItem[key] = this.FieldNameMap[key];
                                                }
                                                // A failure anywhere in this branch is logged and
                                                // the key ends without a value; unlike the default
                                                // branch there is no cleanup retry.
                                                _msKey = key;
                                                continue;
                                            }
                                            catch (Exception ex)
                                            {
                                                ErrorLogger.GetInstance().WriteError(
                                                                                                Guid.Empty,
                                                                                                "SPFileRestore",
                                                                                                "RestoreFileAsync",
                                                                                                "URLField1",
                                                                                                field.InternalName,
                                                                                                ex.Message);
                                            }
                                        }
                                        else if (field.FieldType == "UserMulti" || field.FieldType == "User")
                                        {
                                            try
                                            {
                                                this.ListGuid = new Guid(this.Client.currentItem.Source.SiteID);
                                                this.WebGuid = this.Client.Context.Site.ID;
                                                var metdataSettings = new RestoreFieldValueResolver(key, field, this, fileSystemInfoCache.IsLatestVersion);
                                                fileListItem[key] = await metdataSettings.Metadata;
                                                _msKey = key;
                                                continue;
                                            }
                                            catch (Exception ex)
                                            {
                                                ErrorLogger.GetInstance().WriteError(
                                                                                                        Guid.Empty,
                                                                                                        "SPFileRestore",
                                                                                                        "RestoreFileAsync",
                                                                                                        "Field",
                                                                                                        "Lookup Update",
                                                                                                        field.FieldType,
                                                                                                        field.InternalName,
                                                                                                        ex.Message);
                                            }
                                        }
                                        else if (field.FieldType == "Lookup" || field.FieldType == "LookupMulti" ||
                                            field.FieldType == "LookupWithPicker")
                                        {
                                            try
                                            {
                                                this.ListGuid = new Guid(this.Client.currentItem.Source.SiteID);
                                                this.WebGuid = this.Client.Context.Site.ID;
                                                SPLookupLiteral metdataSettings = new SPLookupLiteral(key, this, field, fileSystemInfoCache.IsLatestVersion);
                                                fileListItem[key] = await metdataSettings.Metadata;
                                                _msKey = key;
                                                continue;
                                            }
                                            catch (Exception ex)
                                            {
                                                ErrorLogger.GetInstance().WriteError(
                                                                                                        Guid.Empty,
                                                                                                        "SPFileRestore",
                                                                                                        "RestoreFileAsync",
                                                                                                        "Field",
                                                                                                        "Lookup Update",
                                                                                                        field.FieldType,
                                                                                                        field.InternalName,
                                                                                                        ex.Message);
                                            }
                                        }
                                        else if (field.FieldType == "TaxonomyFieldType" || field.FieldType == "TaxonomyFieldTypeMulti")
                                        {
                                            try
                                            {
                                                _msKey = key;
                                                fileListItem[key] = this.FieldNameMap[key];
                                                continue;
                                            }
                                            catch (Exception ex)
                                            {
                                                ErrorLogger.GetInstance().WriteError(
                                                                                                                Guid.Empty,
                                                                                                                "SPFileRestore",
                                                                                                                "RestoreFileAsync",
                                                                                                                "Field",
                                                                                                                "Taxonomy Update",
                                                                                                                field.FieldType,
                                                                                                                field.InternalName,
                                                                                                                ex.Message);
                                            }
                                        }
                                        else
                                        {
                                            try
                                            {
                                                fileListItem[key] = this.FieldNameMap[key];
                                                _msKey = key;
                                                continue;
                                            }
                                            catch (Exception ex)
                                            {
                                                ErrorLogger.GetInstance().WriteError(
                                                                                    Guid.Empty,
                                                                                    "SPFileRestore",
                                                                                    "RestoreFileAsync",
                                                                                    "Field",
                                                                                    field.FieldType,
                                                                                    field.InternalName,
                                                                                    ex.Message);

                                                var originalValue = this.FieldNameMap[key];
                                                var reSolveValue = this.ReplaceInvalidChar(originalValue, key, ex.Message, "UpdateFileMetadata-Retry3");
                                                fileListItem[key] = reSolveValue;

                                            }
                                        }
                                    }
                                    else
                                    {
                                        // An empty archived value clears the target field to an
                                        // empty string, but only for fields that are neither
                                        // required nor hidden, are not moderation keys and are not
                                        // date fields.
                                        if (!field.Required && !field.Hidden && !string.Equals(key, "_ModerationStatus", StringComparison.InvariantCultureIgnoreCase) && !string.Equals(key, "_ModerationComments", StringComparison.InvariantCultureIgnoreCase))
                                        {
                                            if (!this.FieldDateKinds.ContainsKey(key))
                                                fileListItem[key] = string.Empty;
                                        }
                                    }
                                    field = null;
                                }
                                catch (Exception exm)
                                {
                                    ErrorLogger.GetInstance().WriteError(
                                                                    Guid.Empty,
                                                                    "SPFileRestore",
                                                                    "RestoreFileAsync",
                                                                    "UpdateMetdata-Inner",
                                                                    exm.Message);

                                }
                            }

                            // Author and editor are set after the loop, so they win over any value
                            // the loop wrote for the same fields. For the latest version, when the
                            // archive protocol is not Soap, the resolver reads AuthorId and
                            // EditorId; otherwise it reads Author and Editor.
                            try
                            {
                                this.ListGuid = new Guid(this.Client.currentItem.Source.SiteID);
                                this.WebGuid = this.Client.Context.Site.ID;
                                if (fileSystemInfoCache.IsLatestVersion && listMetadataSettings.ServerProtocolName != "Soap")
                                {
                                    var metdataSettings1 = new RestoreFieldValueResolver("AuthorId", this);
                                    fileListItem["Author"] = await metdataSettings1.UserId;

                                    RestoreFieldValueResolver metdataSettings2 = new RestoreFieldValueResolver("EditorId", this);
                                    fileListItem["Editor"] = await metdataSettings2.UserId;
                                }
                                else
                                {
                                    var metdataSettings1 = new RestoreFieldValueResolver("Author", this);
                                    fileListItem["Author"] = await metdataSettings1.UserId;

                                    var metdataSettings2 = new RestoreFieldValueResolver("Editor", this);
                                    fileListItem["Editor"] = await metdataSettings2.UserId;
                                }
                                // Created and Modified are parsed with the target web's locale,
                                // unlike the loop's date branch, which uses the archived list's
                                // locale. A value containing ;# keeps only the text between the
                                // first and second '#', e.g. 7;#x gives x; a failed parse writes
                                // DateTime.MinValue. A missing Modified or Created key throws into
                                // the catch below, skipping the rest of this block.
                                CultureInfo culture = new CultureInfo(await this.TargetList.ParentWeb.LocaleId);
                                DateTime locDT = DateTime.Now;


                                string value = this.FieldNameMap["Modified"];
                                string valueCreated = this.FieldNameMap["Created"];


                                if (value.Contains(";#")) value = value.Split(new char[] { '#' })[1];
                                if (valueCreated.Contains(";#")) valueCreated = valueCreated.Split(new char[] { '#' })[1];
                                DateTime.TryParse(value,
                                    culture, DateTimeStyles.None, out locDT);
                                fileListItem["Modified"] = locDT;
                                DateTime.TryParse(valueCreated,
                                    culture, DateTimeStyles.None, out locDT);
                                fileListItem["Created"] = locDT;

                                // Makes sure _msKey names a field for the final validated update
                                // when the loop recorded nothing.
                                if (string.IsNullOrEmpty(_msKey))
                                    _msKey = "Modified";
                            }
                            catch (Exception ex)
                            {
                                ErrorLogger.GetInstance().WriteError(
                                                                Guid.Empty,
                                                                "SPFileRestore",
                                                                "RestoreFileAsync",
                                                                "Modified values",
                                                                ex.Message);
                            }
                        }

                        // When the file was checked out above, the queued field changes are saved
                        // and the file is checked in with the archived comment, overwriting the
                        // current version rather than adding one; this round trip also sends the
                        // upload and every write queued so far.
                        if ((!string.IsNullOrEmpty(_checkInComment)) && _forceCheckout)
                        {
                            fileListItem.Update();
                            _spFile.CheckIn(_checkInComment, CheckinType.OverwriteCheckIn);
                            _spClientContext.Load(fileListItem);
                            await _spClientContext.ExecuteQueryAsync();

                            fileListItem["Author"] = _authorID;
                            fileListItem["Editor"] = _editorID;
                        }
                        // One field goes through ValidateUpdateListItem: Title when the archive
                        // has a Title key, matched ignoring case, otherwise _msKey. Its value is
                        // read from FieldNameMap by that exact key. This call and all queued
                        // updates go to the server together in the next round trip.
                        List<ListItemFormUpdateValue> fieldValuesPlus = new List<ListItemFormUpdateValue>();
                        var _title = this.FieldNameMap.FirstOrDefault(s => string.Equals(s.Key, "Title", StringComparison.InvariantCultureIgnoreCase));
                        if (_title.Key != null) _msKey = "Title";
                        ListItemFormUpdateValue updateValue = new ListItemFormUpdateValue();
                        updateValue.FieldName = _msKey;
                        updateValue.FieldValue = this.FieldNameMap[_msKey];

                        fieldValuesPlus.Add(updateValue);

                        fileListItem.ValidateUpdateListItem(fieldValuesPlus, true, string.Empty, true);
                        _spClientContext.Load(fileListItem);
                        await _spClientContext.ExecuteQueryAsync();

                        // Approval restore after the main update: code 0 switches the library's
                        // moderation, versioning and minor versions back on; codes 2 and 3 on a
                        // library with versioning and minor versions change nothing; any other
                        // code, e.g. 1 or 4, is written to the item as _ModerationStatus with the
                        // archived comment in its own round trip.
                        if ((_preserveVersions || _enableApproval) && _approvalStatus != -1)
                        {
                            if (_approvalStatus == 0)
                            {
                                #region "Restore Versions"
                                _spList.EnableModeration = _enableApproval;
                                _spList.EnableVersioning = _enableVersioning;
                                _spList.EnableMinorVersions = _enableMinorVerson;
                                _spList.Update();
                                await _spClientContext.ExecuteQueryAsync();
                                #endregion
                            }
                            else if (_approvalStatus == 2 && _enableVersioning && _enableMinorVerson || _approvalStatus == 3 && _enableVersioning && _enableMinorVerson)
                            {
                                #region "Restore Content"
                                /// No need to do anything as the approval status is pending. No need to restore OverrideCheckin Status.
                                #endregion
                            }
                            else
                            {
                                #region "Restore Content"
                                try
                                {
                                    fileListItem["_ModerationStatus"] = _approvalStatus;
                                    if (this.FieldNameMap.FirstOrDefault(s => string.Equals(s.Key, "_ModerationComments", StringComparison.InvariantCultureIgnoreCase)).Key != null)
                                        fileListItem["_ModerationComments"] = this.FieldNameMap["_ModerationComments"];
                                }
                                catch (Exception _exw)
                                {
                                    _status1 = this.FieldNameMap["_ModerationComments"];
                                    fileListItem["_ModerationComments"] = _status1;
                                }

                                fileListItem.Update();
                                await _spClientContext.ExecuteQueryAsync();
                                #endregion
                            }
                        }

                        // The four original library settings are written back at the end of every
                        // successful run, whatever the approval branch did.
                        _spList.EnableModeration = _enableApproval;
                        _spList.EnableVersioning = _enableVersioning;
                        _spList.EnableMinorVersions = _enableMinorVerson;
                        _spList.ForceCheckout = _forceCheckout;
                        _spList.Update();
                        await _spClientContext.ExecuteQueryAsync();

                        // SyncState takes the new item's ID when the loaded item has one.
                        if (fileListItem != null && fileListItem["ID"] != null) this.SyncState = fileListItem.Id;

                        fileStream.Dispose();
                        fileStream = null;
                        webServerRelativeUrl = null;
                        fileCreationInformation = null;
                        fileListItem = null;
                        _queriedFields = null;
                    }
                    catch (ServerException _excp)
                    {
                        // Server errors, web errors and any other exception are each logged and
                        // mark the file Failed, and once the settings were read the four original
                        // values are written back. An exception in that write-back leaves the
                        // catch, skips the status update below and is logged by the outer catch.
                        hasError = false;
                        ErrorLogger.GetInstance().WriteError(
                                                        Guid.Empty,
                                                        "SPFileRestore",
                                                        "RestoreFileAsync",
                                                        "ServerException",
                                                        fileSystemInfoCache.FullName,
                                                        _excp.Message);

                        // The settings are written back only once they have been read from the
                        // list.
                        if (_settingsRead)
                        {
                            _spList.ForceCheckout = _forceCheckout;
                            _spList.EnableModeration = _enableApproval;
                            _spList.EnableVersioning = _enableVersioning;
                            _spList.EnableMinorVersions = _enableMinorVerson;
                            _spList.Update();
                            await _spClientContext.ExecuteQueryAsync();
                        }

                    }
                    catch (WebException _webExecp)
                    {
                        hasError = false;
                        ErrorLogger.GetInstance().WriteError(
                                                        Guid.Empty,
                                                        "SPFileRestore",
                                                        "RestoreFileAsync",
                                                        "WebException",
                                                        fileSystemInfoCache.FullName,
                                                        _webExecp.Message);

                        if (_settingsRead)
                        {
                            _spList.ForceCheckout = _forceCheckout;
                            _spList.EnableModeration = _enableApproval;
                            _spList.EnableVersioning = _enableVersioning;
                            _spList.EnableMinorVersions = _enableMinorVerson;
                            _spList.Update();
                            await _spClientContext.ExecuteQueryAsync();
                        }
                    }
                    catch (Exception _exp)
                    {
                        hasError = false;
                        if (_settingsRead)
                        {
                            _spList.ForceCheckout = _forceCheckout;
                            _spList.EnableModeration = _enableApproval;
                            _spList.EnableVersioning = _enableVersioning;
                            _spList.EnableMinorVersions = _enableMinorVerson;
                            _spList.Update();
                            await _spClientContext.ExecuteQueryAsync();
                        }
                        ErrorLogger.GetInstance().WriteError(
                                                        Guid.Empty,
                                                        "SPFileRestore",
                                                        "RestoreFileAsync",
                                                        "Error - Occurred",
                                                        fileSystemInfoCache.FullName,
                                                        _exp.Message);
                    }

                    // Reports the outcome for this file or version at the URL built above;
                    // _fileRel is still empty when the failure came before it was built. The
                    // stream is disposed here when an exception skipped the disposal in the main
                    // block.
                    this.UpdateRestoreStatusAsync(fileSystemInfoCache, hasError ? RestoreStatus.Done : RestoreStatus.Failed, RestoreItemType.File, _fileRel);
                    _spList = null;
                    _spFile = null;
                    _checkInComment = null;
                    _filePath = null;
                    _fileName = null;
                    if (fileStream != null) fileStream.Dispose();
                    _authorID = null;
                    _editorID = null;
                    _fileRel = null;
                    _msKey = null;
                    listMetadataSettings = null;
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(
                                                Guid.Empty,
                                                "SPFileRestore",
                                                "RestoreFileAsync",
                                                "Context-Error",
                                                ex.Message);
            }
        }
        /// <summary>
        /// Same flow as RestoreFile2013Async for older targets, with these differences: files under
        /// 2,090,000 bytes are sent as a byte array and larger ones streamed with SaveBinaryDirect;
        /// the field writes and list update are sent before author, editor and dates; when the
        /// target list's context reports version 2 or less, those are written inside an
        /// ExceptionHandlingScope that checks the file out and in when the library forces checkout.
        /// No ValidateUpdateListItem call is made.
        /// </summary>
        private async Task RestoreFileSP2010Async(FileSystemInfoCache fileSystemInfoCache)
        {
            try
            {
                using (ClientContext _spClientContext = this.CreateSiteClientContext())
                {
                    // True on success and set false by each inner catch; it selects Done or Failed
                    // at the end.
                    var hasError = true;
                    Microsoft.SharePoint.Client.List _spList = null;
                    Microsoft.SharePoint.Client.File _spFile = null;
                    var _forceCheckout = false;
                    var _enableVersioning = false;
                    var _enableMinorVerson = false;
                    var _enableApproval = false;
                    var _filePath = string.Empty;
                    var _fileName = string.Empty;
                    var _checkInComment = string.Empty;
                    var _status = string.Empty;
                    var _status1 = string.Empty;
                    int _approvalStatus = -1;
                    bool _preserveVersions = false;
                    var _isVersioningRequested = false;
                    var _fileRel = string.Empty;
                    string _msKey = string.Empty;
                    FileStream fileStream = null;
                    // Guards the write-back of library settings in the catch blocks, so only
                    // values actually read from the list are written.
                    var _settingsRead = false;

                    _isVersioningRequested = fileSystemInfoCache.ArchiveEntity.IsMajorVersion;
                    _filePath = fileSystemInfoCache.FullName;
                    _fileName = fileSystemInfoCache.ArchiveEntity.Name;
                    // Loaded per upload and stripped by RemoveFileFieldsBeforeUpdate before the
                    // field loop, as in the 2013 path.
                    this.FieldNameMap = await fileSystemInfoCache.Properties;
                    ListMetadataSettings listMetadataSettings = fileSystemInfoCache.ContainingList.ListMetadata;

                    try
                    {
                        //get the document library
                        _spList = _spClientContext.Web.Lists.GetByTitle(this.TargetList.Title);
                        // The library's settings are read in this round trip before any change is
                        // made.
                        _spClientContext.Load(_spList);

                        await _spClientContext.ExecuteQueryAsync();
                        //get the list info
                        _forceCheckout = _spList.ForceCheckout;
                        _enableVersioning = _spList.EnableVersioning;
                        _enableMinorVerson = _spList.EnableMinorVersions;
                        _enableApproval = _spList.EnableModeration;
                        if (_spList.EnableModeration && _spList.EnableMinorVersions && _isVersioningRequested)
                        {
                            _preserveVersions = true;
                        }

                        // From here on, every catch writes the original settings back.
                        _settingsRead = true;
                        fileStream = this.FileSystemHandler.OpenFile(_filePath);
                        var webServerRelativeUrl = await this.TargetList.ServerRelativeUrl;
                        if (string.IsNullOrEmpty(this.RestoreUrl))
                        {
                            _fileRel = webServerRelativeUrl.TrimEnd('/') + "/" + _fileName;
                        }
                        else
                        {
                            _fileRel = webServerRelativeUrl.TrimEnd('/') + "/" + this.RestoreUrl.TrimEnd('/') + "/" + _fileName;
                        }

                        // Force checkout is switched off and sent before either upload branch
                        // runs.
                        if (_forceCheckout)
                        {
                            _spList.ForceCheckout = false;
                            _spList.Update();
                            await _spClientContext.ExecuteQueryAsync();
                        }

                        //Upload file to the target document library
                        Microsoft.SharePoint.Client.ListItem fileListItem=null;

                        // The size split is at 2,090,000 bytes: smaller files are read fully into
                        // memory and queued with Files.Add, larger ones are sent with
                        // SaveBinaryDirect, e.g. a 3,000,000-byte file takes the second branch.
                        if(fileStream.Length < 2090000)
                        {
                            FileCreationInformation fileCreationInformation = new FileCreationInformation();
                            // ConvertStreamToByteBuffer disposes fileStream once the buffer is
                            // filled, so the stream is closed from here on; a FileStream accepts
                            // the later repeated Dispose calls.
                            fileCreationInformation.Content = this.ConvertStreamToByteBuffer(fileStream);
                            fileCreationInformation.Url = _fileRel;

                            fileCreationInformation.Overwrite = true;

                            Folder myFolder = _spClientContext.Web.GetFolderByServerRelativeUrl(webServerRelativeUrl);
                            _spFile = myFolder.Files.Add(fileCreationInformation);
                            _spClientContext.Load(_spFile);
                            fileListItem = _spFile.ListItemAllFields;
                        }

                        else  // more than 2MB   // initiate a file upload
                        {
                            // SaveBinaryDirect sends the stream in its own HTTP request outside
                            // the queued batch, and the pending queue of the context is run first.
                            _spClientContext.ExecuteQuery();
                            Microsoft.SharePoint.Client.File.SaveBinaryDirect(
                                _spClientContext,
                                _fileRel,
                                fileStream,true);

                            // The uploaded file's item is found by a CAML query on FileRef equal
                            // to the full server-relative URL, limited to the file's folder and
                            // one row; SecurityElement.Escape keeps characters such as & and <
                            // from breaking the query XML. If no row comes back, fileListItem and
                            // _spFile stay null.
                            CamlQuery query = new CamlQuery();
                            query.FolderServerRelativeUrl = _fileRel.Substring(0, _fileRel.LastIndexOf('/'));
                            query.ViewXml = "<View><Query><Where><Eq><FieldRef Name='FileRef'/> " +
                                                     "<Value Type='Text'>" + SecurityElement.Escape(_fileRel) + "</Value></Eq></Where></Query>" +
                                                     "<RowLimit>1</RowLimit></View>";

                            ListItemCollection _spItemCollection = _spList.GetItems(query);
                            _spClientContext.Load(_spItemCollection);

                            await _spClientContext.ExecuteQueryAsync();

                            if (_spItemCollection != null)
                            {
                                if (_spItemCollection.Count() > 0)
                                {
                                    fileListItem = _spItemCollection[0];
                                    _spFile = fileListItem.File;
                                }
                            }
                            _spClientContext.Load(_spFile);
                            _spItemCollection = null;
                        }

                        // Clean-Up
                        this.RemoveFileFieldsBeforeUpdate();

                        var _queriedFields = await this.TargetList.Fields;
                        //Check out the newly uploaded file
                        if (this.FieldNameMap.ContainsKey("_CheckinComment"))
                            _checkInComment = this.FieldNameMap["_CheckinComment"];
                        // Checked out only with an archived check-in comment on a library that
                        // forces checkout, so the check-in below can record that comment.
                        if ((!string.IsNullOrEmpty(_checkInComment)) && _forceCheckout)
                        {
                            _spFile.CheckOut();
                        }

                        // Approval handling before the loop matches the 2013 path: code from the
                        // archive or 0 for preserved versions, and for code 0 the item is approved
                        // while versioning and moderation are queued off.
                        if (fileListItem != null)
                        {
                            if (_spList.EnableModeration && this.FieldNameMap.ContainsKey("_ModerationStatus"))
                            {
                                _status = this.FieldNameMap["_ModerationStatus"];
                                _approvalStatus = this.GetModerationStatus(_status);
                            }
                            else
                            {
                                if (_preserveVersions)
                                {
                                    _approvalStatus = 0;
                                }
                            }
                            if ((_preserveVersions) || (_spList.EnableModeration))
                            {
                                if (_approvalStatus == 0)
                                {
                                    try
                                    {
                                        fileListItem["_ModerationStatus"] = _approvalStatus;
                                        if (this.FieldNameMap.ContainsKey("_ModerationComments"))
                                            fileListItem["_ModerationComments"] = this.FieldNameMap["_ModerationComments"];
                                    }
                                    catch (Exception _exw)
                                    {
                                        _status = this.FieldNameMap["_ModerationComments"];
                                        fileListItem["_ModerationComments"] = _status;
                                    }
                                    fileListItem.Update();
                                    _spList.EnableVersioning = false;
                                    _spList.EnableModeration = false;
                                    _spList.Update();

                                }
                            }
                            // Per-key writes use the same matching, skipping and branch order as
                            // the 2013 path.
                            foreach (var key in this.FieldNameMap.Keys)
                            {
                                try
                                {
                                    // Hidden and read-only fields are never matched; display name
                                    // is tried before internal name, both ignoring case.
                                    var field = _queriedFields.FirstOrDefault(c => string.Equals(c.DisplayName, key, StringComparison.InvariantCultureIgnoreCase) && !c.Hidden && !c.ReadOnlyField);
                                    if (field == null) field = _queriedFields.FirstOrDefault(c => string.Equals(c.InternalName, key, StringComparison.InvariantCultureIgnoreCase) && !c.Hidden && !c.ReadOnlyField);

                                    // A mapping with ActionResult -1 drops the key before any
                                    // other handling.
                                    if (this.RestoreList != null)
                                    {
                                        MappedFieldCache bdcLocalFieldCache = this.RestoreList.MappedFields.FirstOrDefault(c => string.Equals(c.ArchiveFieldCache.InternalName, key, StringComparison.InvariantCultureIgnoreCase));
                                        if (bdcLocalFieldCache != null && bdcLocalFieldCache.ActionResult == -1) continue;
                                    }

                                    // Fallback fields take their value from
                                    // GetFallBackFieldValueAsync and skip every later branch.
                                    if (this.RestoreList != null && this.RestoreList.FieldsBag.FallBackFields.Count > 0)
                                    {
                                        ArchiveFieldCache fallbackFieldCache = this.RestoreList.FieldsBag.FallBackFields.FirstOrDefault(c => string.Equals(c.DisplayName, key, StringComparison.InvariantCultureIgnoreCase) || string.Equals(c.InternalName, key, StringComparison.InvariantCultureIgnoreCase));
                                        if (fallbackFieldCache != null)
                                        {
                                            var value = await this.GetFallBackFieldValueAsync(key, fallbackFieldCache);

                                            fileListItem[key] = value;
                                            continue;
                                        }
                                    }

                                    // Unmatched keys with a mapping write a non-empty value under
                                    // the mapped internal name and move on.
                                    if (field == null && this.RestoreList != null)
                                    {
                                        MappedFieldCache bdcLocalFieldCache = this.RestoreList.MappedFields.FirstOrDefault(c => string.Equals(c.ArchiveFieldCache.InternalName, key, StringComparison.InvariantCultureIgnoreCase));
                                        if (bdcLocalFieldCache != null)
                                        {
                                            try
                                            {

                                                _msKey = key;
                                                var value = this.FieldNameMap[key];
                                                if (!string.IsNullOrEmpty(value))
                                                    fileListItem[bdcLocalFieldCache.SPFieldCache.InternalName] = value;
                                                continue;
                                            }
                                            catch (Exception ex)
                                            {
                                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFileRestore", "RestoreFileAsync", "BDCField", ex.Message);
                                            }
                                        }
                                    }

                                    // Keys still without a target field are dropped.
                                    if (field == null) continue;
                                    if (!(string.IsNullOrEmpty(this.FieldNameMap[key])))
                                    {

                                        // Moderation keys are left to the approval steps.
                                        if (
                                                string.Equals(key, "_ModerationStatus", StringComparison.InvariantCultureIgnoreCase) ||
                                                string.Equals(key, "_ModerationComments", StringComparison.InvariantCultureIgnoreCase)
                                            )
                                            continue;

                                        else if (string.Equals(key, "_dlc_DocIdUrl", StringComparison.InvariantCultureIgnoreCase))
                                        {
                                            // ListGuid and WebGuid are set on this instance before
                                            // the document ID restorer is built from it.
                                            this.ListGuid = new Guid(this.Client.currentItem.Source.SiteID);
                                            this.WebGuid = this.Client.Context.Site.ID;

                                            string _MetadataSettingDoc = new DocumentIdRestorer(this, key, fileSystemInfoCache.IsLatestVersion).GetMetadata;


                                            if (!string.IsNullOrEmpty(_MetadataSettingDoc))
                                            {
                                                fileListItem[key] = _MetadataSettingDoc;
                                                continue;
                                            }
                                        }
                                        else if (string.Equals(key, "TaxKeyword", StringComparison.InvariantCultureIgnoreCase))
                                        {
                                            // Same keyword scan as the 2013 path, e.g.
                                            // -1;#Alpha|a1;#-1;#Beta|b2 yields MetaInfo
                                            // Keywords:SW|Alpha;Beta, followed by the raw value in
                                            // its own field.
                                            string val = this.FieldNameMap[key];
                                            string valReplaced = string.Empty;

                                            List<string> OldList = new List<string>();

                                            var gd =   new StringBuilder();
                                            bool startBuild = false;
                                            for (int i = 0; i < val.Length - 1; i++ )
                                            {
                                                char ch = val[i];
                                                if (ch == '#')
                                                {
                                                    startBuild = true;
                                                    continue;
                                                }

                                                if (ch == ';')
                                                {
                                                    if (string.Equals(gd.ToString(), "-1"))
                                                    {
                                                        gd.Clear();
                                                        startBuild = false;
                                                    }
                                                    continue;
                                                }

                                                if (ch == '|')
                                                {

                                                    startBuild = false;
                                                    if (!OldList.Contains(gd.ToString()))
                                                        OldList.Add(gd.ToString());
                                                    gd.Clear();
                                                    continue;
                                                }

                                                if(startBuild)
                                                    gd.Append(ch);
                                            }

                                            foreach (var gd1 in OldList)
                                            {
                                                if (string.IsNullOrEmpty(valReplaced))
                                                {
                                                    valReplaced = gd1;
                                                }
                                                else
                                                {
                                                    valReplaced = valReplaced + ";" + gd1;
                                                }
                                            }


                                            var newVal = "Keywords:SW|" +  valReplaced;

                                            try
                                            {
                                                fileListItem["MetaInfo"] = newVal;

                                            }
                                            catch (Exception ex)
                                            {
                                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFileRestore", "RestoreFileSP2010Async", "MetaInfo", ex.Message);

                                                newVal = this.ReplaceInvalidChar(newVal, "MetaInfo", ex.Message, "UpdateFileMetadata-Retry1");
                                                fileListItem["MetaInfo"] = newVal;
                                            }

                                            try
                                            {
                                                fileListItem[key] = this.FieldNameMap[key];
                                                _msKey = key;
                                                continue;
                                            }
                                            catch (Exception ex)
                                            {
                                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFileRestore", "RestoreFileSP2010Async", "MetaInfo1", ex.Message);

                                                var originalValue = this.FieldNameMap[key];
                                                var reSolveValue = this.ReplaceInvalidChar(originalValue, key, ex.Message, "UpdateFileMetadata-Retry2");
                                                fileListItem[key] = reSolveValue;
                                                continue;
                                            }
                                        }

                                        else if (this.FieldDateKinds.ContainsKey(key))
                                        {
                                            // Archived dates are parsed with the archived list's
                                            // locale; a failed parse yields DateTime.MinValue, and
                                            // only Kind changes after parsing: Utc for Created,
                                            // Modified and DiscussionLastUpdated, Local for the
                                            // rest.
                                            CultureInfo culture = new CultureInfo(listMetadataSettings.LocaleID);
                                            DateTime locDT = DateTime.Now;

                                            DateTime.TryParse(this.FieldNameMap[key],
                                                culture, DateTimeStyles.None, out locDT);
                                            if (string.Equals(key, "Created", StringComparison.InvariantCultureIgnoreCase) ||
                                                string.Equals(key, "Modified", StringComparison.InvariantCultureIgnoreCase) ||
                                                string.Equals(key, "DiscussionLastUpdated", StringComparison.InvariantCultureIgnoreCase))

                                                locDT = new DateTime(locDT.Ticks, DateTimeKind.Utc);
                                            else locDT = new DateTime(locDT.Ticks, DateTimeKind.Local);
                                            fileListItem[key] = locDT;
                                            _msKey = key;
                                            continue;
                                        }
                                        else if (this.PendingFieldNames.Contains(key))
                                        {
                                            try
                                            {
                                                // URL values split at #" into URL and quoted
                                                // description, or at a single comma, e.g. u, Home
                                                // gives Url u and Description Home; any other value
                                                // is written raw.
                                                FieldUrlValue _UrlField = new FieldUrlValue();
                                                var _totalString = this.FieldNameMap[key];

                                                string _urlToAssign = _totalString;
                                                string _descriptionAssign = _totalString;
                                                int _indexOfSeparator = _totalString.IndexOf("#\"");
                                                if (_indexOfSeparator != -1 && _indexOfSeparator <= _totalString.Length)
                                                {
                                                    _urlToAssign = _totalString.Substring(0, _indexOfSeparator);
                                                    _descriptionAssign = _totalString.Substring(_indexOfSeparator + 2).Trim();
                                                    _descriptionAssign = _descriptionAssign.Substring(0, _descriptionAssign.Length - 1);

                                                    _UrlField.Url = _urlToAssign;
                                                    _UrlField.Description = _descriptionAssign;
                                                    fileListItem[key] = _UrlField;
                                                }
                                                else if (_totalString.IndexOf(",") != -1 && _totalString.Split(',').Length == 2)
                                                {
                                                    try
                                                    {
                                                        _urlToAssign = _totalString.Split(',')[0];
                                                        _descriptionAssign = _totalString.Split(',')[1].Trim();
                                                    }
                                                    catch (Exception exp1)
                                                    {
                                                        ErrorLogger.GetInstance().WriteError(
                                                                                                Guid.Empty,
                                                                                                "SPFileRestore",
                                                                                                "RestoreFileSP2010Async",
                                                                                                "URLField",
                                                                                                field.InternalName,
                                                                                                exp1.Message);
                                                    }
                                                    _UrlField.Url = _urlToAssign;
                                                    _UrlField.Description = _descriptionAssign;
                                                    fileListItem[key] = _UrlField;


                                                }
                                                else
                                                {
                                                    fileListItem[key] = this.FieldNameMap[key];
                                                }
                                                _msKey = key;
                                                continue;
                                            }
                                            catch (Exception ex)
                                            {
                                                ErrorLogger.GetInstance().WriteError(
                                                                                                Guid.Empty,
                                                                                                "SPFileRestore",
                                                                                                "RestoreFileSP2010Async",
                                                                                                "URLField1",
                                                                                                field.InternalName,
                                                                                                ex.Message);
                                            }
                                        }
                                        else if (field.FieldType == "UserMulti" || field.FieldType == "User")
                                        {
                                            // User fields are resolved through
                                            // RestoreFieldValueResolver and written from its
                                            // awaited Metadata.
                                            try
                                            {
                                                this.ListGuid = new Guid(this.Client.currentItem.Source.SiteID);
                                                this.WebGuid = this.Client.Context.Site.ID;
                                                var metdataSettings = new RestoreFieldValueResolver(key, field, this, fileSystemInfoCache.IsLatestVersion);
                                                fileListItem[key] = await metdataSettings.Metadata;
                                                _msKey = key;
                                                continue;
                                            }
                                            catch (Exception ex)
                                            {
                                                ErrorLogger.GetInstance().WriteError(
                                                                                                        Guid.Empty,
                                                                                                        "SPFileRestore",
                                                                                                        "RestoreFileAsync",
                                                                                                        "Field",
                                                                                                        "Lookup Update",
                                                                                                        field.FieldType,
                                                                                                        field.InternalName,
                                                                                                        ex.Message);
                                            }
                                        }
                                        else if (field.FieldType == "Lookup" || field.FieldType == "LookupMulti" ||
                                            field.FieldType == "LookupWithPicker")
                                        {
                                            // Lookup fields are resolved through SPLookupLiteral
                                            // and written from its awaited Metadata.
                                            try
                                            {
                                                this.ListGuid = new Guid(this.Client.currentItem.Source.SiteID);
                                                this.WebGuid = this.Client.Context.Site.ID;
                                                SPLookupLiteral metdataSettings = new SPLookupLiteral(key, this, field, fileSystemInfoCache.IsLatestVersion);
                                                fileListItem[key] = await metdataSettings.Metadata;
                                                _msKey = key;
                                                continue;
                                            }
                                            catch (Exception ex)
                                            {
                                                ErrorLogger.GetInstance().WriteError(
                                                                                                        Guid.Empty,
                                                                                                        "SPFileRestore",
                                                                                                        "RestoreFileAsync",
                                                                                                        "Field",
                                                                                                        "Lookup Update",
                                                                                                        field.FieldType,
                                                                                                        field.InternalName,
                                                                                                        ex.Message);
                                            }
                                        }
                                        else if (field.FieldType == "TaxonomyFieldType" || field.FieldType == "TaxonomyFieldTypeMulti")
                                        {
                                            // Taxonomy fields take the archived string unchanged.
                                            try
                                            {
                                                _msKey = key;
                                                fileListItem[key] = this.FieldNameMap[key];
                                                continue;
                                            }
                                            catch (Exception ex)
                                            {
                                                ErrorLogger.GetInstance().WriteError(
                                                                                                                Guid.Empty,
                                                                                                                "SPFileRestore",
                                                                                                                "RestoreFileAsync",
                                                                                                                "Field",
                                                                                                                "Taxonomy Update",
                                                                                                                field.FieldType,
                                                                                                                field.InternalName,
                                                                                                                ex.Message);
                                            }
                                        }
                                        else
                                        {
                                            // Any other field takes the raw string, with one retry
                                            // after ReplaceInvalidChar when the write throws.
                                            try
                                            {
                                                fileListItem[key] = this.FieldNameMap[key];
                                                _msKey = key;
                                                continue;
                                            }
                                            catch (Exception ex)
                                            {
                                                ErrorLogger.GetInstance().WriteError(
                                                                                    Guid.Empty,
                                                                                    "SPFileRestore",
                                                                                    "RestoreFileSP2010Async",
                                                                                    "Field",
                                                                                    field.FieldType,
                                                                                    field.InternalName,
                                                                                    ex.Message);

                                                var originalValue = this.FieldNameMap[key];
                                                var reSolveValue = this.ReplaceInvalidChar(originalValue, key, ex.Message, "UpdateFileMetadata-Retry3");
                                                fileListItem[key] = reSolveValue;
                                            }
                                        }
                                    }
                                    else
                                    {
                                        // Empty values clear eligible fields as in the 2013 path;
                                        // here _msKey also records the key, even for a date field,
                                        // which is left as it is.
                                        if (!field.Required && !field.Hidden && !string.Equals(key, "_ModerationStatus", StringComparison.InvariantCultureIgnoreCase) && !string.Equals(key, "_ModerationComments", StringComparison.InvariantCultureIgnoreCase))
                                        {
                                            if (!this.FieldDateKinds.ContainsKey(key))
                                                fileListItem[key] = string.Empty;
                                            _msKey = key;
                                        }
                                    }
                                    field = null;
                                }
                                catch (Exception exm)
                                {
                                    ErrorLogger.GetInstance().WriteError(
                                                                    Guid.Empty,
                                                                    "SPFileRestore",
                                                                    "RestoreFileSP2010Async",
                                                                    "UpdateMetdata-Inner",
                                                                    exm.Message);

                                }
                            }
                            // One Update covers all queued field values; it is sent with the next
                            // round trip of this context.
                            fileListItem.Update();
                        }

                        // Checks the file in with the archived comment, overwriting the current
                        // version, only when it was checked out above.
                        if ((!string.IsNullOrEmpty(_checkInComment)) && _forceCheckout)
                        {
                            fileListItem.Update();
                            _spFile.CheckIn(_checkInComment, CheckinType.OverwriteCheckIn);
                            _spClientContext.Load(fileListItem);
                            await _spClientContext.ExecuteQueryAsync();
                        }

                        // Sends any versioning and moderation change queued in the approval step
                        // together with the field writes.
                        _spList.Update();
                        _spClientContext.Load(fileListItem);
                        await _spClientContext.ExecuteQueryAsync();

                        // Runs only when TargetList's context reports version 2 or less. The
                        // file's item and parent list are reloaded by URL, and _spList now refers
                        // to that reloaded list, which the approval and settings steps below
                        // update.
                        if ((int)this.TargetList.Context.Version <= SharePoint2010Version)
                        {
                            // ExceptionHandlingScope queues a server-side try with empty catch and
                            // finally parts, so server errors raised by the queued try requests
                            // are handled on the server instead of failing the round trip after
                            // the scope.
                            ExceptionHandlingScope _exHandlingScope = new ExceptionHandlingScope(_spClientContext);
                            //Log the catched exceptions in a variable
                            var _fileRelativeUrl = _spFile.ServerRelativeUrl;
                            var _spFiles = _spClientContext.Web.GetFileByServerRelativeUrl(_fileRelativeUrl);
                            var _scopeListItem = _spFiles.ListItemAllFields;
                            _spList = _scopeListItem.ParentList;
                            _spClientContext.Load(_spList);
                            _spClientContext.Load(_scopeListItem);
                            await _spClientContext.ExecuteQueryAsync();
                            using (
                              _exHandlingScope.StartScope())
                            {
                                // Record messages and exceptions the happen inside the try block.
                                using (
                                  _exHandlingScope.StartTry())
                                {
                                    // Inside the scope the file is checked out when the library
                                    // forces checkout, author, editor, Modified and Created are
                                    // set as in the 2013 path, the item is updated and the file
                                    // checked in with the archived comment; all of it goes to the
                                    // server in the round trip after the scope.
                                    if (_forceCheckout) _spFile.CheckOut();

                                    try
                                    {
                                        this.ListGuid = new Guid(this.Client.currentItem.Source.SiteID);
                                        this.WebGuid = this.Client.Context.Site.ID;
                                        // For the latest version, when the archive protocol is not
                                        // Soap, author and editor come from AuthorId and EditorId;
                                        // otherwise from Author and Editor.
                                        if (fileSystemInfoCache.IsLatestVersion && listMetadataSettings.ServerProtocolName != "Soap")
                                        {
                                            var metdataSettings1 = new RestoreFieldValueResolver("AuthorId", this);
                                            fileListItem["Author"] = await metdataSettings1.UserId;

                                            RestoreFieldValueResolver metdataSettings2 = new RestoreFieldValueResolver("EditorId", this);
                                            fileListItem["Editor"] = await metdataSettings2.UserId;
                                        }
                                        else
                                        {
                                            var metdataSettings1 = new RestoreFieldValueResolver("Author", this);
                                            fileListItem["Author"] = await metdataSettings1.UserId;

                                            var metdataSettings2 = new RestoreFieldValueResolver("Editor", this);
                                            fileListItem["Editor"] = await metdataSettings2.UserId;
                                        }
                                        var culture = new CultureInfo(await this.TargetList.ParentWeb.LocaleId);
                                        DateTime locDT = DateTime.Now;


                                        // Values containing ;# keep only the text between the
                                        // first and second '#' before parsing with the target
                                        // web's locale; a missing key throws into the catch below.
                                        string value = this.FieldNameMap["Modified"];
                                        string valueCreated = this.FieldNameMap["Created"];


                                        if (value.Contains(";#")) value = value.Split(new char[] { '#' })[1];
                                        if (valueCreated.Contains(";#")) valueCreated = valueCreated.Split(new char[] { '#' })[1];
                                        DateTime.TryParse(value,
                                            culture, DateTimeStyles.None, out locDT);
                                        fileListItem["Modified"] = locDT;
                                        DateTime.TryParse(valueCreated,
                                            culture, DateTimeStyles.None, out locDT);
                                        fileListItem["Created"] = locDT;

                                        if (string.IsNullOrEmpty(_msKey))
                                            _msKey = "Modified";
                                    }
                                    catch (Exception ex)
                                    {
                                        ErrorLogger.GetInstance().WriteError(
                                                                        Guid.Empty,
                                                                        "SPFileRestore",
                                                                        "RestoreFile2010Async",
                                                                        "Modified values",
                                                                        ex.Message);
                                    }
                                    fileListItem.Update();
                                    if (_forceCheckout) _spFile.CheckIn(_checkInComment, CheckinType.OverwriteCheckIn);
                                }
                                using (
                                  _exHandlingScope.StartCatch())
                                {
                                }
                                using (
                                  _exHandlingScope.StartFinally())
                                {
                                }
                            }
                            // Sends the scope and reloads the item it refers to.
                            _spClientContext.Load(_scopeListItem);
                            await _spClientContext.ExecuteQueryAsync();
                            _exHandlingScope = null;
                            _scopeListItem = null;
                        }

                        #region "Restore Approval Status And Version History"
                        // Approval restore as in the 2013 path: code 0 switches moderation and
                        // versioning back on, codes 2 and 3 on a versioned library with minor
                        // versions do nothing, and any other code is written to the item with its
                        // comment.
                        if ((_preserveVersions || _enableApproval) && _approvalStatus != -1)
                        {
                            if (_approvalStatus == 0)
                            {
                                #region "Restore Versions"
                                _spList.EnableModeration = _enableApproval;
                                _spList.EnableVersioning = _enableVersioning;
                                _spList.EnableMinorVersions = _enableMinorVerson;

                                _spList.Update();
                                await _spClientContext.ExecuteQueryAsync();
                                #endregion
                            }
                            else if (_approvalStatus == 2 && _enableVersioning && _enableMinorVerson || _approvalStatus == 3 && _enableVersioning && _enableMinorVerson)
                            {
                                #region "Restore Content"
                                /// No need to do anything as the approval status is pending. No need to restore OverrideCheckin Status.
                                #endregion
                            }
                            else
                            {
                                #region "Restore Content"
                                try
                                {
                                    fileListItem["_ModerationStatus"] = _approvalStatus;
                                    if (this.FieldNameMap.FirstOrDefault(s => string.Equals(s.Key, "_ModerationComments", StringComparison.InvariantCultureIgnoreCase)).Key != null)
                                        fileListItem["_ModerationComments"] = this.FieldNameMap["_ModerationComments"];
                                }
                                catch (Exception _exw)
                                {
                                    // When writing the status throws, an empty archived comment is
                                    // written as an empty string and any other comment as it
                                    // stands.
                                    if (string.IsNullOrEmpty(this.FieldNameMap["_ModerationComments"]))
                                    {
                                        fileListItem["_ModerationComments"] = "";
                                    }
                                    else
                                    {
                                        _status1 = this.FieldNameMap["_ModerationComments"];
                                        fileListItem["_ModerationComments"] = _status1;
                                    }
                                }

                                fileListItem.Update();
                                await _spClientContext.ExecuteQueryAsync();
                                #endregion
                            }
                        }
                        #endregion



                        // The four original settings are written back on every successful run.
                        _spList.EnableModeration = _enableApproval;
                        _spList.EnableVersioning = _enableVersioning;
                        _spList.EnableMinorVersions = _enableMinorVerson;
                        _spList.ForceCheckout = _forceCheckout;
                        _spList.Update();
                        await _spClientContext.ExecuteQueryAsync();

                        // SyncState takes the new item's ID when the loaded item has one.
                        if (fileListItem != null && fileListItem["ID"] != null) this.SyncState = fileListItem.Id;
                        fileStream.Dispose();
                        fileStream = null;
                        webServerRelativeUrl = null;
                        fileListItem = null;
                        _queriedFields = null;
                    }
                    catch (ServerException _excp)
                    {
                        // Each catch logs, marks the file Failed and, once settings were read,
                        // writes the original four back; an exception in that write-back skips the
                        // status update and is logged by the outer catch.
                        hasError = false;
                        ErrorLogger.GetInstance().WriteError(
                                                        Guid.Empty,
                                                        "SPFileRestore",
                                                        "RestoreFileSP2010Async",
                                                        "ServerException",
                                                        fileSystemInfoCache.FullName,
                                                        _excp.Message);

                        if (_settingsRead)
                        {
                            _spList.ForceCheckout = _forceCheckout;
                            _spList.EnableModeration = _enableApproval;
                            _spList.EnableVersioning = _enableVersioning;
                            _spList.EnableMinorVersions = _enableMinorVerson;
                            _spList.Update();
                            await _spClientContext.ExecuteQueryAsync();
                        }

                    }
                    catch (WebException _webExecp)
                    {
                        hasError = false;
                        ErrorLogger.GetInstance().WriteError(
                                                        Guid.Empty,
                                                        "SPFileRestore",
                                                        "RestoreFileSP2010Async",
                                                        "WebException",
                                                        fileSystemInfoCache.FullName,
                                                        _webExecp.Message);

                        if (_settingsRead)
                        {
                            _spList.ForceCheckout = _forceCheckout;
                            _spList.EnableModeration = _enableApproval;
                            _spList.EnableVersioning = _enableVersioning;
                            _spList.EnableMinorVersions = _enableMinorVerson;
                            _spList.Update();
                            await _spClientContext.ExecuteQueryAsync();
                        }
                    }
                    catch (Exception _exp)
                    {
                        hasError = false;
                        if (_settingsRead)
                        {
                            _spList.ForceCheckout = _forceCheckout;
                            _spList.EnableModeration = _enableApproval;
                            _spList.EnableVersioning = _enableVersioning;
                            _spList.EnableMinorVersions = _enableMinorVerson;
                            _spList.Update();
                            await _spClientContext.ExecuteQueryAsync();
                        }
                        ErrorLogger.GetInstance().WriteError(
                                                        Guid.Empty,
                                                        "SPFileRestore",
                                                        "RestoreFileSP2010Async",
                                                        "Error - Occurred",
                                                        fileSystemInfoCache.FullName,
                                                        _exp.Message);
                    }

                    // Reports Done or Failed at the URL built above and disposes the stream if the
                    // main block did not.
                    this.UpdateRestoreStatusAsync(fileSystemInfoCache, hasError ? RestoreStatus.Done : RestoreStatus.Failed, RestoreItemType.File, _fileRel);
                    _spList = null;
                    _spFile = null;
                    _checkInComment = null;
                    _filePath = null;
                    _fileName = null;
                    if (fileStream != null) fileStream.Dispose();
                    _fileRel = null;
                    _msKey = null;
                    listMetadataSettings = null;
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(
                                                Guid.Empty,
                                                "SPFileRestore",
                                                "RestoreFileSP2010Async",
                                                "Context-Error",
                                                ex.Message);
            }
        }

        /// <summary>
        /// PrepareMetadata runs before the target URL is checked and cleared, so the target list's
        /// fields are requested before any upload starts.
        /// </summary>
        private async Task<bool> BeginRestoreAsync()
        {
            //Verify if the file exists
            try
            {
                // Fills PendingFieldNames and FieldDateKinds from the target list's fields; its
                // own failures are logged inside it.
                await this.PrepareMetadata();
                // CheckFileExistsAsync deletes an existing file at the target URL and returns true
                // only when that delete failed.
                if (await this.CheckFileExistsAsync())
                {
                    return false;
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(
                                                    Guid.Empty,
                                                    "SPFileRestore",
                                                    "BeginRestoreAsync",
                                                    ex.Message);
            }
            // True unless an existing file could not be deleted; an exception is only logged.
            return true;
        }
        #endregion
        #endregion

        #region "Private Methods"
        /// <summary>
        /// Deletes any file already at the target URL so the upload starts clean. When the delete
        /// fails, the file is marked Ignored and true is returned, which stops the restore.
        /// </summary>
        private async Task<bool> CheckFileExistsAsync()
        {
            // Stays false on every path; only the failed delete returns true, directly.
            var fileExists = false;
            try
            {
                var fileRel = string.Empty;
                var fileName = this.FileInfoCache.ArchiveEntity.Name;

                // Built exactly as in the upload methods, so the check and delete target the URL
                // the upload will write to.
                var listUrl = await this.TargetList.ServerRelativeUrl;
                if (string.IsNullOrEmpty(this.RestoreUrl))
                {
                    fileRel = listUrl.TrimEnd('/') + "/" + fileName;
                }
                else
                {
                    fileRel = listUrl.TrimEnd('/') + "/" + this.RestoreUrl.TrimEnd('/') + "/" + fileName;
                }

                // "Check For File and Delete It
                var fileAvilable = await this.CheckFileLockAsync(fileRel.TrimEnd('/'));

                // A false result from CheckFileLockAsync means no delete is attempted and the
                // method returns false.
                if (fileAvilable)
                {
                    var delFlag = await this.DeleteFileAsync(fileRel);
                    if (!delFlag)
                    {
                        // A failed delete records the file as Ignored at its URL before the
                        // restore is stopped.
                        this.UpdateRestoreStatusAsync(
                                            this.FileInfoCache,
                                            RestoreStatus.Ignored,
                                            RestoreItemType.File,
                                            fileRel);
                        // Returns true only on this path, so BeginRestoreAsync stops the restore.
                        return true;
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(
                                            Guid.Empty,
                                            "SPFileRestore",
                                            "CheckFileExistsAsync",
                                            ex.Message);
                fileExists = false;
            }
            return fileExists;
        }

        /// <summary>
        /// Deletes the file at a server-relative URL in a fresh client context; returns true when
        /// the delete round trip succeeds and false, with the error logged, when anything throws.
        /// </summary>
        private async Task<bool> DeleteFileAsync(string relativeUrl)
        {
            bool delSuccess = false;
            try
            {
                using (ClientContext clientContext = this.CreateSiteClientContext())
                {
                    clientContext.Web.GetFileByServerRelativeUrl(relativeUrl).DeleteObject();
                    await clientContext.ExecuteQueryAsync();
                    delSuccess = true;
                }
            }
            catch(Exception ex)
            {
                delSuccess = false;
                ErrorLogger.GetInstance().WriteError(
                                            Guid.Empty,
                                            "SPFileRestore",
                                            "DeleteFileAsync",
                                            ex.Message);
            }
            return delSuccess;
        }

        /// <summary>
        /// Removes file-system and system keys from FieldNameMap so the field loop never tries to
        /// write them to the new item; it has to run after FieldNameMap is loaded and before the
        /// loop. ID is among them, so the item ID later read into SyncState comes only from the
        /// server.
        /// </summary>
        private void RemoveFileFieldsBeforeUpdate()
        {
            //Remove Unwanted fields
            try
            {
                this.FieldNameMap.Remove("FileLeafRef");
                this.FieldNameMap.Remove("FSObjType");
                this.FieldNameMap.Remove("BaseName");
                this.FieldNameMap.Remove("PreviewOnForm");
                this.FieldNameMap.Remove("FileType");
                this.FieldNameMap.Remove("ImageSize");
                this.FieldNameMap.Remove("Merge");
                this.FieldNameMap.Remove("ReLink");
                this.FieldNameMap.Remove("ContentType");
                this.FieldNameMap.Remove("DocIcon");
                this.FieldNameMap.Remove("ID");
                this.FieldNameMap.Remove("AttachmentFiles");
            }
            catch(Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(
                                            Guid.Empty,
                                            "SPFileRestore",
                                            "UpdateMetadata",
                                            ex.Message);
            }
        }
        /// <summary>
        /// Adds the internal name of every URL-type field of the target list to PendingFieldNames,
        /// once each; the field loop sends those keys to its URL parsing branch.
        /// </summary>
        private async void SetURLFields()
        {
            try
            {
                // The target list's field definitions, awaited from the cache.
                var _queriedFields = await this.TargetList.Fields;
                foreach (var field in _queriedFields)
                {
                    if (field.FieldType == "URL")
                    {
                        if (!this.PendingFieldNames.Contains(field.InternalName))
                            this.PendingFieldNames.Add(field.InternalName);
                    }
                }
            }
            catch (Exception ex) 
            {
                ErrorLogger.GetInstance().WriteError(
                                            Guid.Empty,
                                            "SPFileRestore",
                                            "SetURLFields",
                                            ex.Message);
            }
        }

        /// <summary>
        /// Records every DateTime and publishing schedule date field of the target list in
        /// FieldDateKinds with Utc kind, skipping names already present. The field loop uses only
        /// key membership, not the stored kind, to choose its date branch and to keep date fields
        /// from being cleared.
        /// </summary>
        private async void SetDateTimeList()
        {
            try
            {
                var _queriedFields = await this.TargetList.Fields;
                foreach (var field in _queriedFields)
                {
                    if (field.FieldType == "DateTime" || field.FieldType == "PublishingScheduleStartDateFieldType" || field.FieldType == "PublishingScheduleEndDateFieldType")
                    {
                        if (!this.FieldDateKinds.ContainsKey(field.InternalName))
                            this.FieldDateKinds.Add(field.InternalName, DateTimeKind.Utc);
                    }
                }
            }
            catch(Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(
                                            Guid.Empty,
                                            "SPFileRestore",
                                            "SetDateTimeList",
                                            ex.Message);
            }
        }



        /// <summary>
        /// Awaits the target list's fields once, then calls the two fillers for PendingFieldNames
        /// and FieldDateKinds; a failure is logged and the restore goes on with whatever those
        /// collections hold.
        /// </summary>
        private async Task PrepareMetadata()
        {
            try
            {
                await this.TargetList.Fields;
                this.SetURLFields();
                this.SetDateTimeList();
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(
                                            Guid.Empty,
                                            "SPFileRestore",
                                            "PrepareMetadata",
                                            ex.Message);
            }
        }
        /// <summary>
        /// Convert Stream Into Bytes
        /// </summary>
        private byte[] ConvertStreamToByteBuffer(System.IO.FileStream fileStream)
        {
            using (FileStream fs = fileStream)
            {
                // Rewinds to the start and reads until the whole length is in the buffer, because
                // a single Read may return fewer bytes than requested; the using block disposes
                // the caller's stream when it ends. Convert.ToInt32 limits the length to int
                // range, far above the 2,090,000-byte limit the caller checks first.
                fs.Position = 0;
                byte[] buffer = new byte[fs.Length];
                int totalBytesRead = 0;
                while (totalBytesRead < fs.Length)
                    totalBytesRead += fs.Read(buffer, totalBytesRead, Convert.ToInt32(fs.Length) - totalBytesRead);
                return buffer;
            }
        }

        /// <summary>
        /// Maps archived moderation text to the approval code used by both upload methods: digits 0
        /// to 4 map to themselves, Approved to 0, Rejected and Denied to 1, Pending to 2, Draft to
        /// 3 and Scheduled to 4. Matching is exact and case-sensitive, so pending in lower case, an
        /// empty string or any unknown text falls to the default 2.
        /// </summary>
        private int GetModerationStatus(string valueStatus)
        {
            var status = -1;
            switch(valueStatus)
            {
                case "0":
                    {
                        status = 0;
                        break;
                    }
                case "1":
                    {
                        status = 1;
                        break;
                    }
                case "2":
                    {
                        status = 2;
                        break;
                    }
                case "3":
                    {
                        status = 3;
                        break;
                    }
                case "4":
                    {
                        status = 4;
                        break;
                    }
                case "Approved":
                    {
                        status = 0;
                        break;
                    }
                case "Rejected":
                    {
                        status = 1;
                        break;
                    }
                case "Denied":
                    {
                        status = 1;
                        break;
                    }
                case "Pending":
                    {
                        status = 2;
                        break;
                    }
                case "Draft":
                    {
                        status = 3;
                        break;
                    }
                case "Scheduled":
                    {
                        status = 4;
                        break;
                    }
                default:
                    {
                        status = 2;
                        break;
                    }
            }
            return status;
        }
        
        /// <summary>
        /// Used as a single retry after a failed field write. When the error message contains
        /// invalid character, every character XmlConvert.IsXmlChar rejects is replaced by a space,
        /// e.g. a value with an embedded U+0001 keeps its text with a space in that place; any
        /// other message returns the input unchanged. Exceptions are logged and the input is
        /// returned as it stands.
        /// </summary>
        private string ReplaceInvalidChar(string input, string key, string reason, string source)
        {
            try
            {
                if (reason.Contains("invalid character"))
                {
                    try
                    {
                        var invalidChars = input.Where
                                        (c => !System.Xml.XmlConvert.IsXmlChar(c)).ToArray();
                        var invalids = new string(invalidChars);
                        for (int i = 0; i < invalids.Length; i++)
                        {
                            var inv = invalids[i];
                            input = input.Replace(inv, ' ');
                        }
                    }
                    catch (Exception exp2)
                    {
                        ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFileRestore", "ReplaceInvalidChar - Inner", "", exp2.Message);

                    }

                }
            }
            catch (Exception exp)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFileRestore", "ReplaceInvalidChar", exp.Message);
            }
            return input;
        }

        /// <summary>
        /// Returns true in every case.
        /// </summary>
        private bool IsCheckRequired()
        {
            return true;
        }

    }
}
#endregion
