// Stand-in for the maker's SharePoint library (Pelvera.SharePoint.Core): the tenant's user profiles and their personal (OneDrive) sites, read from the SharePoint stand-in's site model.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using SharePointStandIn;

namespace Pelvera.SharePoint.Core
{
    /// <summary>A user profile of the tenant.</summary>
    public class SPUserProfile
    {
        public string UserProfileId { get; internal set; }
        public string UserName { get; internal set; }
        public string AccountName { get; internal set; }
        public string SipAddress { get; internal set; }
    }

    /// <summary>A user's personal site: State "2" when it exists, with its URL.</summary>
    public class SPPersonalSiteInformation
    {
        public string State { get; internal set; }
        public string Url { get; internal set; }
    }

    public partial class SPClaimsContext
    {
        /// <summary>Every user of the tenant's site collections (no groups), once each, as user profiles.</summary>
        public async Task EnumerateOneDriveUsers(Func<SPUserProfile, Task> onUser)
        {
            var seen = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            foreach (var store in TenantSites())
            {
                foreach (var user in store.Site.Users.Where(u => !u.IsSecurityGroup).ToList())
                {
                    if (!seen.Add(user.LoginName)) continue;
                    await onUser(new SPUserProfile
                    {
                        UserProfileId = ProfileId(user.LoginName),
                        UserName = user.Title,
                        AccountName = user.LoginName,
                        SipAddress = user.Email,
                    });
                }
            }
        }

        /// <summary>The personal site of a user: the site collection at /personal/&lt;account with '@' and '.' as '_'&gt; on the tenant's host.</summary>
        public Task<SPPersonalSiteInformation> GetPersonalSiteInformation(string loginName) => Task.Run(() =>
        {
            string path = PersonalSitePath(loginName);
            var store = TenantSites().FirstOrDefault(s => string.Equals(s.Site.ServerRelativeUrl, path, StringComparison.OrdinalIgnoreCase));
            return new SPPersonalSiteInformation { State = store == null ? "0" : "2", Url = store?.Url ?? string.Empty };
        });

        internal static string PersonalSitePath(string loginName)
        {
            string account = loginName ?? string.Empty;
            if (account.Contains("|")) account = account.Substring(account.LastIndexOf('|') + 1);
            if (account.Contains("\\")) account = account.Substring(account.LastIndexOf('\\') + 1);
            return "/personal/" + account.Replace('@', '_').Replace('.', '_');
        }

        IEnumerable<SiteStore> TenantSites() => SiteStore.SiteUrls(Store.Url).Select(SiteStore.Open).Where(s => s != null);

        static string ProfileId(string loginName)
        {
            using (var md5 = System.Security.Cryptography.MD5.Create())
                return new Guid(md5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(loginName.ToLowerInvariant()))).ToString();
        }
    }
}
