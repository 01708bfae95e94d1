using Core.Archive;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Xml.Linq;

namespace Core.Restore
{
    public class DependencyGraph
    {
        Core.Archive.ArchiveWebCache _ArchiveWeb;
        List<ArchiveListCache> _SPLists;
        private List<ListEntry> _Entities;
        internal readonly List<SPDependencyObject> sortedEntries;

        /// <summary>
        /// Initializes a new instance of the <see cref="DependencyGraph"/> class. Requires an
        /// archived web to determine the List Dependencies.
        /// </summary>
        public DependencyGraph(Core.Archive.ArchiveWebCache archiveWeb)
        {
            _ArchiveWeb = archiveWeb;
            sortedEntries = new List<SPDependencyObject>();
            _Entities = new List<ListEntry>();
        }

        /// <summary>
        /// Loads the archived lists and sorts them by their lookup dependencies.
        /// </summary>
        internal async Task<bool> ResolveAsync()
        {
            try
            {
                if (await this.MountAllLists())
                {
                    // The graph depends on _SPLists, which is loaded just above.
                    if (!await this.MountListsDependencyGraph())
                    {
                        Diagnostics2.ErrorLogger.GetInstance().WriteLine(Guid.Empty, "DependencyGraph", "Cannot create Dependency Graph");
                    }
                    // Sorting runs even when graph building reported a mismatch, so whatever
                    // entries were built are still ordered.
                    if (!this.ResolveListDependency())
                    {
                        Diagnostics2.ErrorLogger.GetInstance().WriteLine(Guid.Empty, "DependencyGraph", "Cannot sort Dependency Graph");
                    }
                    // sortedEntries holds only entries, and 600-template lists have none, so any
                    // such list makes this comparison false. _SPLists is null here only if
                    // AllLists returned null, and the resulting exception is caught below.
                    if (_SPLists.Count == sortedEntries.Count)
                    {
                        Diagnostics2.ErrorLogger.GetInstance().WriteLine(Guid.Empty, "DependencyGraph", "Resolved lists count equals to archieve lists count in Dependency Graph");
                        return true;
                    }
                    return false;
                }
            }
            catch (Exception ex)
            {
                Diagnostics2.ErrorLogger.GetInstance().WriteError(Guid.Empty, "DependencyGraph", "Resolve", ex.Message);
            }
            return false;
        }

        /// <summary>
        /// Mount all lists archived
        /// </summary>
        private async Task<bool> MountAllLists()
        {
            try
            {
                this._SPLists = await this._ArchiveWeb.AllLists;
                return true;
            }
            catch (Exception ex)
            {
                Diagnostics2.ErrorLogger.GetInstance().WriteError(Guid.Empty, "DependencyGraph", "MountAllLists", ex.Message);
            }
            return false;
        }

        /// <summary>
        /// Mount Lists Dependency 
        /// </summary>
        async Task<bool> MountListsDependencyGraph()
        {
            foreach (var splist_cache in _SPLists)
            {
                // Lists with BaseTemplate 600 get no entry, so the count check on return fails
                // whenever one is present.
                if ((int)(await splist_cache.SPListTemplate).BaseTemplate != 600)
                    _Entities.Add(await this.CreateListDependencyEntity(splist_cache));
            }
            foreach (var entity in _Entities)
            {
                // Dependencies holds the entries whose References contain this entry's Id, meaning
                // the lists that look up into this one. Where is deferred, so it is re-evaluated
                // on each read, for example by HasCircularDependency.
                entity.Dependencies = _Entities.Where(c => c.References.Any(d => d.Equals(entity.Id)));
            }

            return _Entities.Count == _SPLists.Count;
        }

        /// <summary>
        /// Resolve Dependency list order
        /// </summary>
        bool ResolveListDependency()
        {
            int numberOfItems;

            // Each pass adds every entry whose references are all already sorted. The loop stops
            // once a pass adds nothing, or once every entry is sorted. For example, with A looking
            // up B and B looking up nothing: if A comes first in the scan it is skipped and B is
            // added, and the next pass then adds A.
            do
            {
                numberOfItems = sortedEntries.Count;

                foreach (var entity in _Entities)
                {
                    if (!sortedEntries.Contains(entity) && !entity.HasCircularDependency)
                    {
                        // The Ids are read lazily while Resolve runs. Entries added earlier in the
                        // same pass therefore count as resolved, and sortedEntries is not modified
                        // while Resolve runs.
                        entity.Resolve(sortedEntries.Select(e => e.Id));
                        this.AddList(entity);
                    }
                }
            } while (numberOfItems < sortedEntries.Count && sortedEntries.Count < _Entities.Count);

            // Unresolved and circular entries are appended in their original order, so
            // sortedEntries always ends up holding every entry.
            this.AddRemainingLists();

            return (_Entities.Count == sortedEntries.Count);
        }

        /// <summary>
        /// Add Dependency list in grapth
        /// </summary>
        /// <param name="list"></param>
        private void AddList(ListEntry list)
        {
            // Entries whose references are not yet all sorted are left for a later pass.
            if (list.Resolved)
            {
                sortedEntries.Add(list);
            }
        }

        /// <summary>
        /// Append the lists that could not be resolved
        /// </summary>
        private void AddRemainingLists()
        {
            foreach (var entity in _Entities)
            {
                if (!sortedEntries.Contains(entity))
                {
                    sortedEntries.Add(entity);
                }
            }
        }

        /// <summary>
        /// Create Dependency list entity based on referenced lookup list
        /// </summary>
        private async Task<ListEntry> CreateListDependencyEntity(ArchiveListCache splist_cache)
        {
            // Only lookups into lists present in the archive become references. Fields whose List
            // attribute is missing or not a Guid yield Guid.Empty, which matches no archived list
            // here.
            IEnumerable<Guid> dependencies = (await this.SelectLookUpFields(splist_cache)).Select(@field => new
            {
                field,
                lookupListGuid = this.GetFieldLookupListGuid(@field)
            }).Where(c => this.IsFieldsLookupListReferenced(c.lookupListGuid)).Select(c => c.lookupListGuid);

            return new ListEntry(splist_cache, dependencies);
        }

        /// <summary>
        /// Get the lookup list guid
        /// </summary>
        /// <param name="field"></param>
        private Guid GetFieldLookupListGuid(ArchiveFieldCache @field)
        {
            try
            {
                // Parse throws on malformed schema XML. That is caught below and the field is
                // treated as having no lookup list.
                XAttribute attribute = XElement.Parse(@field.SchemaXml).Attribute("List");
                if (attribute != null)
                {
                    Guid fieldLookupList = Guid.Empty;
                    if (Guid.TryParse(attribute.Value, out fieldLookupList))
                    {
                        return fieldLookupList;
                    }
                }
            }
            catch (Exception ex)
            {
                Diagnostics2.ErrorLogger.GetInstance().WriteError(new Guid(), "DependencyGraph", "GetLookupListGuid", ex.Message);

            }

            return Guid.Empty;
        }

        /// <summary>
        /// Check if the lookupListGuid exist in the Archived lists
        /// </summary>
        /// <param name="lookupListGuid"></param>
        /// <returns>true|false</returns>
        private bool IsFieldsLookupListReferenced(Guid lookupListGuid)
        {
            return _SPLists.FirstOrDefault(c => c.ID.Equals(lookupListGuid)) != null;
        }

        /// <summary>
        /// Return all Lookup fields type list from the specified list
        /// </summary>
        private async Task<IEnumerable<ArchiveFieldCache>> SelectLookUpFields(ArchiveListCache list)
        {
            List<ArchiveFieldCache> lookupFields = new List<ArchiveFieldCache>();
            IEnumerable<ArchiveFieldCache> fields = await list.Fields;

            foreach (ArchiveFieldCache archive_field in fields)
            {
                if (archive_field.FieldType == "Lookup" || archive_field.FieldType == "LookupMulti" || archive_field.FieldType == "LookupWithPicker")
                {
                    // Hidden and base-type lookup fields are ignored, so they never add ordering
                    // constraints.
                    if (!archive_field.Hidden && !archive_field.FromBaseType)
                    {
                        lookupFields.Add(archive_field);
                    }
                }
            }

            return lookupFields;
        }

        /// <summary>
        /// Represents an archived list in the Dependency Graph.
        /// </summary>
        private sealed class ListEntry : SPDependencyObject
        {
            public ListEntry(ArchiveListCache list, IEnumerable<Guid> dependencies)
                : base(list.Title, list.ID, dependencies)
            {
                this.ItemCount = list.ItemCount;
            }

            public int ItemCount { get; private set; }
        }

    }
    /// <summary>
    /// Represents a Dependency Object in the Dependency Graph.
    /// </summary>
    public class SPDependencyObject
    {
        /// <summary>
        /// Initializes a new instance of the SPDependencyObject class which represents an object in the graph.
        /// </summary>
        /// <param name="url">Url reporesenting either a Site, Web or List.</param>
        /// <param name="id">ID of the object.</param>
        /// <param name="dependencies">If S is a site-> list of webs. if W is a web-> list of list ids. etc</param>
        protected SPDependencyObject(string url, Guid id, IEnumerable<Guid> dependencies)
        {
            this.Url = url;
            this.Id = id;
            // Distinct collapses several lookup fields that point to the same list into one
            // reference. It is deferred, so it runs on each enumeration.
            this.References = dependencies.Distinct();
            this.Dependencies = new List<SPDependencyObject>();
        }

        /// <summary>
        /// Gets the Name or URL of the object.
        /// </summary>
        protected internal String Url { get; private set; }

        /// <summary>
        /// Gets the Id of the object.
        /// </summary>
        protected internal Guid Id { get; private set; }

        /// <summary>
        /// Gets a reference to the list of Dependency Objects.
        /// </summary>
        protected internal IEnumerable<SPDependencyObject> Dependencies { get; set; }

        /// <summary>
        /// Gets the references of the current object.
        /// </summary>
        protected internal IEnumerable<Guid> References { get; private set; }

        /// <summary>
        /// Gets a value indicating whether this object is resolved.
        /// </summary>
        protected internal Boolean Resolved { get; private set; }

        /// <summary>
        /// Gets a value indicating whether this instance has circular dependency.
        /// </summary>
        protected internal bool HasCircularDependency
        {
            get
            {
                // This is true when this entry and one of its dependents reference each other.
                // Such entries are skipped in the sorting passes and only added by
                // AddRemainingLists.
                return this.Dependencies.Any(d => this.References.Contains(d.Id));
            }
        }

        /// <summary>
        /// Resolves the Dependency Object against the available Dependency Objects.
        /// </summary>
        /// <param name="resovledList">The resovled list.</param>
        protected internal void Resolve(IEnumerable<Guid> resovledList)
        {
            if (!this.Resolved)
            {
                // A lookup to a list with no entry, such as a skipped 600-template list, is never
                // satisfied. Such a list always ends up in AddRemainingLists.
                var intersection = this.References.Except(resovledList);
                // Once set, Resolved stays true, so repeat calls are ignored.
                this.Resolved = intersection.Count() == 0;
            }
        }
    }
}
