// Stands in for the SharePoint client library's files and folders (CSOM): upload, download, check-out/in and deletion on the site model.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using SharePointStandIn;

namespace Microsoft.SharePoint.Client
{
    /// <summary>A list's root folder or a folder item, found by its server-relative URL.</summary>
    public class Folder : ClientObject<Located>
    {
        IList<ContentTypeId> contentTypeOrder;

        internal Folder(ClientContext context, string serverRelativeUrl)
            : this(context, () => FolderAt(context, serverRelativeUrl), "Folder " + serverRelativeUrl) { }

        internal Folder(ClientContext context, Func<Located> find, string describe) : base(context, find, describe) { }

        static Located FolderAt(ClientContext context, string url)
        {
            var at = Located.At(context.SiteData, url);
            return at != null && (at.Item == null || at.Item.IsFolder) ? at : null;
        }

        public string ServerRelativeUrl => Data.ServerRelativeUrl;

        public FileCollection Files => new FileCollection(this);

        /// <summary>Content types offered for new items in the folder, in order (empty: the list's).</summary>
        public IList<ContentTypeId> UniqueContentTypeOrder
        {
            get => contentTypeOrder ?? ((Data.Item != null ? Data.Item.UniqueContentTypeOrder : Data.List.RootFolder.UniqueContentTypeOrder) ?? new List<string>()).Select(id => new ContentTypeId(id)).ToList();
            set => contentTypeOrder = value;
        }

        public void Update()
        {
            var order = contentTypeOrder?.Select(c => c.StringValue).ToList();
            Context.Queue(() =>
            {
                if (order == null) return;
                if (Data.Item != null) Data.Item.UniqueContentTypeOrder = order;
                else Data.List.RootFolder.UniqueContentTypeOrder = order;
            });
        }

        public void DeleteObject()
        {
            Context.Queue(() =>
            {
                if (Data.Item == null) throw new ServerException("The root folder of a list cannot be deleted.");
                SiteWrites.DeleteItem(Data.List, Data.Item);
            });
        }
    }

    public class File : ClientObject<Located>
    {
        internal File(ClientContext context, string serverRelativeUrl)
            : this(context, () => FileAt(context, serverRelativeUrl), "File " + serverRelativeUrl) { }

        internal File(ClientContext context, Func<Located> find, string describe) : base(context, find, describe) { }

        static Located FileAt(ClientContext context, string url)
        {
            var at = Located.At(context.SiteData, url);
            return at?.Item != null && !at.Item.IsFolder ? at : null;
        }

        public string ServerRelativeUrl => Data.Item.ServerRelativeUrl;

        public ListItem ListItemAllFields =>
            new ListItem(Context, () => Data.List, () => Data.Item, "List item of " + Describe);

        /// <summary>The content, read when the batch runs.</summary>
        public ClientResult<Stream> OpenBinaryStream()
        {
            var result = new ClientResult<Stream>();
            Context.Queue(() => result.Value = new MemoryStream(Context.Store.ReadContent(Data.Item.FilePath)), false);
            return result;
        }

        public void CheckOut()
        {
            Context.Queue(() =>
            {
                var item = Data.Item;
                if (item.CheckedOutById != 0)
                    throw new ServerException("The file \"" + item.ServerRelativeUrl + "\" is checked out for editing by " + item.CheckedOutById + ".");
                item.CheckedOutById = Context.CurrentUserId;
            });
        }

        /// <summary>Checks the file in: a minor or major check-in keeps the present state as a version; an overwrite check-in replaces the current version.</summary>
        public void CheckIn(string comment, CheckinType checkInType)
        {
            Context.Queue(() =>
            {
                var item = Data.Item;
                if (item.CheckedOutById == 0)
                    throw new ServerException("The file \"" + item.ServerRelativeUrl + "\" is not checked out.");
                item.CheckedOutById = 0;
                if (checkInType == CheckinType.MajorCheckIn) SiteWrites.Publish(item);
                if (item.Versions.Count > 0 && checkInType == CheckinType.OverwriteCheckIn) item.Versions.Last().CheckInComment = comment;
                item.Values["_CheckinComment"] = comment;
            });
        }

        public void DeleteObject()
        {
            Context.Queue(() => SiteWrites.DeleteItem(Data.List, Data.Item));
        }

        /// <summary>Uploads content outside the batch, at once (the stand-in of the direct HTTP PUT).</summary>
        public static void SaveBinaryDirect(ClientContext context, string serverRelativeUrl, Stream stream, bool overwriteIfExists)
        {
            if (context.Store == null) throw NotFound();
            byte[] bytes;
            using (var copy = new MemoryStream())
            {
                stream.CopyTo(copy);
                bytes = copy.ToArray();
            }
            lock (context.Store)
            {
                try
                {
                    SiteWrites.UploadFile(context.Store, serverRelativeUrl, bytes, overwriteIfExists, context.CurrentUserId);
                }
                catch (InvalidOperationException ex)
                {
                    throw new WebException("The remote server returned an error: (409) Conflict. " + ex.Message);
                }
                context.Store.Save();
            }
        }

        /// <summary>Downloads content outside the batch, at once (the stand-in of the direct HTTP GET).</summary>
        public static FileInformation OpenBinaryDirect(ClientContext context, string serverRelativeUrl)
        {
            var at = context.Store == null ? null : Located.At(context.Store.Site, serverRelativeUrl);
            if (at?.Item == null || at.Item.IsFolder) throw NotFound();
            return new FileInformation(new MemoryStream(context.Store.ReadContent(at.Item.FilePath)));
        }

        static WebException NotFound() =>
            new WebException("The remote server returned an error: (404) Not Found.", null, WebExceptionStatus.ProtocolError, null);
    }

    /// <summary>
    /// The client library's CheckinType also has MinorCheckIn = 0, which this stub leaves out. Here
    /// a minor check-in can only be passed as (CheckinType)0. CheckIn then treats it like any value
    /// other than MajorCheckIn: it releases the check-out without publishing, and it doesn't set
    /// the last version's comment the way OverwriteCheckIn does.
    /// </summary>
    public enum CheckinType
    {
        MajorCheckIn = 1,
        OverwriteCheckIn = 2,
    }

    public class FileInformation : IDisposable
    {
        internal FileInformation(Stream stream)
        {
            Stream = stream;
        }

        public Stream Stream { get; }

        public void Dispose() => Stream?.Dispose();
    }

    /// <summary>The files directly in a folder.</summary>
    public class FileCollection : ClientObjectCollection<ItemData, File>
    {
        readonly Folder folder;

        internal FileCollection(Folder folder) : base(folder.Context, () => folder.Data.List.ItemsIn(folder.Data.ServerRelativeUrl).Where(i => !i.IsFolder).ToList())
        {
            this.folder = folder;
        }

        internal override File Member(Func<ItemData> find, string describe) =>
            new File(Context, () => new Located { List = folder.Data.List, Item = find() }, describe);

        /// <summary>Uploads a file (Url: a name in the folder or a server-relative URL).</summary>
        public File Add(FileCreationInformation parameters)
        {
            Located created = null;
            var file = new File(Context, () => created, "File " + parameters.Url);
            Context.Queue(() =>
            {
                string url = parameters.Url ?? "";
                if (!url.StartsWith("/")) url = UrlUtil.Combine(folder.Data.ServerRelativeUrl, url);
                byte[] bytes = parameters.Content;
                if (bytes == null)
                {
                    using (var copy = new MemoryStream())
                    {
                        parameters.ContentStream?.CopyTo(copy);
                        bytes = copy.ToArray();
                    }
                }
                try
                {
                    var item = SiteWrites.UploadFile(Context.Store, url, bytes, parameters.Overwrite, Context.CurrentUserId);
                    created = Located.At(Context.Store.Site, item.ServerRelativeUrl);
                }
                catch (InvalidOperationException ex)
                {
                    throw new ServerException(ex.Message);
                }
            });
            return file;
        }
    }

    public class FileCreationInformation
    {
        public byte[] Content { get; set; }
        public Stream ContentStream { get; set; }
        public bool Overwrite { get; set; }
        public string Url { get; set; }
    }
}
