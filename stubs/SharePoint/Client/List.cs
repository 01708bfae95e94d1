// Stands in for the SharePoint client library's lists, list items, queries and attachments (CSOM), bound to the lists of the site model.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Newtonsoft.Json.Linq;
using SharePointStandIn;

namespace Microsoft.SharePoint.Client
{
    public class List : SecurableObject<ListData>
    {
        readonly Func<WebData> web;
        bool? forceCheckout, enableVersioning, enableMinorVersions, enableModeration, enableAttachments, enableFolderCreation, contentTypesEnabled;
        /// <summary>
        /// Unlike the client library's List, which has a settable Description, this stub has no
        /// public Description property. The description field therefore stays null, and Update
        /// never changes the list's description.
        /// </summary>
        string title, description;

        internal List(ClientContext context, Func<WebData> web, Func<ListData> find, string describe) : base(context, find, describe)
        {
            this.web = web;
        }

        internal WebData WebData => web();

        public Guid Id => Data.Id;
        public string Title { get => title ?? Data.Title; set => title = value; }
        public bool ForceCheckout { get => forceCheckout ?? Data.ForceCheckout; set => forceCheckout = value; }
        public bool EnableVersioning { get => enableVersioning ?? Data.EnableVersioning; set => enableVersioning = value; }
        public bool EnableMinorVersions { get => enableMinorVersions ?? Data.EnableMinorVersions; set => enableMinorVersions = value; }
        public bool EnableModeration { get => enableModeration ?? Data.EnableModeration; set => enableModeration = value; }
        public bool EnableAttachments { get => enableAttachments ?? Data.EnableAttachments; set => enableAttachments = value; }
        public bool EnableFolderCreation { get => enableFolderCreation ?? Data.EnableFolderCreation; set => enableFolderCreation = value; }
        public bool ContentTypesEnabled { get => contentTypesEnabled ?? Data.ContentTypesEnabled; set => contentTypesEnabled = value; }

        public Folder RootFolder => new Folder(Context, () => new Located { List = Data }, "Root folder");
        public FieldCollection Fields => new FieldCollection(Context, () => Data.Fields, () => Data.ContentTypes, () => Data);
        public ContentTypeCollection ContentTypes => new ContentTypeCollection(Context, () => Data.ContentTypes);

        /// <summary>Sends the settings changed on the client.</summary>
        public void Update()
        {
            string t = title, de = description;
            bool? fc = forceCheckout, ev = enableVersioning, em = enableMinorVersions, mo = enableModeration, ea = enableAttachments, ef = enableFolderCreation, ct = contentTypesEnabled;
            Context.Queue(() =>
            {
                var d = Data;
                if (t != null) d.Title = t;
                if (de != null) d.Description = de;
                if (fc.HasValue) d.ForceCheckout = fc.Value;
                if (ev.HasValue) d.EnableVersioning = ev.Value;
                if (em.HasValue) d.EnableMinorVersions = em.Value;
                if (mo.HasValue) d.EnableModeration = mo.Value;
                if (ea.HasValue) d.EnableAttachments = ea.Value;
                if (ef.HasValue) d.EnableFolderCreation = ef.Value;
                if (ct.HasValue) d.ContentTypesEnabled = ct.Value;
            });
        }

        /// <summary>A new item (or folder), created in the list when its Update is sent.</summary>
        public ListItem AddItem(ListItemCreationInformation parameters) => new ListItem(this, parameters ?? new ListItemCreationInformation());

        public ListItem GetItemById(int id) => new ListItem(Context, () => Data, () => Data.FindItem(id), "Item " + id);

        public ListItem GetItemById(string id) =>
            int.TryParse(id, out int n) ? GetItemById(n) : new ListItem(Context, () => Data, () => null, "Item " + id);

        public ListItemCollection GetItems(CamlQuery query) => new ListItemCollection(this, query ?? CamlQuery.CreateAllItemsQuery());

        internal override SecurableData Parent => WebData;

        internal override IEnumerable<SecurableData> Children => Data.Items;
    }

    public class ListCollection : ClientObjectCollection<ListData, List>
    {
        readonly Web web;

        internal ListCollection(Web web) : base(web.Context, () => web.Data.Lists)
        {
            this.web = web;
        }

        internal override List Member(Func<ListData> find, string describe) => new List(Context, () => web.Data, find, describe);

        public List GetByTitle(string title) => Member(() => web.Data.FindList(title), "List '" + title + "' at site with URL '" + Context.Url + "'");

        public List GetById(Guid id) => Member(() => web.Data.FindList(id), "List '" + id + "' at site with URL '" + Context.Url + "'");

        /// <summary>Creates a list from a template: 101 and the other library templates make a document library, the rest a list.</summary>
        public List Add(ListCreationInformation parameters)
        {
            ListData created = null;
            var list = new List(Context, () => web.Data, () => created, "List '" + parameters.Title + "'");
            Context.Queue(() =>
            {
                var w = web.Data;
                if (w.FindList(parameters.Title) != null)
                    throw new ServerException("A list, survey, discussion board, or document library with the specified title already exists in this Web site.  Please choose another title.");
                created = NewList(w, parameters);
                w.Lists.Add(created);
            });
            return list;
        }

        static readonly int[] LibraryTemplates = { 101, 109, 115, 119, 130, 700, 851 };

        static ListData NewList(WebData web, ListCreationInformation p)
        {
            int template = p.TemplateType == 0 ? 100 : p.TemplateType;
            bool library = LibraryTemplates.Contains(template);
            string leaf = string.IsNullOrEmpty(p.Url) ? new string((p.Title ?? "").Where(c => !char.IsWhiteSpace(c)).ToArray()) : p.Url.Trim('/');
            string url = UrlUtil.Combine(web.ServerRelativeUrl, library ? leaf : "Lists/" + leaf);
            var list = new ListData
            {
                Title = p.Title,
                Description = p.Description,
                BaseTemplate = template,
                BaseType = library ? 1 : template == 102 ? 4 : template == 1100 ? 5 : 0,
                EntityTypeName = leaf.Replace(" ", "_x0020_") + (library ? "" : "List"),
                EnableAttachments = !library,
                RootFolder = new FolderData { Name = leaf, ServerRelativeUrl = url },
            };
            list.Fields.Add(new FieldData { Id = new Guid("fa564e0f-0c70-4ab9-b863-0177e6ddd247"), InternalName = "Title", StaticName = "Title", Title = "Title", FromBaseType = true });
            if (library)
            {
                list.Fields.Add(new FieldData { Id = new Guid("8553196d-ec8d-4564-9861-3dbe931050c8"), InternalName = "FileLeafRef", StaticName = "FileLeafRef", Title = "Name", TypeAsString = "File", FromBaseType = true });
                list.ContentTypes.Add(new ContentTypeData { Id = "0x0101" + Guid.NewGuid().ToString("N").ToUpperInvariant(), Name = "Document", ParentId = "0x0101", FieldLinks = { "FileLeafRef", "Title" } });
            }
            else if (template == 108)
            {
                list.ContentTypes.Add(new ContentTypeData { Id = "0x012002" + Guid.NewGuid().ToString("N").ToUpperInvariant(), Name = "Discussion", ParentId = "0x012002", FieldLinks = { "Title" } });
                list.ContentTypes.Add(new ContentTypeData { Id = "0x0107" + Guid.NewGuid().ToString("N").ToUpperInvariant(), Name = "Message", ParentId = "0x0107" });
            }
            else
            {
                list.ContentTypes.Add(new ContentTypeData { Id = "0x0100" + Guid.NewGuid().ToString("N").ToUpperInvariant(), Name = "Item", ParentId = "0x01", FieldLinks = { "Title" } });
            }
            list.ContentTypes.Add(new ContentTypeData { Id = "0x0120" + Guid.NewGuid().ToString("N").ToUpperInvariant(), Name = "Folder", ParentId = "0x0120" });
            list.Views.Add(new ViewData
            {
                Title = library ? "All Documents" : "All Items",
                DefaultView = true,
                ServerRelativeUrl = url + (library ? "/Forms/AllItems.aspx" : "/AllItems.aspx"),
                ViewFields = library ? new List<string> { "DocIcon", "LinkFilename", "Modified", "Editor" } : new List<string> { "LinkTitle" },
            });
            return list;
        }
    }

    public class ListCreationInformation
    {
        public string Title { get; set; }
        public string Description { get; set; }
        public int TemplateType { get; set; }
        public string Url { get; set; }
    }

    public class ListItemCreationInformation
    {
        public string FolderUrl { get; set; }
        public string LeafName { get; set; }
        public FileSystemObjectType UnderlyingObjectType { get; set; }
    }

    /// <summary>
    /// Only Folder = 1 is defined here. The client library's FileSystemObjectType also has Invalid
    /// = -1, File = 0 and Web = 2. A default ListItemCreationInformation carries 0, which the
    /// library calls File and which Create treats as not a folder.
    /// </summary>
    public enum FileSystemObjectType
    {
        Folder = 1,
    }

    /// <summary>
    /// An item, file item or folder item. Values set on it stay on the client until Update (or ValidateUpdateListItem) is
    /// sent; Update keeps a version first when the list keeps versions. A new item from AddItem is made by its first Update.
    /// </summary>
    public class ListItem : SecurableObject<ItemData>
    {
        readonly Func<ListData> list;
        readonly ListItemCreationInformation creation;
        readonly Dictionary<string, object> pending = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        ItemData created;

        internal ListItem(ClientContext context, Func<ListData> list, Func<ItemData> find, string describe) : base(context, find, describe)
        {
            this.list = list;
        }

        internal ListItem(List parent, ListItemCreationInformation creation) : base(parent.Context, null, "Item")
        {
            list = () => parent.Data;
            this.creation = creation;
            SetFinder(() => created);
        }

        internal ListData ListData => list();

        public int Id => Data.Id;

        public object this[string fieldName]
        {
            get => pending.TryGetValue(fieldName, out var v) ? v : ItemFields.Get(Data, fieldName);
            set => pending[fieldName] = value;
        }

        public List ParentList
        {
            get
            {
                var l = list();
                return new List(Context, () => Context.SiteData.AllWebs().FirstOrDefault(w => w.Lists.Contains(l)), list, "List");
            }
        }

        public File File => new File(Context, () => Data.IsFile ? new Located { List = list(), Item = Data } : null, "File of " + Describe);

        public AttachmentCollection AttachmentFiles => new AttachmentCollection(this);

        public void Update() => Send(null, true);

        /// <summary>Sends the given values (as form text) with those set on the client; with bNewDocumentUpdate no version is kept.</summary>
        public IList<ListItemFormUpdateValue> ValidateUpdateListItem(IList<ListItemFormUpdateValue> formValues, bool bNewDocumentUpdate, string checkInComment = null, bool datesInUTC = false)
        {
            foreach (var f in formValues ?? new List<ListItemFormUpdateValue>())
                pending[f.FieldName] = f.FieldValue;
            Send(checkInComment, !bNewDocumentUpdate);
            return formValues;
        }

        void Send(string comment, bool keepVersion)
        {
            var values = new Dictionary<string, object>(pending, StringComparer.OrdinalIgnoreCase);
            pending.Clear();
            Context.Queue(() =>
            {
                var l = list();
                ItemData item;
                if (creation != null && created == null)
                {
                    item = created = Create(l, creation);
                }
                else
                {
                    item = Data;
                    if (keepVersion && l.EnableVersioning && item.FileSystemObjectType == 0) SiteWrites.NewVersion(l, item, !l.EnableMinorVersions);
                }
                ItemFields.Apply(l, item, values, Context.CurrentUserId);
                if (comment != null && item.Versions.Count > 0) item.Versions.Last().CheckInComment = comment;
            });
        }

        /// <summary>Makes a new item or folder in the list (for AddItem and the discussion utilities).</summary>
        internal ItemData Create(ListData l, ListItemCreationInformation info)
        {
            string folderUrl = string.IsNullOrEmpty(info.FolderUrl) ? l.RootFolderUrl : UrlUtil.ServerRelative(info.FolderUrl);
            if (!UrlUtil.SameUrl(folderUrl, l.RootFolderUrl) && l.FindItemByUrl(folderUrl)?.IsFolder != true)
                throw new ServerException("File Not Found.");
            bool folder = info.UnderlyingObjectType == FileSystemObjectType.Folder;
            if (folder && l.FindItemByUrl(UrlUtil.Combine(folderUrl, info.LeafName)) != null)
                throw new ServerException("A file or folder with the name " + UrlUtil.Combine(folderUrl, info.LeafName).TrimStart('/') + " already exists.");
            var item = l.AddItem(folderUrl, folder ? info.LeafName : null, folder);
            if (!folder) item.Name = item.Id + "_.000";
            item.ContentTypeId = SiteWrites.DefaultContentTypeId(l, folder ? "0x0120" : "0x01");
            item.AuthorId = item.EditorId = Context.CurrentUserId;
            item.VersionLabel = l.EnableMinorVersions && l.BaseType == 1 ? "0.1" : "1.0";
            if (folder) item.Title = info.LeafName;
            created = item;
            return item;
        }

        public void DeleteObject()
        {
            Context.Queue(() => SiteWrites.DeleteItem(list(), Data));
        }

        /// <summary>The folder that holds the item, else its list.</summary>
        internal override SecurableData Parent => (SecurableData)list().FindItemByUrl(Data.FolderUrl) ?? list();

        internal override IEnumerable<SecurableData> Children =>
            Data.IsFolder ? list().Items.Where(i => i != Data && UrlUtil.IsUnder(i.ServerRelativeUrl, Data.ServerRelativeUrl)) : Enumerable.Empty<SecurableData>();
    }

    /// <summary>How item fields map onto the site model (system fields onto the item's own properties).</summary>
    static class ItemFields
    {
        public static object Get(ItemData item, string name)
        {
            switch (name.ToLowerInvariant())
            {
                case "id": return item.Id;
                case "contenttypeid": return item.ContentTypeId;
                case "created": return item.Created;
                case "modified": return item.Modified;
                case "author": case "authorid": return item.AuthorId;
                case "editor": case "editorid": return item.EditorId;
                case "fileleafref": return item.IsFolder || item.IsFile ? item.Name : item.Values.TryGetValue("FileLeafRef", out var n) ? n : item.Name;
                case "fileref": return item.ServerRelativeUrl;
                case "filedirref": return item.FolderUrl;
                case "fsobjtype": return item.FileSystemObjectType;
                case "_uiversionstring": return item.VersionLabel;
                case "_moderationstatus": return item.ModerationStatus;
                case "uniqueid": case "guid": return item.UniqueId;
                case "file_x0020_size": return item.IsFile ? item.Size : null;
                case "checkoutuser": return item.CheckedOutById == 0 ? null : item.CheckedOutById;
                case "attachments": return item.Attachments.Count > 0;
                default: return item.Values.TryGetValue(name, out var v) ? Read(v) : null;
            }
        }

        /// <summary>A value as the client library hands it out (a URL value read back from site.json becomes a FieldUrlValue again).</summary>
        static object Read(object v) =>
            v is JObject o && o["Url"] != null ? new FieldUrlValue { Url = (string)o["Url"], Description = (string)o["Description"] } : v;

        public static void Apply(ListData list, ItemData item, Dictionary<string, object> values, int userId)
        {
            bool modified = false, editor = false;
            foreach (var kv in values)
            {
                object v = kv.Value;
                switch (kv.Key.ToLowerInvariant())
                {
                    case "id": break;
                    case "contenttypeid": item.ContentTypeId = v?.ToString(); break;
                    case "created": item.Created = ToDate(v, kv.Key); break;
                    case "modified": item.Modified = ToDate(v, kv.Key); modified = true; break;
                    case "author": item.AuthorId = ToUserId(v, kv.Key); break;
                    case "editor": item.EditorId = ToUserId(v, kv.Key); editor = true; break;
                    case "_moderationstatus": item.ModerationStatus = Convert.ToInt32(v, CultureInfo.InvariantCulture); break;
                    case "fileleafref":
                        if (item.IsFolder || item.IsFile) Rename(list, item, v?.ToString());
                        else item.Values["FileLeafRef"] = v;
                        break;
                    default: item.Values[kv.Key] = v; break;
                }
            }
            if (!modified) item.Modified = DateTime.UtcNow;
            if (!editor) item.EditorId = userId;
            list.LastItemModifiedDate = DateTime.UtcNow;
        }

        static void Rename(ListData list, ItemData item, string name)
        {
            if (string.IsNullOrEmpty(name) || name == item.Name) return;
            string oldUrl = item.ServerRelativeUrl, newUrl = UrlUtil.Combine(item.FolderUrl, name);
            if (list.FindItemByUrl(newUrl) != null)
                throw new ServerException("A file or folder with the name " + newUrl.TrimStart('/') + " already exists.");
            foreach (var child in list.Items.Where(i => i != item && UrlUtil.IsUnder(i.FolderUrl, oldUrl)))
                child.FolderUrl = newUrl + UrlUtil.ServerRelative(child.FolderUrl).Substring(oldUrl.Length);
            item.Name = name;
        }

        static DateTime ToDate(object v, string field)
        {
            if (v is DateTime d) return d;
            if (v is string s && DateTime.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal, out var p)) return p;
            if (v is string s2 && DateTime.TryParse(s2, CultureInfo.CurrentCulture, DateTimeStyles.None, out var p2)) return p2;
            throw new ServerException("Invalid date/time value for field " + field + ".");
        }

        static int ToUserId(object v, string field)
        {
            if (v is int i) return i;
            if (v is long l) return (int)l;
            string s = v?.ToString() ?? "";
            int cut = s.IndexOf(";#", StringComparison.Ordinal);
            if (int.TryParse(cut >= 0 ? s.Substring(0, cut) : s, out int id)) return id;
            throw new ServerException("Invalid data has been used to update the list item. The field you are trying to update may be read only.", field);
        }
    }

    /// <summary>Items of a list that a query selects, read when the batch that loads them runs.</summary>
    public class ListItemCollection : ClientObjectCollection<ItemData, ListItem>
    {
        readonly List list;

        internal ListItemCollection(List list, CamlQuery query) : base(list.Context, () => query.Select(list.Data))
        {
            this.list = list;
        }

        internal override ListItem Member(Func<ItemData> find, string describe) => new ListItem(Context, () => list.Data, find, describe);

        public ListItem this[int index] => Member(() => Data[index], "Item");
    }

    /// <summary>A CAML query: the folder to look in, the scope (Recursive, RecursiveAll, FilesOnly), a Where of Eq, Neq, Contains, BeginsWith, IsNull, IsNotNull, And, Or, and RowLimit.</summary>
    public class CamlQuery
    {
        public string ViewXml { get; set; }
        public string FolderServerRelativeUrl { get; set; }

        public static CamlQuery CreateAllItemsQuery() => new CamlQuery { ViewXml = "<View Scope=\"RecursiveAll\"><Query></Query></View>" };

        internal List<ItemData> Select(ListData list)
        {
            XElement view = string.IsNullOrWhiteSpace(ViewXml) ? new XElement("View") : XElement.Parse(ViewXml);
            string scope = (string)view.Attribute("Scope") ?? "";
            string folder = string.IsNullOrEmpty(FolderServerRelativeUrl) ? list.RootFolderUrl : UrlUtil.ServerRelative(FolderServerRelativeUrl);
            bool recursive = scope.StartsWith("Recursive", StringComparison.OrdinalIgnoreCase);
            IEnumerable<ItemData> items = list.Items.Where(i => recursive
                ? UrlUtil.IsUnder(i.FolderUrl, folder)
                : UrlUtil.SameUrl(i.FolderUrl, folder));
            if (scope.Equals("Recursive", StringComparison.OrdinalIgnoreCase) || scope.Equals("FilesOnly", StringComparison.OrdinalIgnoreCase))
                items = items.Where(i => !i.IsFolder);
            var where = view.Descendants("Where").FirstOrDefault();
            if (where != null && where.Elements().Any()) items = items.Where(i => Matches(where.Elements().First(), i));
            var limit = view.Descendants("RowLimit").FirstOrDefault();
            // The client library's CamlQuery also has ListItemCollectionPosition, which pages on
            // past the first RowLimit rows. This stub has no such property, so only the first n
            // matching items can be reached. Select also never reads an OrderBy, so items come
            // back in the list's stored order rather than in the requested sort.
            if (limit != null && int.TryParse(limit.Value.Trim(), out int n) && n > 0) items = items.Take(n);
            return items.ToList();
        }

        static bool Matches(XElement e, ItemData item)
        {
            var parts = e.Elements().ToList();
            switch (e.Name.LocalName)
            {
                case "And": return parts.All(p => Matches(p, item));
                case "Or": return parts.Any(p => Matches(p, item));
            }
            string field = (string)e.Element("FieldRef")?.Attribute("Name");
            string actual = Text(ItemFields.Get(item, field ?? ""));
            string wanted = e.Element("Value")?.Value ?? "";
            switch (e.Name.LocalName)
            {
                // The comparisons below work on the text form from Text, ignoring the Value
                // element's Type attribute. For example, a DateTime compares as
                // "2020-01-02T03:04:05Z" and a bool as "1" or "0". The server's CAML compares by
                // field type instead.
                case "Eq": return string.Equals(actual, wanted, StringComparison.OrdinalIgnoreCase);
                case "Neq": return !string.Equals(actual, wanted, StringComparison.OrdinalIgnoreCase);
                case "Contains": return actual != null && actual.IndexOf(wanted, StringComparison.OrdinalIgnoreCase) >= 0;
                case "BeginsWith": return actual != null && actual.StartsWith(wanted, StringComparison.OrdinalIgnoreCase);
                case "IsNull": return string.IsNullOrEmpty(actual);
                case "IsNotNull": return !string.IsNullOrEmpty(actual);
                // Operators that the server's CAML accepts but this stub lacks, such as Gt, Lt,
                // Geq, Leq or In, end here with a ServerException. The server evaluates them
                // instead.
                default: throw new ServerException("Cannot complete this action. The query element " + e.Name.LocalName + " is not supported here.");
            }
        }

        static string Text(object v) =>
            v == null ? null : v is bool b ? (b ? "1" : "0") : v is DateTime d ? d.ToString("s", CultureInfo.InvariantCulture) + "Z" : Convert.ToString(v, CultureInfo.InvariantCulture);
    }

    /// <summary>
    /// Unlike the client library's class, this stub has no ErrorMessage or HasException.
    /// ValidateUpdateListItem hands the sent list back unchanged without validating each field, so
    /// no per-field error can be read from the result.
    /// </summary>
    public class ListItemFormUpdateValue
    {
        public string FieldName { get; set; }
        public string FieldValue { get; set; }
    }

    public class FieldUrlValue
    {
        public string Url { get; set; }
        public string Description { get; set; }
    }

    /// <summary>
    /// The client library's Attachment exposes FileName and ServerRelativeUrl; this stub's
    /// Attachment has no properties. Both AttachmentCollection.Add and the collection's members
    /// give back an empty object, so nothing about the stored attachment can be read from it.
    /// </summary>
    public class Attachment
    {
    }

    public class AttachmentCollection : ClientObjectCollection<AttachmentData, Attachment>
    {
        readonly ListItem item;

        internal AttachmentCollection(ListItem item) : base(item.Context, () => item.Data.Attachments)
        {
            this.item = item;
        }

        internal override Attachment Member(Func<AttachmentData> find, string describe) => new Attachment();

        /// <summary>Adds a file to the item's attachments; the list must allow attachments.</summary>
        public Attachment Add(AttachmentCreationInformation attachmentCreationInfo)
        {
            var result = new Attachment();
            Context.Queue(() =>
            {
                var list = item.ListData;
                var data = item.Data;
                if (!list.EnableAttachments) throw new ServerException("Attachments are disabled for this list.");
                if (data.Attachments.Any(a => string.Equals(a.FileName, attachmentCreationInfo.FileName, StringComparison.OrdinalIgnoreCase)))
                    throw new ServerException("A file with the name " + attachmentCreationInfo.FileName + " already exists.");
                byte[] bytes;
                using (var copy = new MemoryStream())
                {
                    attachmentCreationInfo.ContentStream.CopyTo(copy);
                    bytes = copy.ToArray();
                }
                data.Attachments.Add(new AttachmentData
                {
                    FileName = attachmentCreationInfo.FileName,
                    FilePath = Context.Store.WriteContent(attachmentCreationInfo.FileName, bytes),
                });
                data.Modified = DateTime.UtcNow;
            });
            return result;
        }
    }

    public class AttachmentCreationInformation
    {
        public string FileName { get; set; }
        public Stream ContentStream { get; set; }
    }
}
