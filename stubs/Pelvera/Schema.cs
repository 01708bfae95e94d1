// Stand-in for the maker's SharePoint library (Pelvera.SharePoint.Core): the SharePoint-shaped XML of model objects (web, list, fields, content types, views, permissions, item properties).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using Newtonsoft.Json.Linq;
using SharePointStandIn;

namespace Pelvera.SharePoint.Core
{
    internal static class Schema
    {
        static string Api(string webUrl) => webUrl.TrimEnd('/') + "/_api/";

        public static XElement Web(SPClaimsContext context, WebData web)
        {
            string url = context.Store.AbsoluteUrl(web.ServerRelativeUrl);
            var p = new AtomProperties
            {
                { "Id", web.Id }, { "Title", web.Title }, { "Description", web.Description ?? string.Empty },
                { "Url", url }, { "ServerRelativeUrl", web.ServerRelativeUrl }, { "WebTemplate", (web.WebTemplate ?? "STS#0").Split('#')[0] },
                { "Configuration", web.WebTemplate != null && web.WebTemplate.Contains("#") ? int.Parse(web.WebTemplate.Split('#')[1]) : 0 },
                { "Language", web.Language }, { "UIVersion", 15 }, { "Created", web.Created }, { "LastItemModifiedDate", web.LastItemModifiedDate },
                { "HasUniqueRoleAssignments", web.HasUniqueRoleAssignments },
            };
            return Atom.Entry(Api(url), Api(url) + "Web", "SP.Web", p);
        }

        public static XElement Fields(string webUrl, IEnumerable<FieldData> fields) =>
            Atom.Feed(Api(webUrl), Api(webUrl) + "Fields", fields.Select(f => Atom.Entry(Api(webUrl), Api(webUrl) + "Fields(guid'" + f.Id + "')", "SP.Field", FieldProperties(f))));

        static AtomProperties FieldProperties(FieldData f)
        {
            var schema = FieldSchema(f);
            string type = f.TypeAsString ?? "Text";
            return new AtomProperties
            {
                { "Id", f.Id }, { "InternalName", f.InternalName }, { "StaticName", f.StaticName ?? f.InternalName }, { "Title", f.Title ?? f.InternalName },
                { "TypeAsString", type }, { "FieldTypeKind", FieldTypeKind(type) }, { "FromBaseType", f.FromBaseType },
                { "AllowMultipleValues", type.EndsWith("Multi", StringComparison.Ordinal) },
                { "SchemaXml", schema.ToString(SaveOptions.DisableFormatting) }, { "ReadOnlyField", f.ReadOnlyField }, { "Hidden", f.Hidden },
                { "Required", f.Required }, { "Group", f.Group ?? string.Empty }, { "Description", f.Description ?? string.Empty },
                { "DefaultValue", (string)schema.Element("Default") ?? string.Empty },
                { "LookupField", (string)schema.Attribute("ShowField") ?? string.Empty }, { "LookupList", (string)schema.Attribute("List") ?? string.Empty },
                { "LookupWebId", (string)schema.Attribute("WebId") ?? Guid.Empty.ToString() },
                { "SspId", FieldProperty(f, "SspId") }, { "TermSetId", FieldProperty(f, "TermSetId") }, { "TextField", FieldProperty(f, "TextField") },
                { "Scope", (string)schema.Attribute("Scope") ?? string.Empty }, { "BdcField", string.Empty },
            };
        }

        /// <summary>The field's schema: the one the model keeps, else one made from its settings.</summary>
        public static XElement FieldSchema(FieldData f)
        {
            if (!string.IsNullOrWhiteSpace(f.SchemaXml)) return XElement.Parse(f.SchemaXml);
            return new XElement("Field",
                new XAttribute("ID", "{" + f.Id + "}"), new XAttribute("Name", f.InternalName ?? ""), new XAttribute("StaticName", f.StaticName ?? f.InternalName ?? ""),
                new XAttribute("DisplayName", f.Title ?? f.InternalName ?? ""), new XAttribute("Type", f.TypeAsString ?? "Text"),
                new XAttribute("Required", f.Required ? "TRUE" : "FALSE"), new XAttribute("Hidden", f.Hidden ? "TRUE" : "FALSE"),
                new XAttribute("ReadOnly", f.ReadOnlyField ? "TRUE" : "FALSE"), new XAttribute("Group", f.Group ?? ""));
        }

        /// <summary>A value of the field's schema: an attribute, or a taxonomy field's &lt;Property&gt;&lt;Name/&gt;&lt;Value/&gt;&lt;/Property&gt;; empty when absent.</summary>
        public static string FieldProperty(FieldData f, string name)
        {
            var schema = FieldSchema(f);
            var attribute = (string)schema.Attribute(name);
            if (attribute != null) return attribute;
            var property = schema.Descendants("Property").FirstOrDefault(e => (string)e.Element("Name") == name);
            return (string)property?.Element("Value") ?? string.Empty;
        }

        static int FieldTypeKind(string type)
        {
            switch (type)
            {
                case "Integer": return 1;
                case "Text": return 2;
                case "Note": return 3;
                case "DateTime": return 4;
                case "Counter": return 5;
                case "Choice": return 6;
                case "Lookup": case "LookupMulti": return 7;
                case "Boolean": return 8;
                case "Number": return 9;
                case "Currency": return 10;
                case "URL": return 11;
                case "Computed": return 12;
                case "Guid": return 14;
                case "MultiChoice": return 15;
                case "Calculated": return 17;
                case "File": return 18;
                case "Attachments": return 19;
                case "User": case "UserMulti": return 20;
                case "ModStat": return 23;
                case "ContentTypeId": return 25;
                // Any type not listed here, such as Recurrence, which SharePoint reports as 21,
                // gets 0 in this stub.
                default: return 0;
            }
        }

        public static XElement ContentTypes(string webUrl, IEnumerable<ContentTypeData> contentTypes) =>
            Atom.Feed(Api(webUrl), Api(webUrl) + "ContentTypes", contentTypes.Select(c => Atom.Entry(Api(webUrl), Api(webUrl) + "ContentTypes('" + c.Id + "')", "SP.ContentType", new AtomProperties
            {
                { "Id", new AtomComplex { Type = "SP.ContentTypeId", Properties = { { "StringValue", c.Id } } } },
                { "StringId", c.Id }, { "Name", c.Name }, { "Description", c.Description ?? string.Empty }, { "Group", c.Group ?? string.Empty },
                { "Hidden", c.Hidden }, { "ReadOnly", c.ReadOnly }, { "Sealed", c.Sealed },
                { "SchemaXml", c.SchemaXml ?? ContentTypeSchema(c).ToString(SaveOptions.DisableFormatting) },
            })));

        static XElement ContentTypeSchema(ContentTypeData c) =>
            new XElement("ContentType", new XAttribute("ID", c.Id ?? ""), new XAttribute("Name", c.Name ?? ""), new XAttribute("Group", c.Group ?? ""),
                new XAttribute("Description", c.Description ?? ""),
                new XElement("FieldRefs", c.FieldLinks.Select(n => new XElement("FieldRef", new XAttribute("Name", n)))));

        public static XElement List(SPClaimsContext context, WebData web, ListData list)
        {
            string webUrl = context.Store.AbsoluteUrl(web.ServerRelativeUrl);
            var p = new AtomProperties
            {
                { "Id", list.Id }, { "Title", list.Title }, { "Description", list.Description ?? string.Empty },
                { "BaseTemplate", list.BaseTemplate }, { "BaseType", list.BaseType }, { "EntityTypeName", list.EntityTypeName ?? string.Empty },
                { "ParentWebUrl", web.ServerRelativeUrl }, { "ItemCount", list.Items.Count }, { "LastItemModifiedDate", list.LastItemModifiedDate },
                { "Created", list.Created }, { "Hidden", list.Hidden }, { "EnableVersioning", list.EnableVersioning },
                { "EnableMinorVersions", list.EnableMinorVersions }, { "EnableModeration", list.EnableModeration }, { "ForceCheckout", list.ForceCheckout },
                { "EnableAttachments", list.EnableAttachments }, { "EnableFolderCreation", list.EnableFolderCreation },
                { "ContentTypesEnabled", list.ContentTypesEnabled }, { "MajorVersionLimit", list.MajorVersionLimit },
                { "HasUniqueRoleAssignments", list.HasUniqueRoleAssignments },
                { "ImageUrl", string.IsNullOrEmpty(list.ImageUrl) ? "/_layouts/15/images/" + (list.IsLibrary ? "itdl.png" : "itgen.png") : list.ImageUrl },
            };
            return Atom.Entry(Api(webUrl), Api(webUrl) + "Lists(guid'" + list.Id + "')", "SP.List", p);
        }

        public static XElement RootFolder(string webUrl, ListData list) =>
            Atom.Entry(Api(webUrl), Api(webUrl) + "Lists(guid'" + list.Id + "')/RootFolder", "SP.Folder", new AtomProperties
            {
                { "Name", list.RootFolder?.Name ?? string.Empty }, { "ServerRelativeUrl", list.RootFolderUrl }, { "UniqueId", list.RootFolder?.UniqueId ?? Guid.Empty },
                { "WelcomePage", list.RootFolder?.WelcomePage ?? string.Empty }, { "ItemCount", list.ItemsIn(null).Count() },
            });

        public static XElement Views(string webUrl, ListData list) =>
            Atom.Feed(Api(webUrl), Api(webUrl) + "Lists(guid'" + list.Id + "')/Views", list.Views.Select(v => Atom.Entry(Api(webUrl), Api(webUrl) + "Lists(guid'" + list.Id + "')/Views(guid'" + v.Id + "')", "SP.View", new AtomProperties
            {
                { "Id", v.Id }, { "Title", v.Title }, { "ServerRelativeUrl", v.ServerRelativeUrl ?? string.Empty }, { "DefaultView", v.DefaultView },
                { "Hidden", v.Hidden }, { "Paged", v.Paged }, { "RowLimit", v.RowLimit }, { "ViewQuery", v.ViewQuery ?? string.Empty },
                { "ListViewXml", new XElement("View", new XAttribute("Name", "{" + v.Id.ToString().ToUpperInvariant() + "}"), new XAttribute("DisplayName", v.Title ?? ""),
                    new XElement("Query", v.ViewQuery ?? ""), new XElement("ViewFields", v.ViewFields.Select(n => new XElement("FieldRef", new XAttribute("Name", n)))),
                    new XElement("RowLimit", new XAttribute("Paged", v.Paged ? "TRUE" : "FALSE"), v.RowLimit)).ToString(SaveOptions.DisableFormatting) },
            })));

        /// <summary>
        /// RoleDefinitionBindings comes inline here as a list of role names, with an id's own text
        /// where no role definition matches, while SharePoint REST gives a deferred link to the
        /// SP.RoleDefinition entries unless they are expanded.
        /// </summary>
        public static XElement RoleAssignments(SPClaimsContext context, string webUrl, SecurableData securable) =>
            Atom.Feed(Api(webUrl), Api(webUrl) + "RoleAssignments", securable.RoleAssignments.Select(ra =>
            {
                var principal = context.Store.Site.FindPrincipal(ra.PrincipalId);
                return Atom.Entry(Api(webUrl), Api(webUrl) + "RoleAssignments(" + ra.PrincipalId + ")", "SP.RoleAssignment", new AtomProperties
                {
                    { "PrincipalId", ra.PrincipalId }, { "Title", principal?.Title ?? string.Empty }, { "LoginName", principal?.LoginName ?? string.Empty },
                    { "PrincipalType", principal?.PrincipalType ?? 0 },
                    { "RoleDefinitionBindings", ra.RoleDefinitionIds.Select(id => context.Store.Site.FindRoleDefinition(id)?.Name ?? id.ToString()).ToList() },
                });
            }));

        /// <summary>An item as REST answers it: the item's own properties (a file's check-in comment always, empty when none), then the file's (a library) or the values as text (a list).</summary>
        public static XElement Item(SPListCache list, ItemData item)
        {
            string webUrl = list.ParentWeb.Url;
            var p = new AtomProperties
            {
                { "FileSystemObjectType", item.FileSystemObjectType }, { "Id", item.Id }, { "ID", item.Id }, { "ContentTypeId", item.ContentTypeId ?? string.Empty },
                { "GUID", item.UniqueId }, { "Created", item.Created }, { "Modified", item.Modified },
                { "AuthorId", item.AuthorId }, { "EditorId", item.EditorId }, { "OData__UIVersionString", item.VersionLabel },
                { "Attachments", item.Attachments.Count > 0 }, { "OData__ModerationStatus", item.ModerationStatus },
            };
            if (item.IsFile && !item.Values.ContainsKey("_CheckinComment")) p.Add("OData__CheckinComment", string.Empty);
            foreach (var value in item.Values)
            {
                if (p.Any(x => string.Equals(x.Key, value.Key, StringComparison.OrdinalIgnoreCase))) continue;
                AddValue(p, value.Key.StartsWith("_") ? "OData_" + value.Key : value.Key, value.Value);
            }
            var entry = Atom.Entry(Api(webUrl), Api(webUrl) + "Lists(guid'" + list.ID + "')/Items(" + item.Id + ")", "SP.Data." + (list.EntityTypeName ?? "List") + "Item", p);

            var second = new AtomProperties();
            if (item.IsFile || item.IsFolder)
            {
                second.Add("Name", item.Name);
                second.Add("ServerRelativeUrl", item.ServerRelativeUrl);
                second.Add("Length", item.Size);
                second.Add("TimeCreated", item.Created);
                second.Add("TimeLastModified", item.Modified);
                second.Add("UIVersionLabel", item.VersionLabel);
                second.Add("UniqueId", item.UniqueId);
            }
            else
            {
                foreach (var value in item.Values) second.Add(value.Key.StartsWith("_") ? "OData_" + value.Key : value.Key, Text(value.Value));
            }
            entry.Add(new XElement(XName.Get("entry", Atom.AtomNs), new XElement(XName.Get("content", Atom.AtomNs), new XAttribute("type", "application/xml"), Atom.Properties(second))));
            return entry;
        }

        /// <summary>A field value as REST writes it: user/lookup values as &lt;Name&gt;Id, URL and taxonomy values as complex values.</summary>
        static void AddValue(AtomProperties p, string name, object value)
        {
            switch (value)
            {
                case JObject o when o["LookupId"] != null:
                    p.Add(name + "Id", (int)o["LookupId"]);
                    break;
                case JObject o when o["TermGuid"] != null:
                    p.Add(name, new AtomComplex { Type = "SP.Taxonomy.TaxonomyFieldValue", Properties = { { "Label", (string)o["Label"] }, { "TermGuid", (string)o["TermGuid"] }, { "WssId", (int?)o["WssId"] ?? -1 } } });
                    break;
                case JObject o when o["Url"] != null:
                    p.Add(name, new AtomComplex { Type = "SP.FieldUrlValue", Properties = { { "Description", (string)o["Description"] ?? string.Empty }, { "Url", (string)o["Url"] } } });
                    break;
                case JArray a when a.Count > 0 && a[0] is JObject first && first["LookupId"] != null:
                    p.Add(name + "Id", a.Select(x => (int)x["LookupId"]).ToList());
                    break;
                case JArray a:
                    p.Add(name, a.Select(x => x.ToString()).ToList());
                    break;
                case JValue v:
                    p.Add(name, v.Value);
                    break;
                default:
                    p.Add(name, value);
                    break;
            }
        }

        static string Text(object value)
        {
            switch (value)
            {
                case JObject o when o["LookupValue"] != null: return (string)o["LookupValue"];
                case JObject o when o["Label"] != null: return (string)o["Label"];
                case JObject o when o["Url"] != null: return (string)o["Url"] + ", " + (string)o["Description"];
                case JArray a: return string.Join("; ", a.Select(x => x is JObject xo ? (string)xo["LookupValue"] ?? (string)xo["Label"] : x.ToString()));
                case DateTime t: return t.ToString("g");
                default: return Convert.ToString(value);
            }
        }

        public static string AttachmentUrl(ListData list, ItemData item, AttachmentData attachment) =>
            UrlUtil.Combine(UrlUtil.Combine(UrlUtil.Combine(list.RootFolderUrl, "Attachments"), item.Id.ToString()), attachment.FileName);

        public static string VersionUrl(WebData web, ItemData item, VersionData version)
        {
            string below = item.ServerRelativeUrl.Substring(UrlUtil.Trim(web.ServerRelativeUrl).TrimEnd('/').Length).TrimStart('/');
            return UrlUtil.Combine(UrlUtil.Combine(UrlUtil.Combine(web.ServerRelativeUrl, "_vti_history"), version.VersionId.ToString()), below);
        }

        /// <summary>"2.1" → 2 * 512 + 1.</summary>
        public static int VersionNumber(string label)
        {
            var parts = (label ?? "1.0").Split('.');
            int.TryParse(parts[0], out int major);
            int minor = 0;
            if (parts.Length > 1) int.TryParse(parts[1], out minor);
            return major * 512 + minor;
        }

        public static AtomProperties Principal(PrincipalData principal)
        {
            // IsHiddenInUI is always false in this stub, while SharePoint reports each principal's
            // own setting.
            var p = new AtomProperties
            {
                { "Id", principal.Id }, { "Title", principal.Title }, { "LoginName", principal.LoginName }, { "PrincipalType", principal.PrincipalType },
                { "IsHiddenInUI", false },
            };
            if (principal is UserData user)
            {
                p.Add("Email", user.Email ?? string.Empty);
                p.Add("IsSiteAdmin", user.IsSiteAdmin);
            }
            if (principal is GroupData group)
            {
                p.Add("Description", group.Description ?? string.Empty);
            }
            return p;
        }

        /// <summary>A row of the site's user information list.</summary>
        public static AtomProperties UserInfoItem(PrincipalData principal)
        {
            bool isGroup = principal is GroupData;
            // Deleted is always false in this stub, while SharePoint's user information list keeps
            // the row's own value.
            return new AtomProperties
            {
                { "FileSystemObjectType", 0 }, { "Id", principal.Id }, { "ID", principal.Id },
                { "ContentTypeId", isGroup ? "0x010B00" : "0x010A00" }, { "ContentType", isGroup ? "SharePointGroup" : "Person" },
                { "Title", principal.Title }, { "Name", principal.LoginName }, { "EMail", (principal as UserData)?.Email ?? string.Empty },
                { "IsSiteAdmin", (principal as UserData)?.IsSiteAdmin ?? false }, { "Deleted", false },
                { "Notes", (principal as GroupData)?.Description ?? string.Empty },
            };
        }
    }
}
