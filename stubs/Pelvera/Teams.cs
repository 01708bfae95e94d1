// Stand-in for the maker's SharePoint library (Pelvera.SharePoint.Core.Teams): teams, channels, messages and attachments of the SharePoint stand-in's model, with their Graph-shaped JSON.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;
using SharePointStandIn;

namespace Pelvera.SharePoint.Core.Teams
{
    /// <summary>A Teams connection to the tenant.</summary>
    public class TeamContext : ClaimsContext
    {
        internal TeamContext(TenantAccount account) { Account = account; }

        internal TenantAccount Account { get; }
        public string UserName => Account.UserName;
        public Guid TenantId => Account.TenantId;
        public string RootSiteUrl => Account.RootSiteUrl;

        /// <summary>Every team of the tenant's sites.</summary>
        public Task<List<TeamCache>> Teams => Task.Run(() => Account.Sites().SelectMany(s => s.Site.Teams.Select(t => new TeamCache(s, t))).ToList());

        public Task<TeamCache> GetTeamByIdAsync(Guid id) => Task.Run(() =>
        {
            foreach (var store in Account.Sites())
            {
                var team = store.Site.Teams.FirstOrDefault(t => Guid.TryParse(t.Id, out var g) && g == id);
                if (team != null) return new TeamCache(store, team);
            }
            throw new InvalidOperationException("Team does not exist: " + id);
        });
    }

    public class TeamCache
    {
        internal readonly SiteStore Store;
        internal readonly TeamData Data;

        internal TeamCache(SiteStore store, TeamData data)
        {
            Store = store;
            Data = data;
        }

        public Guid ID => Guid.Parse(Data.Id);
        public string DisplayName => Data.DisplayName;
        public string Description => Data.Description;

        public string TeamSchemaJson => new JObject
        {
            ["id"] = Data.Id, ["displayName"] = Data.DisplayName, ["description"] = Data.Description, ["visibility"] = Data.Visibility,
            ["mailNickname"] = Data.MailNickname, ["mailEnabled"] = Data.MailEnabled, ["securityEnabled"] = Data.SecurityEnabled, ["webUrl"] = Data.SiteUrl, ["createdDateTime"] = Data.CreatedDateTime,
        }.ToString();

        /// <summary>The members, one property per member (keyed by login or e-mail).</summary>
        public Task<string> MemberSchemaJson => Task.FromResult(People(Data.Members).ToString());

        /// <summary>The owners: the members who administer the team's site.</summary>
        public Task<string> OwnerSchemaJson => Task.FromResult(People(Data.Members.Where(m => Store.Site.FindUser(m)?.IsSiteAdmin == true)).ToString());

        JObject People(IEnumerable<string> logins)
        {
            var people = new JObject();
            foreach (var login in logins)
            {
                var user = Store.Site.FindUser(login);
                people[login] = new JObject
                {
                    ["id"] = user?.Id.ToString() ?? login, ["displayName"] = user?.Title ?? login, ["email"] = user?.Email ?? login,
                    ["userPrincipalName"] = user?.Email ?? login, ["roles"] = new JArray(user?.IsSiteAdmin == true ? new[] { "owner" } : new string[0]),
                };
            }
            return people;
        }

        public Task<List<ChannelCache>> Channels => Task.FromResult(Data.Channels.Select(c => new ChannelCache(this, c)).ToList());

        public Task<ChannelCache> GetChannelByIdAsync(string id)
        {
            var channel = Data.FindChannel(id) ?? throw new InvalidOperationException("Channel does not exist: " + id);
            return Task.FromResult(new ChannelCache(this, channel));
        }
    }

    public class ChannelCache
    {
        readonly TeamCache team;
        readonly ChannelData data;

        internal ChannelCache(TeamCache team, ChannelData data)
        {
            this.team = team;
            this.data = data;
        }

        public string Id => data.Id;
        public string Name => data.DisplayName;
        public string Description => data.Description;
        public TeamCache ParentTeam => team;

        public string ChannelSchemaJson => new JObject
        {
            ["id"] = data.Id, ["displayName"] = data.DisplayName, ["description"] = data.Description, ["email"] = data.Email ?? string.Empty,
            ["webUrl"] = data.WebUrl ?? string.Empty, ["membershipType"] = data.MembershipType, ["createdDateTime"] = data.CreatedDateTime,
        }.ToString();

        /// <summary>The channel's top-level messages, oldest first; stops when the callback returns false.</summary>
        public async Task GetChannelMessagesAsync(Func<ConversationCache, Task<bool>> onMessage)
        {
            foreach (var message in data.Messages.OrderBy(m => m.CreatedDateTime).ToList())
                if (!await onMessage(new ConversationCache(team, data, message))) break;
        }
    }

    /// <summary>A channel message or reply.</summary>
    public class ConversationCache
    {
        readonly TeamCache team;
        readonly ChannelData channel;
        readonly MessageData data;

        internal ConversationCache(TeamCache team, ChannelData channel, MessageData data)
        {
            this.team = team;
            this.channel = channel;
            this.data = data;
        }

        public string Id => data.Id;

        public List<AttachmentCache> Attachments => data.Attachments.Select(a => new AttachmentCache(team, a)).ToList();

        /// <summary>The message as Graph answers it (chatMessage).</summary>
        public string MessageSchemaJson => new JObject
        {
            ["id"] = data.Id, ["replyToId"] = data.ReplyToId, ["messageType"] = "message", ["subject"] = data.Subject, ["importance"] = data.Importance,
            ["createdDateTime"] = data.CreatedDateTime, ["lastModifiedDateTime"] = data.LastModifiedDateTime ?? data.CreatedDateTime,
            ["deletedDateTime"] = data.DeletedDateTime,
            ["channelIdentity"] = new JObject { ["teamId"] = team.Data.Id, ["channelId"] = channel.Id },
            ["from"] = new JObject { ["user"] = new JObject { ["id"] = data.FromUserId, ["displayName"] = data.FromDisplayName } },
            ["body"] = new JObject { ["contentType"] = data.ContentType, ["content"] = data.Body },
            ["attachments"] = new JArray(data.Attachments.Select(a => new JObject
            {
                ["id"] = a.Id, ["contentType"] = a.ContentType, ["contentUrl"] = a.ContentUrl, ["name"] = a.Name,
            })),
        }.ToString();

        /// <summary>The replies, oldest first; stops when the callback returns false.</summary>
        public async Task GetMessageRepliesAsync(Func<ConversationCache, Task<bool>> onReply)
        {
            foreach (var reply in data.Replies.OrderBy(r => r.CreatedDateTime).ToList())
                if (!await onReply(new ConversationCache(team, channel, reply))) break;
        }
    }

    public class AttachmentCache
    {
        readonly TeamCache team;
        readonly MessageAttachmentData data;

        internal AttachmentCache(TeamCache team, MessageAttachmentData data)
        {
            this.team = team;
            this.data = data;
        }

        public string Name => data.Name;
        /// <summary>Absolute URL of the file the attachment points at (a server-relative one is made absolute on the team's site).</summary>
        public string ContentUrl => string.IsNullOrEmpty(data.ContentUrl) || Uri.IsWellFormedUriString(data.ContentUrl, UriKind.Absolute)
            ? data.ContentUrl
            : team.Store.AbsoluteUrl(data.ContentUrl);
    }
}
