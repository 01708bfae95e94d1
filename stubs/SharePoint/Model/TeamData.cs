// Stands in for Microsoft Teams content (teams, channels, messages, replies, attachments), held in the site model.
using System;
using System.Collections.Generic;
using System.Linq;

namespace SharePointStandIn
{
    public class TeamData
    {
        /// <summary>The team's group id.</summary>
        public string Id { get; set; } = Guid.NewGuid().ToString();
        public string DisplayName { get; set; }
        public string Description { get; set; }
        public string Visibility { get; set; } = "Private";
        public string MailNickname { get; set; }
        /// <summary>A team's group is a Microsoft 365 group: mail-enabled, not a security group.</summary>
        public bool MailEnabled { get; set; } = true;
        public bool SecurityEnabled { get; set; }
        /// <summary>URL of the team's SharePoint site.</summary>
        public string SiteUrl { get; set; }
        public DateTime CreatedDateTime { get; set; } = DateTime.UtcNow;
        /// <summary>Login names (or e-mail addresses) of the members.</summary>
        public List<string> Members { get; set; } = new List<string>();
        public List<ChannelData> Channels { get; set; } = new List<ChannelData>();

        public ChannelData FindChannel(string id) => Channels.FirstOrDefault(c => c.Id == id);
    }

    public class ChannelData
    {
        public string Id { get; set; } = "19:" + Guid.NewGuid().ToString("N") + "@thread.tacv2";
        public string DisplayName { get; set; }
        public string Description { get; set; }
        /// <summary>standard, private or shared.</summary>
        public string MembershipType { get; set; } = "standard";
        public string Email { get; set; }
        public string WebUrl { get; set; }
        public DateTime CreatedDateTime { get; set; } = DateTime.UtcNow;
        /// <summary>Top-level messages, each with its replies.</summary>
        public List<MessageData> Messages { get; set; } = new List<MessageData>();

    }

    public class MessageData
    {
        public string Id { get; set; } = DateTime.UtcNow.Ticks.ToString();
        /// <summary>Id of the message this one replies to; null for a top-level message.</summary>
        public string ReplyToId { get; set; }
        public string Subject { get; set; }
        /// <summary>Body content; html or text as ContentType says.</summary>
        public string Body { get; set; }
        public string ContentType { get; set; } = "html";
        public string Importance { get; set; } = "normal";
        public string FromUserId { get; set; }
        public string FromDisplayName { get; set; }
        public DateTime CreatedDateTime { get; set; } = DateTime.UtcNow;
        public DateTime? LastModifiedDateTime { get; set; }
        public DateTime? DeletedDateTime { get; set; }
        public List<MessageAttachmentData> Attachments { get; set; } = new List<MessageAttachmentData>();
        public List<MessageData> Replies { get; set; } = new List<MessageData>();
    }

    public class MessageAttachmentData
    {
        public string Id { get; set; } = Guid.NewGuid().ToString();
        public string Name { get; set; }
        /// <summary>reference (a file in the team's site), or a MIME type.</summary>
        public string ContentType { get; set; } = "reference";
        /// <summary>URL of the file the attachment points at.</summary>
        public string ContentUrl { get; set; }
    }
}
