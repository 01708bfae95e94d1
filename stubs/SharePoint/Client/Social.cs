// Stands in for the SharePoint client library's social feed API (Microsoft.SharePoint.Client.Social): posts are kept as items of the web's MicroFeed list in the site model.
using System;
using System.Linq;
using SharePointStandIn;

namespace Microsoft.SharePoint.Client.Social
{
    /// <summary>Creates posts and replies in the feed of the context's web; a thread id names the post's item in the MicroFeed list.</summary>
    public class SocialFeedManager
    {
        readonly ClientContext context;

        public SocialFeedManager(ClientContext context)
        {
            this.context = context;
        }

        /// <summary>Posts to a site feed (targetId: the web's newsfeed.aspx URL, or null) or replies to a thread (targetId: its id).</summary>
        public ClientResult<SocialThread> CreatePost(string targetId, SocialPostCreationData postCreationData)
        {
            var result = new ClientResult<SocialThread>();
            context.Queue(() =>
            {
                var web = context.Web.Data;
                var feed = web.FindList("MicroFeed");
                if (feed == null)
                {
                    feed = new ListData
                    {
                        Title = "MicroFeed",
                        BaseTemplate = 544,
                        Hidden = true,
                        RootFolder = new FolderData { Name = "MicroFeed", ServerRelativeUrl = UrlUtil.Combine(web.ServerRelativeUrl, "Lists/MicroFeed") },
                    };
                    web.Lists.Add(feed);
                }
                ItemData root = null;
                if (!string.IsNullOrEmpty(targetId) && !targetId.Contains("/"))
                {
                    root = feed.Items.FirstOrDefault(i => ThreadId(feed, i) == targetId);
                    if (root == null) throw new ServerException("The thread " + targetId + " was not found.");
                }
                var item = feed.AddItem(feed.RootFolderUrl, null, false);
                item.Name = item.Id + "_.000";
                item.AuthorId = item.EditorId = context.CurrentUserId;
                item.Values["PostAuthor"] = postCreationData.ContentItems?.FirstOrDefault()?.AccountName;
                item.Values["ContentData"] = postCreationData.ContentText;
                if (postCreationData.Attachment != null)
                    item.Values["MediaLinkUISnippet"] = postCreationData.Attachment.Uri;
                if (root != null)
                    item.Values["RootPostID"] = root.Id;
                result.Value = new SocialThread { Id = ThreadId(feed, root ?? item) };
            });
            return result;
        }

        static string ThreadId(ListData feed, ItemData item) => "1." + feed.Id.ToString("N") + "." + item.UniqueId.ToString("N") + "." + item.Id;
    }

    public class SocialThread
    {
        public string Id { get; internal set; }
    }

    public class SocialPostCreationData
    {
        public string ContentText { get; set; }
        public SocialDataItem[] ContentItems { get; set; }
        public SocialAttachment Attachment { get; set; }
    }

    public class SocialDataItem
    {
        public string AccountName { get; set; }
    }

    public class SocialAttachment
    {
        public SocialAttachmentKind AttachmentKind { get; set; }
        public string Uri { get; set; }
    }

    public enum SocialAttachmentKind
    {
        Image = 0,
    }
}
