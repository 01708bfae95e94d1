// Stand-in for the maker's SharePoint library (Pelvera.SharePoint.Core): role assignments of webs, lists and items, and the client-API context a claims context hands out.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.SharePoint.Client;
using SharePointStandIn;

namespace Pelvera.SharePoint.Core
{
    /// <summary>One permission level a principal holds on a web, list or item.</summary>
    public class SPRoleCache
    {
        static readonly string[] roleTypes = { "None", "Guest", "Reader", "Contributor", "WebDesigner", "Administrator", "Editor" };

        internal SPRoleCache(PrincipalData principal, int principalId, RoleDefinitionData role, int roleId)
        {
            Id = roleId.ToString();
            Name = role?.Name ?? roleId.ToString();
            Description = role?.Description ?? string.Empty;
            Hidden = role?.Hidden ?? false;
            Type = role != null && role.RoleTypeKind >= 0 && role.RoleTypeKind < roleTypes.Length ? roleTypes[role.RoleTypeKind] : roleTypes[0];
            PrincipalID = principalId;
            Title = principal?.Title ?? string.Empty;
            MemberLoginName = principal?.LoginName ?? string.Empty;
            PrincipalType = (PrincipalType)(principal?.PrincipalType ?? 0);
            PermissionKinds = (role?.BasePermissions ?? new List<string>())
                .Select(p => Enum.TryParse(p, true, out PermissionKind kind) ? (PermissionKind?)kind : null)
                .Where(k => k.HasValue).Select(k => k.Value).ToList();
        }

        public string Id { get; }
        public string Name { get; }
        public string Description { get; }
        public bool Hidden { get; }
        public string Type { get; }
        public int PrincipalID { get; }
        public string Title { get; }
        public string MemberLoginName { get; }
        public PrincipalType PrincipalType { get; }
        public List<PermissionKind> PermissionKinds { get; }

        /// <summary>The roles of the assignments that apply to an object: its own, else those of the nearest parent with its own.</summary>
        internal static IEnumerable<SPRoleCache> Of(SiteData site, IEnumerable<SecurableData> selfAndParents)
        {
            var holder = selfAndParents.FirstOrDefault(s => s != null && s.HasUniqueRoleAssignments) ?? site.RootWeb;
            return holder.RoleAssignments.SelectMany(ra => ra.RoleDefinitionIds.Select(id =>
                new SPRoleCache(site.FindPrincipal(ra.PrincipalId), ra.PrincipalId, site.FindRoleDefinition(id), id))).ToList();
        }

        /// <summary>A web and the webs above it, nearest first.</summary>
        internal static IEnumerable<SecurableData> WebChain(SiteData site, WebData web)
        {
            for (var w = web; w != null; w = site.AllWebs().FirstOrDefault(p => p.Webs.Contains(w))) yield return w;
        }
    }

    public partial class SPWebCache
    {
        public Task<IEnumerable<SPRoleCache>> Roles => Task.FromResult(SPRoleCache.Of(Context.Store.Site, SPRoleCache.WebChain(Context.Store.Site, Data)));
    }

    public partial class SPListCache
    {
        public Task<IEnumerable<SPRoleCache>> Roles => Task.FromResult(SPRoleCache.Of(Context.Store.Site, new SecurableData[] { Data }.Concat(SPRoleCache.WebChain(Context.Store.Site, ParentWeb.Data))));
    }

    public partial class SPItemCache
    {
        public Task<IEnumerable<SPRoleCache>> Roles => Task.FromResult(SPRoleCache.Of(Context.Store.Site,
            new SecurableData[] { Data, ContainingList.Data }.Concat(SPRoleCache.WebChain(Context.Store.Site, ContainingList.ParentWeb.Data))));
    }

    public partial class SPClaimsContext
    {
        /// <summary>A client-API context on the same site model, opened for this context's web.</summary>
        public ClientContext CreateClientContext() => CreateClientContext(Web.Url);

        /// <summary>A client-API context opened for another URL of the model.</summary>
        public ClientContext CreateClientContext(string url) => new ClientContext(url) { Credentials = new System.Net.NetworkCredential(UserName, string.Empty) };

        /// <summary>A client-API context opened with an access token (the stand-in lets the token's user in).</summary>
        public ClientContext CreateClientContext(string url, string accessToken) => CreateClientContext(url);
    }
}
