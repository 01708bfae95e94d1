// Stands in for the content of a SharePoint site collection (its webs, lists, items, people, term store and Teams), kept as JSON.
using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json;

namespace SharePointStandIn
{
    /// <summary>A site collection: its root web with nested webs, its people, permission levels, term store and Teams.</summary>
    public class SiteData
    {
        public Guid Id { get; set; } = Guid.NewGuid();
        /// <summary>Server-relative URL of the site collection, e.g. /sites/demo.</summary>
        public string ServerRelativeUrl { get; set; } = "/";
        public WebData RootWeb { get; set; } = new WebData();
        public List<UserData> Users { get; set; } = new List<UserData>();
        public List<GroupData> Groups { get; set; } = new List<GroupData>();
        public List<RoleDefinitionData> RoleDefinitions { get; set; } = new List<RoleDefinitionData>();
        public TermStoreData TermStore { get; set; } = new TermStoreData();
        public List<TeamData> Teams { get; set; } = new List<TeamData>();
        /// <summary>Next id handed to a new user or group.</summary>
        public int NextPrincipalId { get; set; } = 100;

        /// <summary>The root web and every web below it.</summary>
        public IEnumerable<WebData> AllWebs() => RootWeb.SelfAndDescendants();

        public WebData FindWeb(string serverRelativeUrl) =>
            AllWebs().FirstOrDefault(w => UrlUtil.SameUrl(w.ServerRelativeUrl, serverRelativeUrl));

        public WebData FindWeb(Guid id) => AllWebs().FirstOrDefault(w => w.Id == id);

        /// <summary>The deepest web whose URL starts the given server-relative URL.</summary>
        public WebData FindWebContaining(string serverRelativeUrl) =>
            AllWebs().Where(w => UrlUtil.IsUnder(serverRelativeUrl, w.ServerRelativeUrl))
                     .OrderByDescending(w => w.ServerRelativeUrl.Length).FirstOrDefault();

        public PrincipalData FindPrincipal(int id) =>
            (PrincipalData)Users.FirstOrDefault(u => u.Id == id) ?? Groups.FirstOrDefault(g => g.Id == id);

        public UserData FindUser(string loginName) =>
            Users.FirstOrDefault(u => string.Equals(u.LoginName, loginName, StringComparison.OrdinalIgnoreCase)
                                      || string.Equals(u.Email, loginName, StringComparison.OrdinalIgnoreCase));

        public GroupData FindGroup(string title) =>
            Groups.FirstOrDefault(g => string.Equals(g.Title, title, StringComparison.OrdinalIgnoreCase));

        public RoleDefinitionData FindRoleDefinition(int id) => RoleDefinitions.FirstOrDefault(r => r.Id == id);

        public RoleDefinitionData FindRoleDefinition(string name) =>
            RoleDefinitions.FirstOrDefault(r => string.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase));

        public int NewPrincipalId()
        {
            int used = Users.Select(u => u.Id).Concat(Groups.Select(g => g.Id)).DefaultIfEmpty(0).Max();
            NextPrincipalId = Math.Max(NextPrincipalId, used + 1);
            return NextPrincipalId++;
        }

        /// <summary>Finds the web, list and item (file, folder or list item) at a server-relative URL; the parts not found are null.</summary>
        public (WebData Web, ListData List, ItemData Item) Locate(string serverRelativeUrl)
        {
            var web = FindWebContaining(serverRelativeUrl);
            if (web == null) return (null, null, null);
            var list = web.Lists.Where(l => UrlUtil.IsUnder(serverRelativeUrl, l.RootFolderUrl))
                                .OrderByDescending(l => l.RootFolderUrl.Length).FirstOrDefault();
            if (list == null) return (web, null, null);
            var item = list.FindItemByUrl(serverRelativeUrl);
            return (web, list, item);
        }
    }

    /// <summary>A web (site) with its lists, fields, content types, permissions and sub-webs.</summary>
    public class WebData : SecurableData
    {
        public Guid Id { get; set; } = Guid.NewGuid();
        public string Title { get; set; }
        public string Description { get; set; }
        public string ServerRelativeUrl { get; set; } = "/";
        public string WebTemplate { get; set; } = "STS#3";
        public int Language { get; set; } = 1033;
        public DateTime Created { get; set; } = DateTime.UtcNow;
        public DateTime LastItemModifiedDate { get; set; } = DateTime.UtcNow;
        public List<WebData> Webs { get; set; } = new List<WebData>();
        public List<ListData> Lists { get; set; } = new List<ListData>();
        public List<FieldData> Fields { get; set; } = new List<FieldData>();
        public List<ContentTypeData> ContentTypes { get; set; } = new List<ContentTypeData>();

        public IEnumerable<WebData> SelfAndDescendants() => new[] { this }.Concat(Webs.SelectMany(w => w.SelfAndDescendants()));

        public ListData FindList(Guid id) => Lists.FirstOrDefault(l => l.Id == id);

        public ListData FindList(string title) =>
            Lists.FirstOrDefault(l => string.Equals(l.Title, title, StringComparison.OrdinalIgnoreCase));

    }

    /// <summary>Anything that can hold its own permissions (web, list, item).</summary>
    public class SecurableData
    {
        public bool HasUniqueRoleAssignments { get; set; }
        public List<RoleAssignmentData> RoleAssignments { get; set; } = new List<RoleAssignmentData>();

        /// <summary>Gives the object its own permissions, copying those it inherited when asked.</summary>
        public void BreakInheritance(IEnumerable<RoleAssignmentData> inherited, bool copyRoleAssignments)
        {
            if (HasUniqueRoleAssignments) return;
            HasUniqueRoleAssignments = true;
            RoleAssignments = copyRoleAssignments && inherited != null
                ? inherited.Select(r => new RoleAssignmentData { PrincipalId = r.PrincipalId, RoleDefinitionIds = r.RoleDefinitionIds.ToList() }).ToList()
                : new List<RoleAssignmentData>();
        }

        public RoleAssignmentData AssignmentOf(int principalId, bool create)
        {
            var ra = RoleAssignments.FirstOrDefault(r => r.PrincipalId == principalId);
            if (ra == null && create)
            {
                ra = new RoleAssignmentData { PrincipalId = principalId };
                RoleAssignments.Add(ra);
            }
            return ra;
        }
    }

    public class RoleAssignmentData
    {
        public int PrincipalId { get; set; }
        public List<int> RoleDefinitionIds { get; set; } = new List<int>();
    }

    /// <summary>A permission level.</summary>
    public class RoleDefinitionData
    {
        public int Id { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        /// <summary>Role type: 0 none, 1 guest, 2 reader, 3 contributor, 4 web designer, 5 administrator, 6 editor.</summary>
        public int RoleTypeKind { get; set; }
        public bool Hidden { get; set; }
        public int Order { get; set; }
        /// <summary>Names of the permissions the level grants (PermissionKind names).</summary>
        public List<string> BasePermissions { get; set; } = new List<string>();
    }

    public abstract class PrincipalData
    {
        public int Id { get; set; }
        public string Title { get; set; }
        public string LoginName { get; set; }
        /// <summary>1 user, 2 distribution list, 4 security group, 8 SharePoint group.</summary>
        public abstract int PrincipalType { get; }
    }

    public class UserData : PrincipalData
    {
        public string Email { get; set; }
        public bool IsSiteAdmin { get; set; }
        /// <summary>True for a domain/security group added as a user.</summary>
        public bool IsSecurityGroup { get; set; }
        [JsonIgnore] public override int PrincipalType => IsSecurityGroup ? 4 : 1;
    }

    public class GroupData : PrincipalData
    {
        public string Description { get; set; }
        public int OwnerId { get; set; }
        public List<int> MemberIds { get; set; } = new List<int>();
        [JsonIgnore] public override int PrincipalType => 8;
    }
}
