// Stands in for the SharePoint client library's fields (columns) and content types (CSOM), bound to the site model.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.Xml.Linq;
using SharePointStandIn;

namespace Microsoft.SharePoint.Client
{
    public class Field : ClientObject<FieldData>
    {
        internal Field(ClientContext context, Func<FieldData> find, string describe) : base(context, find, describe) { }

        public string InternalName => Data.InternalName;
        public string Title => Data.Title;
    }

    /// <summary>The fields of a web or list.</summary>
    public class FieldCollection : ClientObjectCollection<FieldData, Field>
    {
        readonly Func<List<ContentTypeData>> contentTypes;
        readonly Func<ListData> list;

        internal FieldCollection(ClientContext context, Func<List<FieldData>> fields, Func<List<ContentTypeData>> contentTypes, Func<ListData> list)
            : base(context, fields)
        {
            this.contentTypes = contentTypes;
            this.list = list;
        }

        internal override Field Member(Func<FieldData> find, string describe) => new Field(Context, find, describe);

        public Field GetById(Guid id) => Where(f => f.Id == id, "Field " + id);

        public Field GetByInternalNameOrTitle(string name) => Member(() => FieldData.Find(Data, name), "Column '" + name + "'");

        /// <summary>Adds a field from its schema (Field element: ID, Name, StaticName, DisplayName, Type, Group, Hidden, Required, ReadOnly).</summary>
        public Field AddFieldAsXml(string schemaXml, bool addToDefaultView, AddFieldOptions options)
        {
            FieldData created = null;
            var field = new Field(Context, () => created, "Field");
            Context.Queue(() =>
            {
                XElement x;
                try { x = XElement.Parse(schemaXml); }
                catch (XmlException ex) { throw new ServerException("Field type or schema is not valid: " + ex.Message); }
                string display = (string)x.Attribute("DisplayName");
                // The internal name comes from Name first, then StaticName, then the encoded
                // DisplayName, whatever options are passed. SharePoint works differently: unless
                // AddFieldOptions.AddFieldInternalNameHint is set, it builds the internal name
                // from DisplayName and does not use Name.
                string name = (string)x.Attribute("Name") ?? (string)x.Attribute("StaticName") ?? XmlConvert.EncodeName(display ?? "");
                if (string.IsNullOrEmpty(name)) throw new ServerException("The field has no name.");
                Guid id = Guid.TryParse((string)x.Attribute("ID"), out var g) ? g : Guid.NewGuid();
                var fields = Data;
                if (fields.Any(f => string.Equals(f.InternalName, name, StringComparison.OrdinalIgnoreCase) || f.Id == id))
                    throw new ServerException("A duplicate field name \"" + name + "\" was found.");
                x.SetAttributeValue("ID", "{" + id + "}");
                created = new FieldData
                {
                    Id = id,
                    InternalName = name,
                    StaticName = (string)x.Attribute("StaticName") ?? name,
                    Title = display ?? name,
                    TypeAsString = (string)x.Attribute("Type") ?? "Text",
                    Group = (string)x.Attribute("Group"),
                    Description = (string)x.Attribute("Description"),
                    Hidden = IsTrue(x, "Hidden"),
                    Required = IsTrue(x, "Required"),
                    ReadOnlyField = IsTrue(x, "ReadOnly"),
                    SchemaXml = x.ToString(SaveOptions.DisableFormatting),
                };
                fields.Add(created);
                var types = contentTypes?.Invoke() ?? new List<ContentTypeData>();
                var linked = options.HasFlag(AddFieldOptions.AddToAllContentTypes) ? types
                           : options.HasFlag(AddFieldOptions.AddToDefaultContentType) ? types.Take(1) : Enumerable.Empty<ContentTypeData>();
                foreach (var ct in linked.Where(c => !c.FieldLinks.Contains(name))) ct.FieldLinks.Add(name);
                var view = list?.Invoke()?.Views.FirstOrDefault(v => v.DefaultView);
                if (view != null && (addToDefaultView || options.HasFlag(AddFieldOptions.AddFieldToDefaultView)) && !view.ViewFields.Contains(name))
                    view.ViewFields.Add(name);
            });
            return field;
        }

        static bool IsTrue(XElement x, string attribute) =>
            string.Equals((string)x.Attribute(attribute), "TRUE", StringComparison.OrdinalIgnoreCase);

        /// <summary>Adds an existing (site) column to this collection.</summary>
        public Field Add(Field field)
        {
            Context.Queue(() =>
            {
                var f = field.Data;
                if (!Data.Any(d => d.Id == f.Id || string.Equals(d.InternalName, f.InternalName, StringComparison.OrdinalIgnoreCase))) Data.Add(f);
            });
            return field;
        }
    }

    /// <summary>
    /// This stub defines only four of the client library's flags. The library also has
    /// AddToNoContentType (2), AddFieldInternalNameHint (8) and AddFieldCheckDisplayName (32), and
    /// none of these exists here.
    /// </summary>
    [Flags]
    public enum AddFieldOptions
    {
        /// <summary>
        /// Passed alone, DefaultValue links the new field to no content type in this stub. In
        /// SharePoint, DefaultValue acts like AddToDefaultContentType.
        /// </summary>
        DefaultValue = 0,
        AddToDefaultContentType = 1,
        AddToAllContentTypes = 4,
        AddFieldToDefaultView = 16,
    }

    public class ContentTypeId
    {
        public ContentTypeId(string id)
        {
            StringValue = id;
        }

        public string StringValue { get; }

        public override string ToString() => StringValue;
    }

    public class ContentType : ClientObject<ContentTypeData>
    {
        internal ContentType(ClientContext context, Func<ContentTypeData> find, string describe) : base(context, find, describe) { }

        public ContentTypeId Id => new ContentTypeId(Data.Id);
        public string Name => Data.Name;

        public string SchemaXml => Data.SchemaXml ??
            new XElement("ContentType", new XAttribute("ID", Data.Id ?? ""), new XAttribute("Name", Data.Name ?? ""), new XAttribute("Group", Data.Group ?? ""),
                         new XElement("FieldRefs", Data.FieldLinks.Select(n => new XElement("FieldRef", new XAttribute("Name", n))))).ToString(SaveOptions.DisableFormatting);

        public FieldLinkCollection FieldLinks => new FieldLinkCollection(Context, () => Data.FieldLinks);

        /// <summary>Field link changes are written as they run; nothing is left to push to child types.</summary>
        public void Update(bool updateChildren) { }

        /// <summary>The content type it derives from (a list's content types derive from the site's).</summary>
        public ContentType Parent => new ContentType(Context, () =>
        {
            string parent = Data.ParentId ?? (Data.Id != null && Data.Id.Length > 2 ? Data.Id.Substring(0, Data.Id.Length - 2) : null);
            if (parent == null) return null;
            var site = Context.SiteData;
            return site.AllWebs().SelectMany(w => w.ContentTypes.Concat(w.Lists.SelectMany(l => l.ContentTypes)))
                       .FirstOrDefault(c => string.Equals(c.Id, parent, StringComparison.OrdinalIgnoreCase))
                   ?? new ContentTypeData { Id = parent, Name = parent };
        }, "Parent content type");
    }

    public class ContentTypeCollection : ClientObjectCollection<ContentTypeData, ContentType>
    {
        internal ContentTypeCollection(ClientContext context, Func<List<ContentTypeData>> find) : base(context, find) { }

        internal override ContentType Member(Func<ContentTypeData> find, string describe) => new ContentType(Context, find, describe);

        public ContentType GetById(string contentTypeId) =>
            Where(c => string.Equals(c.Id, contentTypeId, StringComparison.OrdinalIgnoreCase), "Content type " + contentTypeId);

        /// <summary>Creates a content type; without an id it derives one from its parent's (default Item, 0x01).</summary>
        public ContentType Add(ContentTypeCreationInformation info)
        {
            ContentTypeData created = null;
            Context.Queue(() =>
            {
                if (Data.Any(c => string.Equals(c.Name, info.Name, StringComparison.OrdinalIgnoreCase)))
                    throw new ServerException("A duplicate content type name \"" + info.Name + "\" was found.");
                var parent = info.ParentContentType?.Data;
                created = new ContentTypeData
                {
                    Id = info.Id ?? (parent?.Id ?? "0x01") + "00" + Guid.NewGuid().ToString("N").ToUpperInvariant(),
                    Name = info.Name,
                    Description = info.Description,
                    Group = info.Group,
                    ParentId = parent?.Id,
                    FieldLinks = new List<string>(parent?.FieldLinks ?? new List<string>()),
                };
                Data.Add(created);
            });
            return Member(() => created, "Content type " + info.Name);
        }
    }

    public class ContentTypeCreationInformation
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        public string Group { get; set; }
        public ContentType ParentContentType { get; set; }
    }

    public class FieldLink
    {
        internal FieldLink(string name) { Name = name; }

        public string Name { get; }
    }

    public class FieldLinkCreationInformation
    {
        public Field Field { get; set; }
    }

    /// <summary>The columns a content type uses, by internal name.</summary>
    public class FieldLinkCollection : ClientObjectCollection<string, FieldLink>
    {
        internal FieldLinkCollection(ClientContext context, Func<List<string>> find) : base(context, find) { }

        internal override FieldLink Member(Func<string> find, string describe) => new FieldLink(find());

        public void Add(FieldLinkCreationInformation info) =>
            Context.Queue(() => { string name = info.Field.InternalName; if (!Data.Contains(name)) Data.Add(name); });
    }
}
