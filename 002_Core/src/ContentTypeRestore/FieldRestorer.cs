/*
 * Restores archived list columns into a target SharePoint list and records how each one went.
 * RestoreFieldsAsync first runs CreateFieldsAsync, which filters the archived fields, rewrites
 * each schema through GetFieldSchemaAsync so its list, web and term-store ids point at the target,
 * and adds the column to the list or, for site columns, to the web. Lookup, taxonomy, BCS and
 * calculated columns whose references can't be resolved can fall back to a plain text column.
 * Outcomes are stored in versAddedDic as 1 or -1, and MapFieldsAsync then pairs those entries with
 * the target list's fields by display name for _elementCreator. The taxonomy helpers read term
 * stores through the taxonomy client API and create missing groups, term sets and terms from
 * archived XML.
 */
using Core;
using Core.Archive;
using Core.FileSystem;
using Core.Restore;
using Core.Restore.Models;
using Diagnostics2;
using Microsoft.SharePoint.Client;
using Microsoft.SharePoint.Client.Taxonomy;
using System;
using Pelvera.SharePoint.Core;
using System.Collections.Generic;
using System.Xml.Linq;
using System.Xml.XPath;
using System.IO;
using System.Xml;
using System.Linq;
using System.Threading.Tasks;

namespace ContentTypeRestore
{
    internal partial class FieldRestorer
    {
        /// <summary>
        /// Supplies client contexts, the cached target web, the archived list caches, the restore
        /// settings and the fallback options read while creating columns.
        /// </summary>
        private readonly RestoreClient _client;
        /// <summary>
        /// Only its source type is read here. A Web source makes lookup columns resolve their
        /// target list from the archived lists of the whole web.
        /// </summary>
        private readonly RestoreItem _restoreItem;
        /// <summary>
        /// Receives per-column restore statuses, the columns that fell back to text, and the final
        /// field mappings.
        /// </summary>
        private readonly SiteElementCreator _elementCreator;
        /// <summary>
        /// Holds each archived field handled in the current restore: 1 when it was created or
        /// accounted for, -1 when its schema or creation failed. CreateFieldsAsync fills it, and
        /// IsTaxonomyHiddenNoteField reads it while that loop is still running. MapFieldsAsync
        /// copies it into mappings, and it is cleared afterwards so one instance can restore
        /// several lists in turn.
        /// </summary>
        private Dictionary<ArchiveFieldCache, int> versAddedDic = new Dictionary<ArchiveFieldCache, int>();


        /// <summary>
        /// Only stores the collaborators; no remote call is made until RestoreFieldsAsync runs.
        /// </summary>
        public FieldRestorer(RestoreClient client, RestoreItem item, SiteElementCreator elementCreator)
        {
            _client = client;
            _restoreItem = item;
            _elementCreator = elementCreator;
        }

        /// <summary>
        /// Entry point for one list: the key is the target list id and the value is the archived
        /// list. Creation must finish before mapping, because mapping reads versAddedDic and the
        /// target list's fields after the columns were added. Clearing afterwards keeps this list's
        /// results from being mapped, or matched as taxonomy parents, for the next list.
        /// </summary>
        internal async Task RestoreFieldsAsync(KeyValuePair<Guid, Core.Archive.ArchiveListCache> preparedItem)
        {
            try
            {
                await CreateFieldsAsync(preparedItem);
                await MapFieldsAsync(preparedItem.Key);
                versAddedDic.Clear();
            }
            catch (Exception ex)
            {
                // Failures are logged with the target list id, so the method doesn't throw to its
                // caller.
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFieldRestore", preparedItem.Key.ToString(), "ExecuteAsync", ex.Message);
            }
        }

        private async Task MapFieldsAsync(Guid targetId)
        {
            try
            {
                // The target web and list are fetched and mounted from the cached context after
                // creation has run, and only then are their fields read.
                SPWebCache targetWeb = await _client.Context.GetWebAsync(_client.Context.Web.Url);
                await targetWeb.MountAsync();
                SPListCache targetList = await targetWeb.GetListByIdAsync(targetId);
                await targetList.MountAsync();

                IList<SPFieldCache> targetFields = await targetList.Fields;

                foreach (var item in versAddedDic)
                {
                    // Matching here is by display name, ignoring case, while creation matched by
                    // internal name. An entry with no target field of that display name gets no
                    // mapping, and with several matches the first wins. For example, an archived
                    // "Unit Price" field recorded as -1 still maps to a target column shown as
                    // "unit price", carrying ActionResult -1.
                    var targetField = targetFields.FirstOrDefault(c => string.Equals(c.DisplayName, item.Key.DisplayName, StringComparison.InvariantCultureIgnoreCase));
                    if (targetField != null)
                    {
                        MappedFieldCache objField = new MappedFieldCache();
                        // ActionResult carries the 1 or -1 recorded during creation.
                        objField.ActionResult = item.Value;
                        objField.ArchiveFieldCache = item.Key;
                        objField.SPFieldCache = targetField;
                        _elementCreator.RestoreFields.AllMappedFields.Add(objField);
                    }

                }


            }
            catch (Exception ex)
            {
                // Any failure while loading the target or walking the entries is logged with the
                // target id, and mappings already added stay in AllMappedFields.
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFieldRestore", "MapFieldsAsync", targetId.ToString(), ex.Message);
            }

        }

        #region CreateFields
        /// <summary>
        /// Runs the creation pass for one list. A CSOM context loads the target list by id, and the
        /// archived fields are walked only if that load succeeds or the id is empty. For each field
        /// the loop filters, skips columns already on the list by internal name, rewrites the
        /// schema and queues AddFieldAsXml on the web or the list. It then executes the query right
        /// away, so a server failure is tied to that one field and recorded as -1.
        /// </summary>
        private async Task CreateFieldsAsync(KeyValuePair<Guid, ArchiveListCache> preparedItem)
        {
            try
            {
                Guid targetID = preparedItem.Key;
                ArchiveListCache archiveList = preparedItem.Value;

                using (ClientContext targetClientContext = _client.CreateClientContext())
                {
                    // Starts true, so an empty targetID skips the lookup and still processes
                    // fields with targetList left null. It turns false only when loading the list
                    // by id throws, and then no field is processed.
                    bool fallbackline = true;
                    Microsoft.SharePoint.Client.Web targetWeb = targetClientContext.Web;
                    List targetList = null;
                    if (!targetID.Equals(Guid.Empty))
                    {
                        try
                        {
                            targetClientContext.Load(targetWeb);
                            targetClientContext.Load(targetWeb.Lists);
                            await targetClientContext.ExecuteQueryAsync();
                            // GetById is only queued, so the second ExecuteQueryAsync is where an
                            // unknown list id throws.
                            targetList = targetWeb.Lists.GetById(targetID);
                            targetClientContext.Load(targetList);
                            await targetClientContext.ExecuteQueryAsync();
                        }
                        catch (Exception)
                        {
                            fallbackline = false;
                        }
                    }

                    if (fallbackline)
                    {
                        // Two views of the target are used: the cached list from _client.Context
                        // for reading existing fields and rewriting schemas, and the CSOM
                        // targetWeb and targetList for adding columns.
                        var archFields = await archiveList.Fields;
                        SPListCache targetListCache = await (await _client.Context.GetWebAsync(_client.Context.Web.Url)).GetListByIdAsync(targetID);
                        await targetListCache.MountAsync();
                        IList<SPFieldCache> targetListFields = await targetListCache.Fields;
                        // Web-level fields are read so a site column already present on the web is
                        // not added to it again.
                        List<SPFieldCache> targetWebFields = await targetListCache.ParentWeb.Fields;

                        // Iterates over a copy of the archived field collection.
                        foreach (var archiveField in archFields.ToList())
                        {
                            // This is the filtering step. A field whose schema has a BdcField
                            // attribute goes straight to creation. Otherwise, a note field paired
                            // with an already recorded taxonomy field is recorded as 1 and
                            // skipped, unless it is user-defined and visible, in which case it is
                            // created like any other field. A remaining field that is built-in or
                            // hidden is skipped and not recorded at all.
                            if (!IsBlockedFieldForFallback(archiveField))
                            {
                                // Depends on order: the note is recognised only when its taxonomy
                                // field was recorded earlier in this loop with a value other than
                                // -1. If the note comes first in the archived fields, it is
                                // treated as an ordinary field.
                                if (IsTaxonomyHiddenNoteField(archiveField))
                                {
                                    if (!(archiveField.IsUserDefined && !archiveField.Hidden))
                                    {
                                        versAddedDic.Add(archiveField, 1);
                                        continue;
                                    }
                                }
                                else if (!archiveField.IsUserDefined || archiveField.Hidden)
                                {
                                    continue;
                                }
                            }

                            // A column already on the target list with the same internal name,
                            // ignoring case, is left as it is and not recorded, so it gets no
                            // mapping later.
                            if (targetListFields.FirstOrDefault((SPFieldCache c) => string.Equals(c.InternalName, archiveField.InternalName, StringComparison.InvariantCultureIgnoreCase)) != null)
                            {
                                continue;
                            }

                            try
                            {
                                string fieldSchema = archiveField.SchemaXml;
                                // Both values are fixed here, so of the four AddFieldAsXml
                                // branches below, only the one with addToDefaultView true and
                                // AddFieldOptions.AddFieldToDefaultView runs: "True" selects the
                                // outer branch and "False" its else.
                                string adXmlAllowPrefetch = "True";
                                string doNotAllowMultiValuesValue = "False";
                                // True means the column is created on the web instead of the list
                                // and then passed to AddFieldAsync after it is created.
                                bool fillTheNameFromPrefixInLineCols = IsSiteField(archiveList, archiveField);


                                // Lookup, taxonomy, BCS and calculated columns share one pattern,
                                // where an empty rewritten schema means a reference could not be
                                // resolved. If the matching fallback option is on and a text
                                // column is created, the field is marked Done with a warning,
                                // added to FallBackFields and recorded as 1, and the loop moves
                                // on. Otherwise it is marked Failed and reaches the empty-schema
                                // check below, which records -1.
                                if (archiveField.FieldType == "Lookup" || archiveField.FieldType == "LookupMulti" || archiveField.FieldType == "LookupWithPicker")
                                {
                                    try
                                    {
                                        fieldSchema = await GetFieldSchemaAsync(archiveField, targetListCache, fillTheNameFromPrefixInLineCols);
                                        if (string.Equals(fieldSchema, string.Empty))
                                        {
                                            bool isCreated = false;
                                            // A null FallBackOptions acts as every fallback
                                            // switched off.
                                            var fallBackOptions = _client.currentItem.Target.FallBackOptions;
                                            if (fallBackOptions != null)
                                            {
                                                if (fallBackOptions.LookupFieldFallback)
                                                {
                                                    isCreated = await CreateSingleLineOfTextFieldAsync(archiveList, archiveField);
                                                    if (isCreated)
                                                    {
                                                        // The warning names the column twice and states it
                                                        // now exists as single line of text, with status
                                                        // Done rather than Failed.
                                                        string fieldCreatedByWarning = "Lookup column [" + archiveField.DisplayName + "] failed to restore. Cannot find reference lookup list in target SharePoint. Column [" + archiveField.DisplayName + "] created as 'Single line of text' type";
                                                        _elementCreator.UpdateRestoreStatus(archiveField, RestoreStatus.Done, fieldCreatedByWarning);
                                                        _elementCreator.RestoreFields.FallBackFields.Add(archiveField);
                                                        versAddedDic.Add(archiveField, 1);
                                                        continue;
                                                    }
                                                }
                                            }

                                            if (!isCreated)
                                            {
                                                string error = ("Lookup column [" + archiveField.DisplayName + "] failed to restore. Cannot find reference lookup list in target SharePoint");
                                                _elementCreator.UpdateRestoreStatus(archiveField, RestoreStatus.Failed, error);
                                            }
                                        }
                                    }
                                    catch (Exception)
                                    {
                                    }
                                }
                                else if (archiveField.FieldType == "TaxonomyFieldType" || archiveField.FieldType == "TaxonomyFieldTypeMulti")
                                {
                                    // This branch has no local catch, so anything thrown goes to
                                    // the per-field catch below, which records -1.
                                    fieldSchema = await GetFieldSchemaAsync(archiveField, targetListCache, fillTheNameFromPrefixInLineCols);
                                    if (string.Equals(fieldSchema, string.Empty))
                                    {
                                        bool isCreated = false;
                                        var fallBackOptions = _client.currentItem.Target.FallBackOptions;
                                        if (fallBackOptions != null)
                                        {
                                            if (fallBackOptions.TaxonomyFieldFallback)
                                            {
                                                isCreated = await CreateSingleLineOfTextFieldAsync(archiveList, archiveField);
                                                if (isCreated)
                                                {
                                                    string fieldCreatedByWarning = "Taxonomy column [" + archiveField.DisplayName + "] failed to restore. Unable to find term store or term set in target SharePoint. Column [" + archiveField.DisplayName + "] created as 'Single line of text' type";
                                                    _elementCreator.UpdateRestoreStatus(archiveField, RestoreStatus.Done, fieldCreatedByWarning);
                                                    _elementCreator.RestoreFields.FallBackFields.Add(archiveField);
                                                    versAddedDic.Add(archiveField, 1);
                                                    continue;
                                                }
                                            }
                                        }

                                        if (!isCreated)
                                        {
                                            string error = ("Taxonomy column [" + archiveField.DisplayName + "] failed to restore. Unable to find term store or term set in target SharePoint");
                                            _elementCreator.UpdateRestoreStatus(archiveField, RestoreStatus.Failed, error);
                                        }
                                    }
                                }
                                else if (archiveField.FieldType == "BusinessData")
                                {
                                    fieldSchema = await GetFieldSchemaAsync(archiveField, targetListCache, fillTheNameFromPrefixInLineCols);
                                    if (string.Equals(fieldSchema, string.Empty))
                                    {
                                        bool isCreated = false;
                                        var fallBackOptions = _client.currentItem.Target.FallBackOptions;
                                        if (fallBackOptions != null)
                                        {
                                            if (fallBackOptions.BCSFieldFallback)
                                            {
                                                isCreated = await CreateSingleLineOfTextFieldAsync(archiveList, archiveField);
                                                if (isCreated)
                                                {
                                                    string fieldCreatedByWarning = "BCS column" + "[" + archiveField.DisplayName + "] failed to restore. " + "Column [" + archiveField.DisplayName + "] created as 'Single line of text' type";
                                                    _elementCreator.UpdateRestoreStatus(archiveField, RestoreStatus.Done, fieldCreatedByWarning);
                                                    _elementCreator.RestoreFields.FallBackFields.Add(archiveField);
                                                    versAddedDic.Add(archiveField, 1);
                                                    continue;
                                                }
                                            }
                                        }

                                        if (!isCreated)
                                        {
                                            string error = "BCS column " + "[" + archiveField.DisplayName + "] failed to restore.";
                                            _elementCreator.UpdateRestoreStatus(archiveField, RestoreStatus.Failed, error);
                                        }
                                    }
                                }
                                else if (archiveField.FieldType == "Calculated")
                                {
                                    // For calculated columns the schema comes back empty when
                                    // there is no FieldRefs element or parsing fails. A referenced
                                    // field that can't be matched only sets a Failed status, and
                                    // the schema is still returned.
                                    fieldSchema = await GetFieldSchemaAsync(archiveField, targetListCache, fillTheNameFromPrefixInLineCols);
                                    if (string.Equals(fieldSchema, string.Empty))
                                    {
                                        bool isCreated = false;
                                        var fallBackOptions = _client.currentItem.Target.FallBackOptions;
                                        if (fallBackOptions != null)
                                        {
                                            if (fallBackOptions.CalculatedFieldFallback)
                                            {
                                                isCreated = await CreateSingleLineOfTextFieldAsync(archiveList, archiveField);
                                                if (isCreated)
                                                {
                                                    string fieldCreatedByWarning = "Calculated column " + "[" + archiveField.DisplayName + "] failed to restore. " + "Column [" + archiveField.DisplayName + "] created as 'Single line of text' type";
                                                    _elementCreator.UpdateRestoreStatus(archiveField, RestoreStatus.Done, fieldCreatedByWarning);
                                                    _elementCreator.RestoreFields.FallBackFields.Add(archiveField);
                                                    versAddedDic.Add(archiveField, 1);
                                                    continue;
                                                }
                                            }
                                        }

                                        if (!isCreated)
                                        {
                                            string error = "Calculated column " + "[" + archiveField.DisplayName + "] failed to restore. " + "Check the formula to restore.";
                                            _elementCreator.UpdateRestoreStatus(archiveField, RestoreStatus.Failed, error);
                                        }
                                    }
                                }
                                else
                                {
                                    // Other types only get SourceID rewritten and, for site
                                    // columns, Version removed.
                                    fieldSchema = await GetFieldSchemaAsync(archiveField, targetListCache, fillTheNameFromPrefixInLineCols);
                                }



                                // Also reached after a failed lookup, taxonomy, BCS or calculated
                                // branch. Recording -1 lets MapFieldsAsync report the failure and
                                // keeps IsTaxonomyHiddenNoteField from treating this field as a
                                // taxonomy parent.
                                if (string.IsNullOrEmpty(fieldSchema))
                                {
                                    versAddedDic.Add(archiveField, -1);
                                    continue;
                                }

                                // Site columns go to the web's field collection and list columns
                                // to the list's. An exception from AddFieldAsXml is only logged
                                // here, since the add is queued and a server rejection surfaces at
                                // the ExecuteQueryAsync that follows.
                                if (fillTheNameFromPrefixInLineCols)
                                {
                                    // When the web already has a column with this internal name,
                                    // nothing is added, yet the field is still recorded as 1 and
                                    // passed to AddFieldAsync below.
                                    if (targetWebFields.FirstOrDefault((SPFieldCache c) => string.Equals(c.InternalName, archiveField.InternalName, StringComparison.InvariantCultureIgnoreCase)) == null)
                                    {
                                        try
                                        {
                                            if (string.Equals(adXmlAllowPrefetch, "True"))
                                            {
                                                if (string.Equals(doNotAllowMultiValuesValue, "True"))
                                                {
                                                    targetWeb.Fields.AddFieldAsXml(fieldSchema, true, AddFieldOptions.AddToAllContentTypes);
                                                }
                                                else
                                                {
                                                    targetWeb.Fields.AddFieldAsXml(fieldSchema, true, AddFieldOptions.AddFieldToDefaultView);
                                                }
                                            }
                                            else if (string.Equals(doNotAllowMultiValuesValue, "True"))
                                            {
                                                targetWeb.Fields.AddFieldAsXml(fieldSchema, false, AddFieldOptions.AddToAllContentTypes);
                                            }
                                            else
                                            {
                                                targetWeb.Fields.AddFieldAsXml(fieldSchema, false, AddFieldOptions.DefaultValue);
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                            ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFieldRestore", "CreateFieldsAsync", "Unable to create site column", archiveField.InternalName, ex.Message);
                                        }
                                    }
                                }
                                else
                                {
                                    try
                                    {
                                        if (string.Equals(adXmlAllowPrefetch, "True"))
                                        {
                                            if (string.Equals(doNotAllowMultiValuesValue, "True"))
                                            {
                                                targetList.Fields.AddFieldAsXml(fieldSchema, true, AddFieldOptions.AddToAllContentTypes);
                                            }
                                            else
                                            {
                                                targetList.Fields.AddFieldAsXml(fieldSchema, true, AddFieldOptions.AddFieldToDefaultView);
                                            }
                                        }
                                        else if (string.Equals(doNotAllowMultiValuesValue, "True"))
                                        {
                                            targetList.Fields.AddFieldAsXml(fieldSchema, false, AddFieldOptions.AddToAllContentTypes);
                                        }
                                        else
                                        {
                                            targetList.Fields.AddFieldAsXml(fieldSchema, false, AddFieldOptions.DefaultValue);
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFieldRestore", "CreateFieldsAsync", "Unable to create list column", archiveField.InternalName, ex.Message);
                                    }
                                }



                                // Executing per field sends the queued add now. If the server
                                // rejects it, control jumps to the catch below and the field is
                                // recorded as -1 instead of 1.
                                await targetClientContext.ExecuteQueryAsync();
                                versAddedDic.Add(archiveField, 1);
                                if (fillTheNameFromPrefixInLineCols)
                                {
                                    // Runs only for site columns, only after the web column
                                    // exists, with the CSOM list loaded at the start.
                                    await AddFieldAsync(archiveField, targetList);
                                }
                            }
                            catch (Exception ex)
                            {
                                // Logs the field's display name and the archived list title, and
                                // the field is kept in the results with -1.
                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFieldRestore", "CreateFieldsAsync", "FieldCreation", archiveField.DisplayName, archiveList.Title, ex.Message);
                                versAddedDic.Add(archiveField, -1);
                            }
                        }
                        try
                        {
                            // Sends anything still queued on the context after the loop. A failure
                            // here is logged but does not change any recorded value.
                            await targetClientContext.ExecuteQueryAsync();
                        }
                        catch (Exception ex)
                        {
                            ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFieldRestore", "CreateFieldsAsync", "Execute", ex.Message);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors outside the per-field handling, such as reading the archived fields or
                // mounting the cached list, end the pass for this list with only a log entry.
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFieldRestore", "CreateFieldsAsync", ex.Message);
            }
        }

        /// <summary>
        /// Creates a plain Text column that keeps the archived field's display, static and internal
        /// names. The list is found by the archived list's title, not by the target id, in a fresh
        /// context. Returns true only when every query succeeds; any failure is logged and returns
        /// false, which callers treat as a failed restore.
        /// </summary>
        private async Task<bool> CreateSingleLineOfTextFieldAsync(ArchiveListCache listCache, ArchiveFieldCache Field)
        {
            try
            {
                using (ClientContext context = _client.CreateClientContext())
                {
                    Microsoft.SharePoint.Client.Web repWeb = context.Web;
                    context.Load(repWeb);
                    await context.ExecuteQueryAsync();
                    // GetByTitle is only queued, so an unknown title throws at the next
                    // ExecuteQueryAsync and the method returns false.
                    Microsoft.SharePoint.Client.List repList = repWeb.Lists.GetByTitle(listCache.Title);
                    context.Load(repList);
                    await context.ExecuteQueryAsync();
                    string internalName = Field.InternalName;
                    string staticName = Field.InternalName;
                    string displayName = Field.DisplayName;
                    // Example: display name "Region" and internal name "Region0" give a Text field
                    // with DisplayName "Region", StaticName and Name "Region0", not required and
                    // not unique.
                    string fldCreationString = "<Field Type=\"Text\" DisplayName=\"" + displayName + "\" Required=\"FALSE\" EnforceUniqueValues=\"FALSE\" StaticName=\"" + staticName + "\" Name=\"" + internalName + "\" />";
                    // addToDefaultView true adds it to the default view, and
                    // AddToDefaultContentType attaches it to the list's default content type.
                    repList.Fields.AddFieldAsXml(fldCreationString, true, AddFieldOptions.AddToDefaultContentType);
                    await context.ExecuteQueryAsync();
                }
                return true;
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFieldRestore", "CreateSingleLineOfTextFieldAsync", ex.Message);
            }
            return false;
        }

        /// <summary>
        /// Returns the archived schema rewritten for the target, or an empty string when a
        /// reference can't be resolved or anything throws. Taxonomy, lookup and BCS each return
        /// from their own block, while calculated and all other types fall to the shared tail.
        /// Outside the taxonomy block, SourceID points at the target list, or at its parent web
        /// with Version dropped when isSiteField is true. The taxonomy block always uses the target
        /// list id.
        /// </summary>
        private async Task<string> GetFieldSchemaAsync(ArchiveFieldCache sourceField, SPListCache targetList, bool isSiteField)
        {
            try
            {
                string fieldNewSchema = sourceField.SchemaXml;

                if (sourceField.FieldType == "TaxonomyFieldType" || sourceField.FieldType == "TaxonomyFieldTypeMulti")
                {
                    string termStoreName = string.Empty;
                    string taxonomyGroupName = string.Empty, taxonomyGroupId = string.Empty;
                    string TermSetName = string.Empty, termSetId = string.Empty, termSetGuid = string.Empty, termStoreGuid = string.Empty;
                    var isGroupCreated = false;
                    var isTermSetCreated = false;
                    try
                    {
                        // Taxonomy flow: read the archived taxonomy details and make sure the
                        // store, group and term set exist in the target, creating a missing group
                        // or term set with its archived id. Then import missing terms, and finally
                        // point the schema at the root web's TaxonomyHiddenList and at the target
                        // store and term set GUIDs.
                        XElement wssFieldEle = XElement.Parse(fieldNewSchema);
                        List<TaxonomyDetails> taxonomyDetails = await GetTermSetInformation();
                        // Taxonomy.xml is read from the archived list's element folder. A missing
                        // file throws, and the field gets an empty schema.
                        var taxonomyItems = new XPathDocument(Path.Combine(sourceField.ParentList.ElementFolderPath, "Taxonomy.xml")).CreateNavigator().Select("//Taxonomy", SPClaimsContext.DefaultNamespaces);
                        foreach (XPathNavigator taxonomy in taxonomyItems)
                        {
                            XmlDocument xmldoc = new XmlDocument();
                            xmldoc.LoadXml(taxonomy.OuterXml);
                            // Scans the details until one has this field's term set name, ignoring
                            // case. When none match, the values of the last detail are kept.
                            XmlNodeList taxonomyDetailList = xmldoc.DocumentElement.GetElementsByTagName("TaxonomyDetail");
                            foreach (XmlElement taxonomyDetail in taxonomyDetailList)
                            {
                                taxonomyGroupName = taxonomyDetail.GetAttribute("TaxonomyGroupName");
                                taxonomyGroupId = taxonomyDetail.GetAttribute("TaxonomyGroupId");
                                TermSetName = taxonomyDetail.GetAttribute("TermSetName");
                                termSetId = taxonomyDetail.GetAttribute("TermSetId");
                                termStoreName = taxonomyDetail.GetAttribute("TermStoreName");
                                if (string.Equals(sourceField.TermSetName, TermSetName, StringComparison.InvariantCultureIgnoreCase))
                                {
                                    break;
                                }
                            }

                            // The term store is matched by name. When the archived store is absent
                            // from the target, the default keywords store's name is used instead,
                            // and an empty name ends with an empty schema.
                            var availableTermSet = taxonomyDetails.FirstOrDefault(c => string.Equals(c.TermStoreName, termStoreName, StringComparison.InvariantCultureIgnoreCase));
                            if (availableTermSet == null)
                            {
                                termStoreName = await GetDefaultTermStoreAsync();
                                if (string.IsNullOrEmpty(termStoreName))
                                {
                                    return string.Empty;
                                }
                                availableTermSet = taxonomyDetails.FirstOrDefault(c => string.Equals(c.TermStoreName, termStoreName, StringComparison.InvariantCultureIgnoreCase));
                            }


                            // The group is matched by name alone across all stores. A missing
                            // group is created with its archived name and id, and the details are
                            // then reloaded so the new group's row can be found.
                            var availableGroupSet = taxonomyDetails.FirstOrDefault(c => string.Equals(c.TaxonomyGroupName, taxonomyGroupName, StringComparison.InvariantCultureIgnoreCase));
                            if (availableGroupSet == null)
                            {
                                isGroupCreated = await CreateTaxonomyAsync(sourceField, targetList, availableTermSet, "Group", taxonomyGroupName, taxonomyGroupId);
                                if (isGroupCreated)
                                {
                                    taxonomyDetails = await GetTermSetInformation();
                                    availableGroupSet = taxonomyDetails.FirstOrDefault(c => string.Equals(c.TaxonomyGroupName, taxonomyGroupName, StringComparison.InvariantCultureIgnoreCase));
                                }
                            }
                            else
                            {
                                isGroupCreated = true;
                            }

                            // The term set must match both the term set name and the group name.
                            // It is created only when its group exists or was just created. A
                            // failed creation leaves isTermSetCreated false, and the method
                            // returns empty below.
                            var availableTermSetDetails = taxonomyDetails.FirstOrDefault(c => string.Equals(c.TermSetName, TermSetName, StringComparison.InvariantCultureIgnoreCase) && string.Equals(c.TaxonomyGroupName, taxonomyGroupName, StringComparison.InvariantCultureIgnoreCase));
                            if (availableTermSetDetails == null)
                            {
                                if (isGroupCreated)
                                {
                                    isTermSetCreated = await CreateTaxonomyAsync(sourceField, targetList, availableGroupSet, "TermSet", TermSetName, termSetId);
                                    if (isTermSetCreated)
                                    {
                                        taxonomyDetails = await GetTermSetInformation();
                                        availableTermSetDetails = taxonomyDetails.FirstOrDefault(c => string.Equals(c.TermSetName, TermSetName, StringComparison.InvariantCultureIgnoreCase) && string.Equals(c.TaxonomyGroupName, taxonomyGroupName, StringComparison.InvariantCultureIgnoreCase));
                                    }
                                }

                            }
                            else
                            {
                                isTermSetCreated = true;
                            }

                            // Terms are imported for an existing term set as well as for a newly
                            // created one.
                            if (isTermSetCreated)
                            {
                                await GetTermsAsync(sourceField, targetList);
                            }

                            termStoreGuid = availableTermSet.TermStoreGUID;
                            termSetGuid = availableTermSetDetails.TermSetGUID;
                            // Only the first Taxonomy node is processed. With no nodes, both flags
                            // stay false and the method returns an empty schema.
                            break;
                        }

                        if (!isTermSetCreated || !isGroupCreated)
                        {
                            return string.Empty;
                        }

                        // The TaxonomyHiddenList is read on the root web, so its id and the root
                        // web id come from a context opened at the root web URL.
                        string rootWebUrl = await GetRootWebUrlAsync();
                        using (ClientContext clientContext = _client.CreateClientContext(rootWebUrl))
                        {
                            Microsoft.SharePoint.Client.Web targetWeb = clientContext.Web;

                            clientContext.Load(targetWeb);
                            await clientContext.ExecuteQueryAsync();
                            var targetListColllection = clientContext.Web.Lists;
                            clientContext.Load(targetListColllection);
                            await clientContext.ExecuteQueryAsync();
                            var hiddenList = targetListColllection.GetByTitle("TaxonomyHiddenList");
                            clientContext.Load(hiddenList);
                            await clientContext.ExecuteQueryAsync();
                            var collectionId = hiddenList.Id;

                            // List gets the TaxonomyHiddenList id, SourceID the target list id and
                            // WebId the root web id. A missing attribute throws and yields an
                            // empty schema.
                            wssFieldEle.Attribute("List").Value = collectionId.ToString();
                            wssFieldEle.Attribute("SourceID").Value = targetList.ID.ToString();
                            wssFieldEle.Attribute("WebId").Value = targetWeb.Id.ToString();
                            var wssFieldEleNS = wssFieldEle.GetDefaultNamespace();
                            // Inside Customization/ArrayOfProperty, the Property named SspId gets
                            // the term store GUID and the one named TermSetId gets the term set
                            // GUID. Without a Customization element the ids stay as archived.
                            XElement xfieldCustomizationEle = wssFieldEle.Element(wssFieldEleNS + "Customization");
                            if (xfieldCustomizationEle != null)
                            {
                                xfieldCustomizationEle = xfieldCustomizationEle.Element(wssFieldEleNS + "ArrayOfProperty");
                                var xfieldCustomizationPEleNS = xfieldCustomizationEle.GetDefaultNamespace();
                                XElement xfieldCustomizationPEle = xfieldCustomizationEle.Element(xfieldCustomizationPEleNS + "Property");
                                var fieldNamespace = xfieldCustomizationPEle.GetDefaultNamespace();
                                string name = xfieldCustomizationPEle.Element(fieldNamespace + "Name").Value;

                                var sspSchemaCol = xfieldCustomizationEle.Elements().Where(schemacol => schemacol.Element(fieldNamespace + "Name").Value == "SspId");
                                if (sspSchemaCol.Count() > 0)
                                {
                                    sspSchemaCol.First().Element(fieldNamespace + "Value").Value = termStoreGuid;
                                }
                                var termSetSchemaCol = xfieldCustomizationEle.Elements().Where(schemacol => schemacol.Element(fieldNamespace + "Name").Value == "TermSetId");
                                if (termSetSchemaCol.Count() > 0)
                                {
                                    termSetSchemaCol.First().Element(fieldNamespace + "Value").Value = termSetGuid;
                                }

                            }

                            // Serialises the element itself, since the parent of its first
                            // attribute is the element.
                            fieldNewSchema = wssFieldEle.FirstAttribute.Parent.ToString();
                            return fieldNewSchema;
                        }
                    }
                    catch (Exception ex)
                    {
                        ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFieldRestore", "GetFieldSchemaAsync", "Taxonomy field", sourceField.DisplayName, ex.Message);
                        return string.Empty;
                    }

                }

                if (sourceField.FieldType == "Lookup" || sourceField.FieldType == "LookupMulti" || sourceField.FieldType == "LookupWithPicker")
                {
                    try
                    {
                        bool isMapped = false;
                        // When restoring a whole web, the lookup list is found among the archived
                        // lists by its archived id. Its URL name in its web then gives the target
                        // list's URL, the site URL plus "/" plus that name. When no archived list
                        // matches, pair.Value is null, which throws and yields an empty string.
                        if (_restoreItem.Source.Type == RestoreSourceType.Web)
                        {
                            XElement wssFieldEle = XElement.Parse(fieldNewSchema);
                            if (wssFieldEle.Attribute("List").Value != null)
                            {
                                string lookupId = wssFieldEle.Attribute("List").Value;

                                // new Guid throws when the List value is not a GUID, and the catch
                                // then returns an empty schema.
                                var pair = _client.archiveListCaches.FirstOrDefault((KeyValuePair<Guid, ArchiveListCache> i) => object.Equals(i.Value.ID, new Guid(lookupId)));

                                // Example: an archived list at "/sites/a/Lists/Cities" under a web
                                // at "/sites/a" gives "Lists/Cities", which is then looked up at
                                // the target base address plus "/Lists/Cities".
                                string targetlist = (await pair.Value.ServerRelativeUrl).Substring(pair.Value.ParentWeb.ServerRelativeUrl.Length).Trim('/');
                                var targetlistCache = await _client.Context.Web.GetListByUrlAsync(new Uri(_client.Context.BaseAddress.OriginalString + "/" + targetlist));
                                await targetlistCache.MountAsync();
                                // An empty id from the mounted cache counts as no list, which
                                // leaves isMapped false.
                                if (!object.Equals(targetlistCache.ID, Guid.Empty))
                                {
                                    wssFieldEle.Attribute("List").Value = targetlistCache.ID.ToString();
                                    if (isSiteField)
                                    {
                                        if (wssFieldEle.Attribute("Version") != null)
                                        {
                                            wssFieldEle.Attribute("Version").Remove();
                                        }

                                        // For a site column, the source becomes the target list's
                                        // parent web.
                                        wssFieldEle.Attribute("SourceID").Value = targetList.ParentWeb.ID.ToString();

                                    }
                                    else
                                    {
                                        wssFieldEle.Attribute("SourceID").Value = targetList.ID.ToString();

                                    }
                                    fieldNewSchema = wssFieldEle.FirstAttribute.Parent.ToString();
                                    isMapped = true;
                                }
                            }
                        }
                        else
                        {
                            // Non-web restores search every configured restore item. Each item's
                            // archived web and list are loaded from its config folders, and the
                            // first list whose id equals the lookup's List GUID and whose URL name
                            // resolves to a non-empty target list supplies the new id.
                            XElement wssFieldEle = XElement.Parse(fieldNewSchema);
                            string listId = string.Empty;
                            // A missing List attribute throws here, and an empty value throws at
                            // new Guid below; both end in an empty schema.
                            if (wssFieldEle.Attribute("List").Value != null)
                            {
                                listId = wssFieldEle.Attribute("List").Value;
                            }

                            var i = 0;
                            while (i < _client.Handler.settings.RestoreItems.Count)
                            {
                                RestoreItem restoreItem = _client.Handler.settings.RestoreItems[i];
                                // A fresh traversor and fresh archive caches are built for each
                                // restore item on every pass of the loop.
                                FileSystemTraversor traversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);
                                var sourceWeb = await ArchiveWebCache.CreateCache(traversor.CreateDirectoryCache(restoreItem.Source.WebConfigFolderPath));
                                if (sourceWeb != null)
                                {
                                    var sourceList = await ArchiveListCache.CreateCache(traversor.CreateDirectoryCache(restoreItem.Source.ListConfigFolderPath), sourceWeb);
                                    if (sourceList != null)
                                    {
                                        // A matching id whose target list resolves to an empty id
                                        // does not stop the search; the loop tries the next
                                        // restore item.
                                        if (object.Equals(sourceList.ID, new Guid(listId)))
                                        {
                                            string name = (await sourceList.ServerRelativeUrl).Substring(sourceWeb.ServerRelativeUrl.Length).Trim('/');
                                            var targetListCache = await _client.Context.Web.GetListByUrlAsync(new Uri(_client.Context.BaseAddress.OriginalString + "/" + name));
                                            await targetListCache.MountAsync();
                                            if (!object.Equals(targetListCache.ID, Guid.Empty))
                                            {
                                                wssFieldEle.Attribute("List").Value = targetListCache.ID.ToString();
                                                if (isSiteField)
                                                {
                                                    if (wssFieldEle.Attribute("Version") != null)
                                                    {
                                                        wssFieldEle.Attribute("Version").Remove();
                                                    }

                                                    wssFieldEle.Attribute("SourceID").Value = targetList.ParentWeb.ID.ToString();
                                                }
                                                else
                                                {
                                                    wssFieldEle.Attribute("SourceID").Value = targetList.ID.ToString();
                                                }

                                                fieldNewSchema = wssFieldEle.FirstAttribute.Parent.ToString();
                                                isMapped = true;
                                                break;
                                            }
                                        }
                                    }
                                }

                                i++;
                            }
                        }

                        // An unresolved lookup returns empty, which triggers the lookup fallback
                        // in CreateFieldsAsync.
                        if (!isMapped)
                        {
                            return string.Empty;
                        }

                        return fieldNewSchema;

                    }
                    catch (Exception ex)
                    {
                        ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFieldRestore", "GetFieldSchemaAsync", "Lookup field", sourceField.DisplayName, ex.Message);
                        return string.Empty;
                    }
                }

                if (sourceField.FieldType == "BusinessData")
                {
                    try
                    {
                        // The BCS entity is looked up on the target web by the schema's
                        // EntityNamespace and EntityName attributes. A missing attribute throws
                        // and yields an empty schema.
                        using (ClientContext targetClientContext = _client.CreateClientContext())
                        {
                            XElement wssFieldEle = XElement.Parse(fieldNewSchema);
                            string EntityName = string.Empty, EntityNamespace = string.Empty;
                            if (wssFieldEle.Attribute("EntityName").Value != null)
                            {
                                EntityName = wssFieldEle.Attribute("EntityName").Value;
                            }

                            if (wssFieldEle.Attribute("EntityNamespace").Value != null)
                            {
                                EntityNamespace = wssFieldEle.Attribute("EntityNamespace").Value;
                            }

                            // GetEntity is queued, so a failing entity lookup surfaces at
                            // ExecuteQueryAsync and the catch returns an empty schema.
                            var entity = targetClientContext.Web.GetEntity(EntityNamespace, EntityName);
                            targetClientContext.Load(entity);
                            await targetClientContext.ExecuteQueryAsync();
                            if (entity != null)
                            {
                                // The original ID value is read before rewriting, and the text
                                // "ID=" directly followed by that value is then removed from the
                                // serialised string.
                                var entityRefId = wssFieldEle.Attribute("ID").Value;
                                if (isSiteField)
                                {
                                    if (wssFieldEle.Attribute("Version") != null)
                                    {
                                        wssFieldEle.Attribute("Version").Remove();
                                    }

                                    wssFieldEle.Attribute("SourceID").Value = targetList.ParentWeb.ID.ToString();
                                }
                                else
                                {
                                    wssFieldEle.Attribute("SourceID").Value = targetList.ID.ToString();
                                }

                                fieldNewSchema = wssFieldEle.FirstAttribute.Parent.ToString();
                                fieldNewSchema = fieldNewSchema.Replace("ID=" + entityRefId, "");
                            }
                        }
                        // Returned whether or not the block above changed it.
                        return fieldNewSchema;

                    }
                    catch (Exception ex)
                    {
                        ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFieldRestore", "GetFieldSchemaAsync", "BCS field", sourceField.DisplayName, ex.Message);
                        return string.Empty;
                    }
                }

                if (sourceField.FieldType == "Calculated")
                {
                    // A Formula element is required. If it is absent, reading its value throws and
                    // the outer catch leads to an empty schema.
                    XElement wssFieldEle = XElement.Parse(fieldNewSchema);
                    string formula = wssFieldEle.Element("Formula").Value;
                    List<string> fRefs = new List<string>();
                    // Formula is replaced by the FormulaDisplayNames text when both exist. The
                    // local formula was read before this swap, and that earlier text is what gets
                    // bracketed and written back below.
                    if (wssFieldEle.Element("Formula") != null && wssFieldEle.Element("FormulaDisplayNames") != null)
                    {
                        wssFieldEle.Element("Formula").SetValue(wssFieldEle.Element("FormulaDisplayNames").Value);
                    }

                    if (wssFieldEle.Element("FieldRefs") == null)
                    {
                        return string.Empty;
                    }

                    XElement fieldRefs = wssFieldEle.Element("FieldRefs");
                    // Each referenced name that is an archived field's internal name, compared by
                    // exact case, must also decode to some field's display name, decoding once and
                    // then a second time. For example, "Unit_x005f_x0020_Price" decodes to
                    // "Unit_x0020_Price" and then to "Unit Price". A match keeps the name for
                    // bracketing; no match marks the column Failed, and the loop continues.
                    foreach (var schemacol in fieldRefs.Elements())
                    {
                        string fname = schemacol.Attribute("Name").Value;
                        // The parent list's fields are awaited again on each pass of the loop.
                        var allFields = await sourceField.ParentList.Fields;
                        ArchiveFieldCache fieldRef = allFields.FirstOrDefault(c => string.Equals(c.InternalName, fname));

                        if (fieldRef != null)
                        {
                            string fieldInternalName = XmlConvert.DecodeName(fname);
                            fieldRef = allFields.FirstOrDefault((ArchiveFieldCache i) => string.Equals(i.DisplayName, fieldInternalName));
                            if (fieldRef == null)
                            {
                                fieldInternalName = XmlConvert.DecodeName(fieldInternalName);
                                fieldRef = allFields.FirstOrDefault((ArchiveFieldCache i) => string.Equals(i.DisplayName, fieldInternalName));
                            }

                            if (fieldRef == null)
                            {

                                // The Failed status is set, but the schema is still built and
                                // returned.
                                _elementCreator.UpdateRestoreStatus(sourceField, RestoreStatus.Failed, "Cannot find [" + fieldInternalName + "] field in target list.");

                            }


                            if (fieldRef != null)
                            {
                                fRefs.Add(fname);
                            }
                        }


                    }

                    // Worked example: fRefs holding "Unit_x0020_Price" and formula
                    // "=Unit_x0020_Price*2" give "=[Unit_x0020_Price]*2", and DecodeName then
                    // gives "=[Unit Price]*2".
                    foreach (var fref in fRefs)
                    {
                        formula = formula.Replace(fref, "[" + fref + "]");
                    }

                    formula = XmlConvert.DecodeName(formula);
                    wssFieldEle.Element("Formula").Value = formula;
                    if (isSiteField)
                    {
                        if (wssFieldEle.Attribute("Version") != null)
                        {
                            wssFieldEle.Attribute("Version").Remove();
                        }

                        wssFieldEle.Attribute("SourceID").Value = targetList.ParentWeb.ID.ToString();
                    }
                    else
                    {
                        wssFieldEle.Attribute("SourceID").Value = targetList.ID.ToString();
                    }

                    fieldNewSchema = wssFieldEle.FirstAttribute.Parent.ToString();

                }
                else
                {
                    // Other types keep their schema except for SourceID and, for site columns, the
                    // removed Version.
                    XElement wssFieldEle = XElement.Parse(fieldNewSchema);
                    if (isSiteField)
                    {
                        if (wssFieldEle.Attribute("Version") != null)
                        {
                            wssFieldEle.Attribute("Version").Remove();
                        }

                        wssFieldEle.Attribute("SourceID").Value = targetList.ParentWeb.ID.ToString();
                    }
                    else
                    {
                        wssFieldEle.Attribute("SourceID").Value = targetList.ID.ToString();
                    }

                    fieldNewSchema = wssFieldEle.FirstAttribute.Parent.ToString();
                }

                return fieldNewSchema;
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFieldRestore", "GetFieldSchemaAsync", ex.Message);
            }

            return string.Empty;
        }

        /// <summary>
        /// Returns the site collection's root web URL, or an empty string when it can't be read;
        /// the error is only logged.
        /// </summary>
        private async Task<string> GetRootWebUrlAsync()
        {
            string rootWebUrl = "";
            try
            {
                using (ClientContext clientContext = _client.CreateClientContext())
                {
                    Microsoft.SharePoint.Client.Web rootWeb = clientContext.Site.RootWeb;
                    clientContext.Load(rootWeb);
                    await clientContext.ExecuteQueryAsync();
                    rootWebUrl = rootWeb.Url;
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFieldRestore", "GetRootWeb", ex.Message);
            }

            return rootWebUrl;
        }

        /// <summary>
        /// True when any term set in any store and group has the field's term set name, ignoring
        /// case. False when that name is empty, nothing matches, or reading fails.
        /// </summary>
        private async Task<bool> CheckExistenceOfTermSetAsync(ArchiveFieldCache field)
        {
            try
            {
                List<TaxonomyDetails> taxonomies = await GetTermSetInformation();
                if (taxonomies != null && !string.IsNullOrEmpty(field.TermSetName))
                {
                    foreach (TaxonomyDetails taxonomy in taxonomies)
                    {
                        if (string.Equals(taxonomy.TermSetName, field.TermSetName, StringComparison.InvariantCultureIgnoreCase))
                        {
                            return true;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFieldRestore", "CheckExistenceOfTermSet", ex.Message);
            }

            return false;
        }

        /// <summary>
        /// Imports terms for the field's term set. The term set is picked by name only, taking the
        /// first row across all stores and groups, and its existing terms are loaded. Terms come
        /// from an archived file in the list's element folder named from the internal name, a dash
        /// and the term set id, plus ".xml". Each T element whose label is not already a term name,
        /// ignoring case, is created.
        /// </summary>
        private async Task GetTermsAsync(ArchiveFieldCache sourceField, SPListCache targetList)
        {
            try
            {
                var taxonomies = await GetTermSetInformation();
                var availableTermSet = taxonomies.FirstOrDefault((c) => string.Equals(c.TermSetName, sourceField.TermSetName, StringComparison.InvariantCultureIgnoreCase));
                if (availableTermSet != null)
                {
                    var terms = await GetAllTermsAsync(availableTermSet);
                    // GetAllTermsAsync returns null on failure, and then no file is read and no
                    // term is created.
                    if (availableTermSet != null && terms != null)
                    {
                        FileSystemInfoCache folder = _client.traversor.CreateDirectoryCache(sourceField.ParentList.ElementFolderPath);
                        // Example: internal name "Region" with term set id "X" reads
                        // "Region-X.xml".
                        string path = Path.Combine(folder.FullName, (sourceField.InternalName + "-" + sourceField.TermSetId + ".xml"));
                        XPathNavigator navigator = new XPathDocument(path).CreateNavigator();
                        var itmNavigator = navigator.Select("//T", SPClaimsContext.DefaultNamespaces);
                        foreach (XPathNavigator navigatorEntity in itmNavigator)
                        {
                            string termName = string.Empty;
                            string termPath = string.Empty;
                            XmlDocument xmldoc = new XmlDocument();
                            xmldoc.LoadXml(navigatorEntity.OuterXml);
                            XmlElement term = xmldoc.DocumentElement;
                            // The a9 value is passed as the new term's id, so it must parse as a
                            // GUID or CreateTaxonomyAsync returns false for that term.
                            termPath = term.GetAttribute("a9");
                            XmlNodeList newLabels = term.GetElementsByTagName("TL");
                            // With several TL labels, the a32 of the last one is used as the name.
                            foreach (XmlElement newLabel in newLabels)
                            {
                                termName = newLabel.GetAttribute("a32");

                            }


                            // A failed creation is logged inside CreateTaxonomyAsync, and the loop
                            // carries on with the next term.
                            if (terms.FirstOrDefault((Term t) => string.Equals(t.Name, termName, StringComparison.InvariantCultureIgnoreCase)) == null)
                            {
                                await CreateTaxonomyAsync(sourceField, targetList, availableTermSet, "Term", termName, termPath);
                            }

                        }
                    }

                }


            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFieldRestore", "CreateTermsAsync", ex.Message);
            }
        }

        /// <summary>
        /// Loads every term of the named term set in the given store and group through a fresh
        /// context. Returns null when anything fails.
        /// </summary>
        private async Task<TermCollection> GetAllTermsAsync(TaxonomyDetails c)
        {
            TermCollection terms = null;
            try
            {
                using (ClientContext clientContext = _client.CreateClientContext())
                {
                    // The group is reached by the GUID stored in the details row, and the store
                    // and term set by name.
                    TermSet termSetItems = TaxonomySession.GetTaxonomySession(clientContext).TermStores.GetByName(c.TermStoreName).GetGroup(new Guid(c.TaxonomyGroupGUID)).TermSets.GetByName(c.TermSetName);
                    terms = termSetItems.GetAllTerms();
                    clientContext.Load(terms);
                    await clientContext.ExecuteQueryAsync();
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFieldRestore", "GetAllTermsAsync", "Error retrieving terms", ex.Message);
            }

            return terms;
        }

        /// <summary>
        /// True exactly when the schema parses and its root has a BdcField attribute. A missing
        /// attribute makes reading its value throw, and the catch turns that into false, as it does
        /// for unparseable XML.
        /// </summary>
        private bool IsBlockedFieldForFallback(ArchiveFieldCache field)
        {
            try
            {
                XElement wssFieldEle = XElement.Parse(field.SchemaXml);
                var listId = wssFieldEle.Attribute("BdcField").Value;
                return true;
            }
            catch (Exception)
            {
            }
            return false;
        }

        /// <summary>
        /// A parseable SourceId counts as a site column only when it differs from the archived list
        /// id. With no GUID, a column that has a group and an absolute-URI ID counts as a site
        /// column.
        /// </summary>
        private bool IsSiteField(ArchiveListCache sourceList, ArchiveFieldCache field)
        {
            try
            {
                Guid sourceId = Guid.Empty;
                Uri source = null;
                if (Guid.TryParse(field.SourceId, out sourceId))
                {
                    return !sourceId.Equals(sourceList.ID);
                }

                // With no parseable GUID, a field with an empty group or an ID that is not an
                // absolute URI counts as a list column, and so does any field whose check throws.
                if ((!string.IsNullOrWhiteSpace(field.Group)) && Uri.TryCreate(field.ID, UriKind.Absolute, out source))
                {
                    return true;
                }

            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFieldRestore", "IsSiteField", ex.Message);
            }

            return false;
        }

        /// <summary>
        /// Decides from the internal name, list template, group and flags whether a field is
        /// restorable. Checks run in order and the first decisive one wins. Document ID fields are
        /// always excluded. On discussion boards a fixed set of rating and reply fields is always
        /// included, and elsewhere Attachments is excluded.
        /// </summary>
        private bool IsRestorableField(ArchiveFieldCache field)
        {
            if (field.InternalName == "_dlc_DocId" || field.InternalName == "_dlc_DocIdUrl" || field.InternalName == "_dlc_DocIdPersistId")
            {
                return false;
            }

            // The template is read on a worker task that is waited for, so baseTemplate is set
            // before it is checked below.
            SPListTemplateType baseTemplate = SPListTemplateType.GenericList;
            Task.Run(async () =>
            {
                baseTemplate = (await field.ParentList.SPListTemplate).BaseTemplate;
            }).GetAwaiter().GetResult();

            if (baseTemplate == SPListTemplateType.DiscussionBoard)
            {
                if (field.InternalName == "DescendantRatingsCount")
                {
                    return true;
                }
                if (field.InternalName == "BestAnswerId")
                {
                    return true;
                }
                if (field.InternalName == "LastReplyBy")
                {
                    return true;
                }
                if (field.InternalName == "AverageRating")
                {
                    return true;
                }
                if (field.InternalName == "DescendantLikesCount")
                {
                    return true;
                }
                if (field.InternalName == "LikesCount")
                {
                    return true;
                }
                if (field.InternalName == "IsFeatured")
                {
                    return true;
                }
                if (field.InternalName == "IsQuestion")
                {
                    return true;
                }
                if (field.InternalName == "RatingCount")
                {
                    return true;
                }
                if (field.InternalName == "Popularity")
                {
                    return true;
                }
                if (field.InternalName == "TopicLastRatedOrLikedBy")
                {
                    return true;
                }
                if (field.InternalName == "Ratings")
                {
                    return true;
                }
                if (field.InternalName == "RatedBy")
                {
                    return true;
                }
            }
            else if (field.InternalName == "Attachments")
            {
                return false;
            }

            // For template 544, only HashTags is excluded and the _Hidden group check is skipped.
            // On other templates, every _Hidden field except ContentType is excluded.
            if ((int)baseTemplate == 544)
            {
                if (field.InternalName == "HashTags")
                {
                    return false;
                }
            }
            else if (field.Group == "_Hidden" && field.InternalName != "ContentType")
            {
                return false;
            }

            // After those exclusions, user-defined fields pass, and so do visible, writable ones.
            if (field.IsUserDefined)
            {
                return true;
            }

            if (!field.Hidden && !field.ReadOnlyField)
            {
                return true;
            }

            // XMLForm lists also take visible read-only fields that don't come from the base type.
            if (baseTemplate == SPListTemplateType.XMLForm && !field.FromBaseType && !field.Hidden && field.ReadOnlyField)
            {
                return true;
            }

            // Example: a hidden built-in "Duration" field on an Events list is not user-defined
            // and fails the visible check, but matches this list and returns true.
            if (baseTemplate == SPListTemplateType.Events)
            {
                if (string.Equals(field.InternalName, "RecurrenceData", StringComparison.InvariantCultureIgnoreCase)
                    || string.Equals(field.InternalName, "RecurrenceID", StringComparison.InvariantCultureIgnoreCase)
                    || string.Equals(field.InternalName, "MasterSeriesItemID", StringComparison.InvariantCultureIgnoreCase)
                    || string.Equals(field.InternalName, "EventCanceled", StringComparison.InvariantCultureIgnoreCase)
                    || string.Equals(field.InternalName, "Workspace", StringComparison.InvariantCultureIgnoreCase)
                    || string.Equals(field.InternalName, "TimeZone", StringComparison.InvariantCultureIgnoreCase)
                    || string.Equals(field.InternalName, "XMLTZone", StringComparison.InvariantCultureIgnoreCase)
                    || string.Equals(field.InternalName, "EventType", StringComparison.InvariantCultureIgnoreCase)
                    || string.Equals(field.InternalName, "Duration", StringComparison.InvariantCultureIgnoreCase)
                    || string.Equals(field.InternalName, "Order", StringComparison.InvariantCultureIgnoreCase)
                    || string.Equals(field.InternalName, "UID", StringComparison.InvariantCultureIgnoreCase))
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// True when the field is a Note whose ID equals the TextField property of an already
        /// recorded field not marked -1, that is, the hidden note a taxonomy field points to.
        /// </summary>
        private bool IsTaxonomyHiddenNoteField(ArchiveFieldCache field)
        {
            string responsible = "";
            try
            {
                foreach (var item in versAddedDic)
                {
                    try
                    {
                        var fldDoc = new XmlDocument();
                        fldDoc.LoadXml(item.Key.SchemaXml);
                        var properties = fldDoc.GetElementsByTagName("Property");
                        foreach (XmlElement property in properties)
                        {
                            XmlElement name = property["Name"];
                            XmlElement value = property["Value"];
                            // responsible keeps the last TextField value seen, across properties
                            // and across earlier entries, until another value overwrites it.
                            if (name.InnerText == "TextField")
                            {
                                responsible = value.InnerText.Trim();
                            }

                            if (!string.IsNullOrEmpty(responsible))
                            {
                                var element = XElement.Parse(field.SchemaXml);
                                string fieldType = element.Attribute("Type").Value;
                                string id = element.Attribute("ID").Value;
                                // The comparison is exact text, so braces and letter case in the
                                // two ids must match.
                                if (fieldType == "Note" && id == responsible)
                                {
                                    if (item.Value != -1)
                                    {
                                        string internalName = element.Attribute("Name").Value;
                                        return true;
                                    }
                                }
                            }
                        }

                    }
                    catch (Exception ex)
                    {
                        // A recorded schema that fails to parse, or has a Property without Name or
                        // Value, is logged and the next entry is tried.
                        ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFieldRestore", "IsTaxonomyHiddenNoteField", field.DisplayName, ex.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFieldRestore", "GetTaxonomyHiddenNoteFieldInternalName", ex.Message);
            }
            return false;
        }

        /// <summary>
        /// Flattens the taxonomy into one row per term set, each carrying its store and group names
        /// and GUIDs. Each store and each group costs a round trip. Failures at any level are
        /// logged and that level is skipped, so the list may be partial but is never null.
        /// </summary>
        private async Task<List<TaxonomyDetails>> GetTermSetInformation()
        {
            List<TaxonomyDetails> taxonomies = new List<TaxonomyDetails>();
            try
            {
                using (ClientContext clientContext = _client.CreateClientContext())
                {
                    TaxonomySession taxonomySession = TaxonomySession.GetTaxonomySession(clientContext);
                    try
                    {
                        clientContext.Load(taxonomySession.TermStores);
                        await clientContext.ExecuteQueryAsync();
                        foreach (TermStore item in taxonomySession.TermStores)
                        {
                            try
                            {
                                string tName = item.Name;
                                Guid id = item.Id;
                                string tId = id.ToString();
                                clientContext.Load(item.Groups);
                                await clientContext.ExecuteQueryAsync();
                                foreach (TermGroup termGroup in item.Groups)
                                {
                                    try
                                    {
                                        string groupName = termGroup.Name;
                                        id = termGroup.Id;
                                        string groupId = id.ToString();
                                        clientContext.Load(termGroup.TermSets);
                                        await clientContext.ExecuteQueryAsync();
                                        if (termGroup.TermSets.Count == 0)
                                        {
                                            // A group with no term sets still gets one row with an
                                            // empty term set name and GUID, so a lookup of the
                                            // group by name can find it.
                                            taxonomies.Add(new TaxonomyDetails
                                            {
                                                TermSetName = "",
                                                TermSetGUID = "",
                                                TaxonomyGroupName = groupName,
                                                TaxonomyGroupGUID = groupId.ToString(),
                                                TermStoreName = tName,
                                                TermStoreGUID = tId.ToString()
                                            });
                                        }
                                        foreach (TermSet termSet in termGroup.TermSets)
                                        {
                                            taxonomies.Add(new TaxonomyDetails
                                            {
                                                TermSetName = termSet.Name,
                                                TermSetGUID = termSet.Id.ToString(),
                                                TaxonomyGroupName = groupName,
                                                TaxonomyGroupGUID = groupId.ToString(),
                                                TermStoreName = tName,
                                                TermStoreGUID = tId.ToString()
                                            });
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFieldRestore", "GetTermSetInformation", "Error retrieving termset infomration", ex.Message);
                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFieldRestore", "GetTermSetInformation", "Error retrieving termgroup infomration", ex.Message);
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFieldRestore", "GetTermSetInformation", "Error retrieving termstore infomration", ex.Message);
                    }
                }

            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFieldRestore", "GetTermSetInformation", "Unable to create taxonomy session", ex.Message);
            }

            return taxonomies;
        }

        /// <summary>
        /// Returns the name of the default keywords term store, or an empty string on failure,
        /// which GetFieldSchemaAsync turns into an empty schema.
        /// </summary>
        private async Task<string> GetDefaultTermStoreAsync()
        {
            string defaultTermStore = string.Empty;
            try
            {
                using (ClientContext clientContext = _client.CreateClientContext())
                {
                    var targetWeb = clientContext.Web;
                    clientContext.Load(targetWeb);
                    await clientContext.ExecuteQueryAsync();

                    var taxSession = TaxonomySession.GetTaxonomySession(clientContext);
                    clientContext.Load(taxSession);
                    await clientContext.ExecuteQueryAsync();

                    // The store object is only queued, so a failure in getting it surfaces at the
                    // next ExecuteQueryAsync and is logged.
                    TermStore termStore = taxSession.GetDefaultKeywordsTermStore();
                    clientContext.Load(termStore);
                    await clientContext.ExecuteQueryAsync();

                    defaultTermStore = termStore.Name;
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFieldRestore", "GetDefaultTermStoreAsync", ex.Message);
            }

            return defaultTermStore;
        }

        /// <summary>
        /// Creates one taxonomy item, chosen by type "Group", "TermSet" or "Term", with the
        /// archived name and id. Any other type does nothing and returns true. Returns false when
        /// the item's calls fail, including when itemId is not a GUID. The locale comes from the
        /// target list's parent web.
        /// </summary>
        private async Task<bool> CreateTaxonomyAsync(ArchiveFieldCache sourceField, SPListCache targetList, TaxonomyDetails targetTaxonomy, string type, string itemName, string itemId = "")
        {
            bool isCreated = true;
            try
            {

                int localeId = await targetList.ParentWeb.LocaleId;
                // When no row is given, the first row whose group name equals the field's term set
                // name is used. If there is none, reading its store name below throws and the
                // result is false.
                if (targetTaxonomy == null)
                {
                    var taxonomies = await GetTermSetInformation();
                    targetTaxonomy = taxonomies.FirstOrDefault(c => string.Equals(c.TaxonomyGroupName, sourceField.TermSetName, StringComparison.InvariantCultureIgnoreCase));

                }


                if (type == "Group")
                {
                    try
                    {
                        using (ClientContext clientContext = _client.CreateClientContext())
                        {
                            TermStore termStore = TaxonomySession.GetTaxonomySession(clientContext).TermStores.GetByName(targetTaxonomy.TermStoreName);
                            // The archived id is parsed first, so an empty itemId fails before
                            // anything is sent.
                            Guid taxonomyId = new Guid(itemId);
                            termStore.CreateGroup(itemName, taxonomyId);
                            await clientContext.ExecuteQueryAsync();
                        }
                    }
                    catch (Exception ex)
                    {
                        isCreated = false;
                        ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFieldRestore", "CreateTaxonomyAsync", type, itemName, ex.Message);
                    }
                }
                else if (type == "TermSet")
                {
                    try
                    {
                        using (ClientContext clientContext3 = _client.CreateClientContext())
                        {
                            TaxonomySession taxonomySession = TaxonomySession.GetTaxonomySession(clientContext3);
                            clientContext3.Load(taxonomySession);
                            await clientContext3.ExecuteQueryAsync();
                            TermStore storeItem = taxonomySession.TermStores.GetByName(targetTaxonomy.TermStoreName);
                            clientContext3.Load(storeItem);
                            await clientContext3.ExecuteQueryAsync();
                            // The group is found by the GUID in the details row, so that row must
                            // have been read after the group existed.
                            TermGroup groupItem = storeItem.GetGroup(new Guid(targetTaxonomy.TaxonomyGroupGUID));
                            clientContext3.Load(groupItem);
                            await clientContext3.ExecuteQueryAsync();
                            Guid termsetId = new Guid(itemId);
                            TermSet termSetItem = groupItem.CreateTermSet(itemName, termsetId, localeId);
                            clientContext3.Load(termSetItem);
                            await clientContext3.ExecuteQueryAsync();
                        }
                    }
                    catch (Exception ex)
                    {
                        isCreated = false;
                        ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFieldRestore", "CreateTaxonomyAsync", type, itemName, ex.Message);
                    }
                }
                else if (type == "Term")
                {
                    try
                    {
                        using (ClientContext clientContext2 = _client.CreateClientContext())
                        {
                            // The term set is fetched by the field's term set name within the
                            // row's group. The term is created there with the web's locale and the
                            // archived id.
                            TermGroup groupItem2 = TaxonomySession.GetTaxonomySession(clientContext2).TermStores.GetByName(targetTaxonomy.TermStoreName).GetGroup(new Guid(targetTaxonomy.TaxonomyGroupGUID));
                            Guid termId = new Guid(itemId);
                            TermSet termSetItem3 = groupItem2.TermSets.GetByName(sourceField.TermSetName);
                            termSetItem3.CreateTerm(itemName, localeId, termId);
                            await clientContext2.ExecuteQueryAsync();
                        }
                    }
                    catch (Exception ex)
                    {
                        isCreated = false;
                        ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFieldRestore", "CreateTaxonomyAsync", type, itemName, ex.Message);
                    }
                }
            }
            catch (Exception)
            {
                isCreated = false;
            }
            return isCreated;
        }

        #endregion
    }
}
