// Stands in for the SharePoint client library's users, groups, permission levels and role assignments (CSOM), bound to the site model.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using SharePointStandIn;

namespace Microsoft.SharePoint.Client
{
    /// <summary>A web, list or item: it holds its own role assignments or inherits its parent's.</summary>
    public abstract class SecurableObject<TData> : ClientObject<TData> where TData : SecurableData
    {
        protected SecurableObject(ClientContext context, Func<TData> find, string describe = null) : base(context, find, describe) { }

        /// <summary>The object it inherits from (null at the root web).</summary>
        internal abstract SecurableData Parent { get; }

        /// <summary>Every object below it, for clearing their own permissions.</summary>
        internal abstract IEnumerable<SecurableData> Children { get; }

        public RoleAssignmentCollection RoleAssignments => new RoleAssignmentCollection(Context, () => Data, () => Effective());

        public void BreakRoleInheritance(bool copyRoleAssignments, bool clearSubscopes)
        {
            Context.Queue(() =>
            {
                var data = Data;
                if (Parent != null) data.BreakInheritance(Inherited(), copyRoleAssignments);
                if (clearSubscopes)
                {
                    foreach (var child in Children.Where(c => c.HasUniqueRoleAssignments))
                    {
                        child.HasUniqueRoleAssignments = false;
                        child.RoleAssignments.Clear();
                    }
                }
            });
        }

        /// <summary>The assignments in force: its own, or those of the nearest parent holding its own.</summary>
        internal List<RoleAssignmentData> Effective() => Data.HasUniqueRoleAssignments || Parent == null ? Data.RoleAssignments : Inherited();

        List<RoleAssignmentData> Inherited()
        {
            var p = Parent;
            if (p == null) return Data.RoleAssignments;
            var site = Context.SiteData;
            while (p != null && !p.HasUniqueRoleAssignments)
            {
                var next = ParentOf(site, p);
                if (next == null) break;
                p = next;
            }
            return p.RoleAssignments;
        }

        static SecurableData ParentOf(SiteData site, SecurableData child)
        {
            foreach (var web in site.AllWebs())
            {
                if (web.Webs.Contains(child)) return web;
                foreach (var list in web.Lists)
                {
                    if (list == child) return web;
                    if (child is ItemData item && list.Items.Contains(item)) return (SecurableData)list.FindItemByUrl(item.FolderUrl) ?? list;
                }
            }
            return null;
        }
    }

    public class Principal : ClientObject<PrincipalData>
    {
        internal Principal(ClientContext context, Func<PrincipalData> find, string describe) : base(context, find, describe) { }

        public int Id => Data.Id;
    }

    public class User : Principal
    {
        internal User(ClientContext context, Func<PrincipalData> find, string describe) : base(context, find, describe) { }

    }

    public class Group : Principal
    {
        internal Group(ClientContext context, Func<PrincipalData> find, string describe) : base(context, find, describe) { }

        public UserCollection Users => new UserCollection(Context, this);
    }

    /// <summary>The site's users, or the members of a group.</summary>
    public class UserCollection : ClientObjectCollection<UserData, User>
    {
        readonly Group group;

        internal UserCollection(ClientContext context, Group group) : base(context, () =>
            group == null ? context.SiteData.Users
                          : context.SiteData.Users.Where(u => ((GroupData)group.Data).MemberIds.Contains(u.Id)).ToList())
        {
            this.group = group;
        }

        internal override User Member(Func<UserData> find, string describe) => new User(Context, find, describe);

        public User GetById(int id) => Where(u => u.Id == id, "User cannot be found (id " + id + ")");

        /// <summary>Adds a user of the site to the group.</summary>
        public User AddUser(User user)
        {
            Context.Queue(() =>
            {
                // AddUser fails here on the site's own user collection, where the group is null,
                // unlike the client library, where Web.SiteUsers.AddUser adds the user to the
                // site.
                if (group == null) throw new ServerException("AddUser adds a user to a group.");
                var members = ((GroupData)group.Data).MemberIds;
                int id = user.Id;
                if (!members.Contains(id)) members.Add(id);
            });
            return user;
        }
    }

    public class GroupCollection : ClientObjectCollection<GroupData, Group>
    {
        internal GroupCollection(ClientContext context) : base(context, () => context.SiteData.Groups) { }

        internal override Group Member(Func<GroupData> find, string describe) => new Group(Context, find, describe);

        public Group GetById(int id) => Where(g => g.Id == id, "Group cannot be found (id " + id + ")");

        public Group GetByName(string name) => Member(() => Context.SiteData.FindGroup(name), "Group cannot be found (" + name + ")");

        public Group Add(GroupCreationInformation parameters)
        {
            GroupData created = null;
            var group = new Group(Context, () => created, "Group " + parameters.Title);
            Context.Queue(() =>
            {
                var site = Context.SiteData;
                if (site.FindGroup(parameters.Title) != null || site.FindUser(parameters.Title) != null)
                    throw new ServerException("The specified name is already in use.");
                created = new GroupData
                {
                    Id = site.NewPrincipalId(),
                    Title = parameters.Title,
                    LoginName = parameters.Title,
                    Description = parameters.Description,
                    OwnerId = Context.CurrentUserId,
                };
                site.Groups.Add(created);
            });
            return group;
        }
    }

    public class GroupCreationInformation
    {
        public string Title { get; set; }
        public string Description { get; set; }
    }

    public class RoleDefinition : ClientObject<RoleDefinitionData>
    {
        internal RoleDefinition(ClientContext context, Func<RoleDefinitionData> find, string describe) : base(context, find, describe) { }

        public int Id => Data.Id;
    }

    public class RoleDefinitionCollection : ClientObjectCollection<RoleDefinitionData, RoleDefinition>
    {
        internal RoleDefinitionCollection(ClientContext context) : base(context, () => context.SiteData.RoleDefinitions) { }

        internal override RoleDefinition Member(Func<RoleDefinitionData> find, string describe) => new RoleDefinition(Context, find, describe);

        public RoleDefinition GetByName(string name) => Member(() => Context.SiteData.FindRoleDefinition(name), "Permission level '" + name + "'");

    }

    /// <summary>Permission levels to give a principal; filled on the client, sent with RoleAssignments.Add.</summary>
    public class RoleDefinitionBindingCollection : IEnumerable<RoleDefinition>
    {
        readonly List<RoleDefinition> items = new List<RoleDefinition>();
        readonly RoleAssignment owner;

        public RoleDefinitionBindingCollection(ClientContext context)
        {
            Context = context;
        }

        internal RoleDefinitionBindingCollection(RoleAssignment owner) : this(owner.Context)
        {
            this.owner = owner;
        }

        public ClientContext Context { get; }

        public void Add(RoleDefinition roleDefinition)
        {
            if (owner != null) owner.Pending.Add(roleDefinition);
            else items.Add(roleDefinition);
        }

        public void RemoveAll()
        {
            if (owner != null) owner.Pending.Clear();
            items.Clear();
            if (owner != null) owner.RemoveAllPending = true;
        }

        internal IEnumerable<RoleDefinition> Items => items;

        public IEnumerator<RoleDefinition> GetEnumerator()
        {
            if (owner == null) return items.GetEnumerator();
            var site = Context.SiteData;
            return owner.Data.RoleDefinitionIds.Select(id => site.FindRoleDefinition(id)).Where(r => r != null)
                        .Select(r => new RoleDefinition(Context, () => r, r.Name)).ToList().GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class RoleAssignment : ClientObject<RoleAssignmentData>
    {
        internal RoleAssignment(ClientContext context, Func<RoleAssignmentData> find, string describe = "Role assignment") : base(context, find, describe) { }

        internal readonly List<RoleDefinition> Pending = new List<RoleDefinition>();
        internal bool RemoveAllPending;

        public RoleDefinitionBindingCollection RoleDefinitionBindings => new RoleDefinitionBindingCollection(this);

        /// <summary>Sends the bindings changed on the client.</summary>
        public void Update()
        {
            bool clear = RemoveAllPending;
            var add = Pending.ToList();
            RemoveAllPending = false;
            Pending.Clear();
            Context.Queue(() =>
            {
                var ids = Data.RoleDefinitionIds;
                if (clear) ids.Clear();
                foreach (var r in add)
                    if (!ids.Contains(r.Id)) ids.Add(r.Id);
            });
        }

    }

    public class RoleAssignmentCollection : ClientObjectCollection<RoleAssignmentData, RoleAssignment>
    {
        readonly Func<SecurableData> owner;

        internal RoleAssignmentCollection(ClientContext context, Func<SecurableData> owner, Func<List<RoleAssignmentData>> effective) : base(context, effective)
        {
            this.owner = owner;
        }

        internal override RoleAssignment Member(Func<RoleAssignmentData> find, string describe) => new RoleAssignment(Context, find, describe);

        /// <summary>Gives a principal the permission levels of the bindings; the object must hold its own permissions.</summary>
        public RoleAssignment Add(Principal principal, RoleDefinitionBindingCollection roleBindings)
        {
            RoleAssignmentData created = null;
            var defs = roleBindings?.Items.ToList() ?? new List<RoleDefinition>();
            Context.Queue(() =>
            {
                if (principal == null) throw new ServerException("Value cannot be null. Parameter name: principal");
                var target = owner();
                if (!target.HasUniqueRoleAssignments && !(target is WebData w && Context.SiteData.RootWeb == w))
                    throw new ServerException("This operation is not allowed on an object that inherits permissions.");
                int id = principal.Id;
                var ids = defs.Select(d => d.Id).ToList();
                created = target.AssignmentOf(id, true);
                foreach (var r in ids)
                    if (!created.RoleDefinitionIds.Contains(r)) created.RoleDefinitionIds.Add(r);
            });
            return new RoleAssignment(Context, () => created);
        }

        public RoleAssignment GetByPrincipal(Principal principal) => Where(r => r.PrincipalId == principal.Id, "Role assignment of the principal");

    }

    /// <summary>Written by name into the archive's permission settings (XML), so every value keeps its name.</summary>
    [Flags]
    public enum PrincipalType
    {
        None = 0,
        User = 1,
        DistributionList = 2,
        SecurityGroup = 4,
        SharePointGroup = 8,
        All = 15,
    }

    /// <summary>Read by name from the site's permission levels and written by name into the archive's permission settings (XML): every value keeps its name.</summary>
    public enum PermissionKind
    {
        EmptyMask = 0,
        ViewListItems = 1,
        AddListItems = 2,
        EditListItems = 3,
        DeleteListItems = 4,
        ApproveItems = 5,
        OpenItems = 6,
        ViewVersions = 7,
        DeleteVersions = 8,
        CancelCheckout = 9,
        ManagePersonalViews = 10,
        ManageLists = 12,
        ViewFormPages = 13,
        AnonymousSearchAccessList = 14,
        Open = 17,
        ViewPages = 18,
        AddAndCustomizePages = 19,
        ApplyThemeAndBorder = 20,
        ApplyStyleSheets = 21,
        ViewUsageData = 22,
        CreateSSCSite = 23,
        ManageSubwebs = 24,
        CreateGroups = 25,
        ManagePermissions = 26,
        BrowseDirectories = 27,
        BrowseUserInfo = 28,
        AddDelPrivateWebParts = 29,
        UpdatePersonalWebParts = 30,
        ManageWeb = 31,
        AnonymousSearchAccessWebLists = 32,
        UseClientIntegration = 37,
        UseRemoteAPIs = 38,
        ManageAlerts = 39,
        CreateAlerts = 40,
        EditMyUserInfo = 41,
        EnumeratePermissions = 63,
        FullMask = 65,
    }
}
