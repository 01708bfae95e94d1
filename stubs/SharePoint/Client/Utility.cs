// Stands in for the SharePoint client library's discussion helpers (Microsoft.SharePoint.Client.Utilities.Utility) on the site model.
using SharePointStandIn;

namespace Microsoft.SharePoint.Client.Utilities
{
    public static class Utility
    {
        /// <summary>A new discussion (a folder of the discussion board), made when the batch runs; set its fields and Update it.</summary>
        public static ListItem CreateNewDiscussion(ClientContext context, List list, string title)
        {
            var item = list.AddItem(new ListItemCreationInformation { LeafName = title, UnderlyingObjectType = FileSystemObjectType.Folder });
            context.Queue(() =>
            {
                var data = list.Data;
                var created = item.Create(data, new ListItemCreationInformation { LeafName = title, UnderlyingObjectType = FileSystemObjectType.Folder });
                created.ContentTypeId = SiteWrites.DefaultContentTypeId(data, "0x012002");
                created.Title = title;
            });
            return item;
        }

        /// <summary>A new reply inside the discussion of the given item, made when the batch runs.</summary>
        public static ListItem CreateNewDiscussionReply(ClientContext context, ListItem parent)
        {
            var list = parent.ParentList;
            ListItem reply = null;
            reply = list.AddItem(new ListItemCreationInformation());
            context.Queue(() =>
            {
                var data = parent.ListData;
                var discussion = parent.Data;
                string folder = discussion.IsFolder ? discussion.ServerRelativeUrl : discussion.FolderUrl;
                var created = reply.Create(data, new ListItemCreationInformation { FolderUrl = folder });
                created.ContentTypeId = SiteWrites.DefaultContentTypeId(data, "0x0107");
                created.Values["ParentItemID"] = discussion.Id;
            });
            return reply;
        }
    }
}
