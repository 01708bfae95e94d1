// Part of the SharePoint stand-in: the writes a SharePoint server makes to its content (file upload, versions, deletion), on the site model.
using System;
using System.Collections.Generic;
using System.Linq;

namespace SharePointStandIn
{
    /// <summary>Writes shared by the client API stand-ins; each throws InvalidOperationException with the server's message when SharePoint would refuse.</summary>
    public static class SiteWrites
    {
        /// <summary>Stores a file at a server-relative URL in a library: a new item, or (overwrite) new content for the existing one, keeping a version when the library keeps versions.</summary>
        public static ItemData UploadFile(SiteStore store, string serverRelativeUrl, byte[] content, bool overwrite, int userId)
        {
            string url = UrlUtil.ServerRelative(serverRelativeUrl);
            int cut = url.LastIndexOf('/');
            string folderUrl = url.Substring(0, Math.Max(cut, 0)), name = url.Substring(cut + 1);
            var folder = Located.At(store.Site, folderUrl);
            if (folder == null || (folder.Item != null && !folder.Item.IsFolder))
                throw new InvalidOperationException("File Not Found.");
            var list = folder.List;
            var item = list.FindItemByUrl(url);
            if (item != null && !overwrite)
                throw new InvalidOperationException("A file with the name " + url.TrimStart('/') + " already exists. It was last modified by " + userId + ".");
            if (item != null && item.IsFolder)
                throw new InvalidOperationException("A folder with the name " + url.TrimStart('/') + " already exists.");
            if (item != null && item.CheckedOutById != 0 && item.CheckedOutById != userId)
                throw new InvalidOperationException("The file \"" + url + "\" is checked out for editing by " + item.CheckedOutById + ".");
            if (item == null)
            {
                item = list.AddItem(folder.ServerRelativeUrl, name, false);
                item.ContentTypeId = DefaultContentTypeId(list, "0x0101");
                item.AuthorId = userId;
                item.VersionLabel = list.EnableMinorVersions ? "0.1" : "1.0";
                if (list.EnableModeration) item.ModerationStatus = list.EnableMinorVersions ? 3 : 2;
            }
            else if (list.EnableVersioning)
            {
                NewVersion(list, item, !list.EnableMinorVersions);
            }
            item.FilePath = store.WriteContent(name, content);
            item.Size = content.LongLength;
            item.Modified = DateTime.UtcNow;
            item.EditorId = userId;
            list.LastItemModifiedDate = item.Modified;
            return item;
        }

        /// <summary>Keeps the item's present state as a version and moves its label on (major: 1.3 to 2.0, minor: 1.3 to 1.4).</summary>
        public static void NewVersion(ListData list, ItemData item, bool major)
        {
            ParseLabel(item.VersionLabel, out int maj, out int min);
            item.Versions.Add(new VersionData
            {
                VersionId = maj * 512 + min,
                VersionLabel = item.VersionLabel,
                Created = item.Modified,
                CreatedById = item.EditorId,
                Values = new Dictionary<string, object>(item.Values, StringComparer.OrdinalIgnoreCase),
                FilePath = item.FilePath,
                Size = item.Size,
            });
            if (list.MajorVersionLimit > 0 && item.Versions.Count > list.MajorVersionLimit)
                item.Versions.RemoveRange(0, item.Versions.Count - list.MajorVersionLimit);
            item.VersionLabel = major ? (maj + 1) + ".0" : maj + "." + (min + 1);
        }

        /// <summary>Makes the current minor version the next major one (1.3 to 2.0) without keeping another version.</summary>
        public static void Publish(ItemData item)
        {
            ParseLabel(item.VersionLabel, out int maj, out int min);
            if (min != 0) item.VersionLabel = (maj + 1) + ".0";
        }

        /// <summary>Removes an item; a folder goes with everything below it.</summary>
        public static void DeleteItem(ListData list, ItemData item)
        {
            if (item.IsFolder)
                list.Items.RemoveAll(i => UrlUtil.IsUnder(i.ServerRelativeUrl, item.ServerRelativeUrl));
            else
                list.Items.Remove(item);
            list.LastItemModifiedDate = DateTime.UtcNow;
        }

        /// <summary>The list's first content type deriving from the given one (a folder type for folders), else the given id.</summary>
        public static string DefaultContentTypeId(ListData list, string baseId)
        {
            var ct = list.ContentTypes.FirstOrDefault(c => c.Id != null && c.Id.StartsWith(baseId, StringComparison.OrdinalIgnoreCase)
                                                           && (baseId == "0x0120" || !c.Id.StartsWith("0x0120", StringComparison.OrdinalIgnoreCase)));
            return ct?.Id ?? baseId;
        }

        static void ParseLabel(string label, out int major, out int minor)
        {
            major = 1;
            minor = 0;
            var parts = (label ?? "1.0").Split('.');
            if (parts.Length > 0) int.TryParse(parts[0], out major);
            if (parts.Length > 1) int.TryParse(parts[1], out minor);
        }
    }
}
