// Stand-in for the maker's SharePoint library's OneDrive user listing: the site's people are the user profiles; a user's personal site is a site the model holds at <host>/personal/<user_with_underscores>.
using System;
using System.Linq;
using System.Threading.Tasks;
using SharePointStandIn;

namespace Pelvera.SharePoint.Core
{
    public class UserProfile
    {
        public string UserName { get; set; }
        public string AccountName { get; set; }
        public string UserProfileId { get; set; }
        public string SipAddress { get; set; }
    }

    /// <summary>State "2" means the personal site exists.</summary>
    public class PersonalSiteInformation
    {
        public string State { get; set; }
        public string Url { get; set; }
    }

    public static class OneDriveUsers
    {
        public static async Task EnumerateOneDriveUsers(this SPClaimsContext context, Func<UserProfile, Task> onUser)
        {
            foreach (UserData user in context.Store.Site.Users.Where(u => !u.IsSecurityGroup).ToList())
            {
                await onUser(new UserProfile { UserName = user.Title, AccountName = user.LoginName, UserProfileId = user.Id.ToString(), SipAddress = user.Email });
            }
        }

        public static Task<PersonalSiteInformation> GetPersonalSiteInformation(this SPClaimsContext context, string accountName)
        {
            string user = accountName.Substring(accountName.LastIndexOf('|') + 1).Replace('@', '_').Replace('.', '_');
            string url = context.Store.AbsoluteUrl("/personal/" + user);
            return Task.FromResult(new PersonalSiteInformation { State = SiteStore.Find(url) != null ? "2" : "0", Url = url });
        }
    }
}
