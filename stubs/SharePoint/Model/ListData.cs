// Stands in for a SharePoint list or library held in the site model (its fields, content types, views, folders and items).
using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json;

namespace SharePointStandIn
{
    /// <summary>A list or document library.</summary>
    public class ListData : SecurableData
    {
        public Guid Id { get; set; } = Guid.NewGuid();
        public string Title { get; set; }
        public string Description { get; set; }
        /// <summary>List template: 100 generic list, 101 document library, 104 announcements, 106 events, 107 tasks, 108 discussion board, 109 picture library ...</summary>
        public int BaseTemplate { get; set; } = 100;
        /// <summary>0 generic list, 1 document library, 3 discussion board, 4 survey, 5 issue.</summary>
        public int BaseType { get; set; }
        public string EntityTypeName { get; set; }
        public bool Hidden { get; set; }
        public string ImageUrl { get; set; }
        public DateTime Created { get; set; } = DateTime.UtcNow;
        public DateTime LastItemModifiedDate { get; set; } = DateTime.UtcNow;
        public bool EnableVersioning { get; set; }
        public bool EnableMinorVersions { get; set; }
        public bool EnableModeration { get; set; }
        public bool ForceCheckout { get; set; }
        public bool EnableAttachments { get; set; } = true;
        public bool EnableFolderCreation { get; set; } = true;
        public bool ContentTypesEnabled { get; set; }
        public int MajorVersionLimit { get; set; } = 500;
        public FolderData RootFolder { get; set; } = new FolderData();
        public List<FieldData> Fields { get; set; } = new List<FieldData>();
        public List<ContentTypeData> ContentTypes { get; set; } = new List<ContentTypeData>();
        public List<ViewData> Views { get; set; } = new List<ViewData>();
        /// <summary>Items, files and folders (folders are items whose FileSystemObjectType is 1).</summary>
        public List<ItemData> Items { get; set; } = new List<ItemData>();
        public int NextItemId { get; set; } = 1;

        [JsonIgnore] public string RootFolderUrl => RootFolder?.ServerRelativeUrl ?? "";
        [JsonIgnore] public bool IsLibrary => BaseType == 1;

        public ItemData FindItem(int id) => Items.FirstOrDefault(i => i.Id == id);

        public ItemData FindItem(Guid uniqueId) => Items.FirstOrDefault(i => i.UniqueId == uniqueId);

        public ItemData FindItemByUrl(string serverRelativeUrl) =>
            Items.FirstOrDefault(i => UrlUtil.SameUrl(i.ServerRelativeUrl, serverRelativeUrl));

        public FieldData FindField(string internalNameOrTitle) => FieldData.Find(Fields, internalNameOrTitle);

        /// <summary>Items directly in a folder (the root folder when the URL is empty).</summary>
        public IEnumerable<ItemData> ItemsIn(string folderServerRelativeUrl)
        {
            string folder = string.IsNullOrEmpty(folderServerRelativeUrl) ? RootFolderUrl : folderServerRelativeUrl;
            return Items.Where(i => UrlUtil.SameUrl(i.FolderUrl, folder));
        }

        public int NewItemId()
        {
            NextItemId = Math.Max(NextItemId, Items.Select(i => i.Id).DefaultIfEmpty(0).Max() + 1);
            return NextItemId++;
        }

        /// <summary>Adds an item (file, folder or list item) in a folder; its id is the list's next one.</summary>
        public ItemData AddItem(string folderUrl, string name, bool isFolder)
        {
            var item = new ItemData
            {
                Id = NewItemId(),
                FolderUrl = string.IsNullOrEmpty(folderUrl) ? RootFolderUrl : UrlUtil.Trim(folderUrl),
                Name = name,
                FileSystemObjectType = isFolder ? 1 : 0,
            };
            Items.Add(item);
            LastItemModifiedDate = DateTime.UtcNow;
            return item;
        }
    }

    /// <summary>A folder's own settings (the root folder of a list; other folders are items).</summary>
    public class FolderData
    {
        public Guid UniqueId { get; set; } = Guid.NewGuid();
        public string Name { get; set; }
        public string ServerRelativeUrl { get; set; }
        public string WelcomePage { get; set; }
        /// <summary>Content type ids in the order the New menu shows them (empty: the list's order).</summary>
        public List<string> UniqueContentTypeOrder { get; set; } = new List<string>();
    }

    /// <summary>A list item, a file with its item, or a folder.</summary>
    public class ItemData : SecurableData
    {
        public int Id { get; set; }
        public Guid UniqueId { get; set; } = Guid.NewGuid();
        /// <summary>0 file or list item, 1 folder.</summary>
        public int FileSystemObjectType { get; set; }
        /// <summary>Leaf name (file or folder name; for a list item "&lt;id&gt;_.000").</summary>
        public string Name { get; set; }
        /// <summary>Server-relative URL of the folder that holds it.</summary>
        public string FolderUrl { get; set; }
        public string ContentTypeId { get; set; }
        public DateTime Created { get; set; } = DateTime.UtcNow;
        public DateTime Modified { get; set; } = DateTime.UtcNow;
        public int AuthorId { get; set; }
        public int EditorId { get; set; }
        /// <summary>Field values by internal name (lookup/user values as { LookupId, LookupValue }, URLs as { Url, Description }).</summary>
        public Dictionary<string, object> Values { get; set; } = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        /// <summary>Current version label, e.g. "2.0".</summary>
        public string VersionLabel { get; set; } = "1.0";
        /// <summary>Earlier versions, oldest first (the current one is the item itself).</summary>
        public List<VersionData> Versions { get; set; } = new List<VersionData>();
        /// <summary>Path of the current file content, relative to the site's folder (files only).</summary>
        public string FilePath { get; set; }
        public long Size { get; set; }
        public List<AttachmentData> Attachments { get; set; } = new List<AttachmentData>();
        /// <summary>Id of the user that has the file checked out; 0 when not checked out.</summary>
        public int CheckedOutById { get; set; }
        /// <summary>Content approval: 0 approved, 1 denied, 2 pending, 3 draft.</summary>
        public int ModerationStatus { get; set; }
        /// <summary>Folders only: content type ids offered for new items in the folder, in order (null: the list's).</summary>
        public List<string> UniqueContentTypeOrder { get; set; }

        [JsonIgnore] public bool IsFolder => FileSystemObjectType == 1;
        [JsonIgnore] public bool IsFile => FileSystemObjectType == 0 && FilePath != null;
        [JsonIgnore] public string ServerRelativeUrl => UrlUtil.Combine(FolderUrl, Name);
        [JsonIgnore] public string Title
        {
            get => Values.TryGetValue("Title", out var t) ? t?.ToString() : null;
            set => Values["Title"] = value;
        }
    }

    /// <summary>An earlier version of an item or file.</summary>
    public class VersionData
    {
        public int VersionId { get; set; }
        public string VersionLabel { get; set; }
        public DateTime Created { get; set; }
        public int CreatedById { get; set; }
        public string CheckInComment { get; set; }
        public Dictionary<string, object> Values { get; set; } = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        /// <summary>Path of this version's file content, relative to the site's folder (files only).</summary>
        public string FilePath { get; set; }
        public long Size { get; set; }
    }

    public class AttachmentData
    {
        public string FileName { get; set; }
        /// <summary>Path of the content, relative to the site's folder.</summary>
        public string FilePath { get; set; }
    }

    /// <summary>A site column or list column.</summary>
    public class FieldData
    {
        public Guid Id { get; set; } = Guid.NewGuid();
        public string InternalName { get; set; }
        public string StaticName { get; set; }
        public string Title { get; set; }
        /// <summary>Text, Note, Number, DateTime, Choice, MultiChoice, Lookup, User, UserMulti, URL, Boolean, Currency, Calculated, TaxonomyFieldType, ...</summary>
        public string TypeAsString { get; set; } = "Text";
        public string Group { get; set; }
        public string Description { get; set; }
        public bool Hidden { get; set; }
        public bool ReadOnlyField { get; set; }
        public bool Required { get; set; }
        public bool FromBaseType { get; set; }
        public string SchemaXml { get; set; }

        public static FieldData Find(IEnumerable<FieldData> fields, string internalNameOrTitle) =>
            fields.FirstOrDefault(f => string.Equals(f.InternalName, internalNameOrTitle, StringComparison.OrdinalIgnoreCase))
            ?? fields.FirstOrDefault(f => string.Equals(f.Title, internalNameOrTitle, StringComparison.OrdinalIgnoreCase));
    }

    public class ContentTypeData
    {
        /// <summary>Content type id, e.g. 0x0101 (document) or 0x0120 (folder).</summary>
        public string Id { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        public string Group { get; set; }
        public string ParentId { get; set; }
        public bool Hidden { get; set; }
        public bool ReadOnly { get; set; }
        public bool Sealed { get; set; }
        public string SchemaXml { get; set; }
        /// <summary>Internal names of the fields the content type uses.</summary>
        public List<string> FieldLinks { get; set; } = new List<string>();
    }

    public class ViewData
    {
        public Guid Id { get; set; } = Guid.NewGuid();
        public string Title { get; set; }
        public string ServerRelativeUrl { get; set; }
        public bool DefaultView { get; set; }
        public bool Hidden { get; set; }
        public bool Paged { get; set; } = true;
        public int RowLimit { get; set; } = 30;
        public string ViewQuery { get; set; }
        public List<string> ViewFields { get; set; } = new List<string>();
    }
}
