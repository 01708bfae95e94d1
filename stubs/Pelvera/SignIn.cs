// Stand-in for the maker's SharePoint library's sign-in helpers (MsOnlineClaimsHelper, CredentialProvider, CredentialsDialog): a plain sign-in (any credentials for a site the model holds) and a per-user credential store in a file.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using Newtonsoft.Json;

namespace Pelvera.SharePoint.Core
{
    /// <summary>Signs a user in to Microsoft 365 for a site: its cookie container carries the sign-in cookie.</summary>
    public class MsOnlineClaimsHelper
    {
        public MsOnlineClaimsHelper(string url, string userName, string password)
        {
            CookieContainer = new CookieContainer();
            CookieContainer.Add(SPClaimsContext.SignInCookie(url, userName));
        }

        public CookieContainer CookieContainer { get; }
    }

    /// <summary>The credentials kept for a profile (see CredentialsDialog).</summary>
    public static class CredentialProvider
    {
        /// <summary>The saved credentials of the profile; a profile without saved ones signs in with its name and no password.</summary>
        public static ICredentials GetCredentials(string profileName)
        {
            if (CredentialsDialog.GetCredentials(profileName) is NetworkCredential saved) return saved;
            string user = profileName, domain = string.Empty;
            CredentialsDialog.SplitPrincipal(profileName ?? string.Empty, ref user, ref domain);
            return new NetworkCredential(user, string.Empty, domain);
        }
    }

    /// <summary>Saved sign-in profiles: a file per Windows user (passwords encrypted for that user), standing in for the Windows credential store.</summary>
    public static class CredentialsDialog
    {
        static readonly object gate = new object();

        static string StoreFile => Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "SharePointStandIn", "credentials.json");

        public static IEnumerable<string> GetProfiles(bool includeEmpty) => Load().Keys.OrderBy(k => k, StringComparer.OrdinalIgnoreCase).ToList();

        /// <summary>The saved credentials of a profile; null when none are saved.</summary>
        public static ICredentials GetCredentials(string profileName)
        {
            if (string.IsNullOrEmpty(profileName) || !Load().TryGetValue(profileName, out var protectedPassword)) return null;
            string password = Encoding.UTF8.GetString(ProtectedData.Unprotect(Convert.FromBase64String(protectedPassword), null, DataProtectionScope.CurrentUser));
            string user = profileName, domain = string.Empty;
            SplitPrincipal(profileName, ref user, ref domain);
            return new NetworkCredential(user, password, domain);
        }

        /// <summary>Saves (or replaces) the password of a profile named by the user name.</summary>
        public static void SaveCredentials(string userName, string password)
        {
            if (string.IsNullOrEmpty(userName)) return;
            lock (gate)
            {
                var profiles = Load();
                profiles[userName] = Convert.ToBase64String(ProtectedData.Protect(Encoding.UTF8.GetBytes(password ?? string.Empty), null, DataProtectionScope.CurrentUser));
                Directory.CreateDirectory(Path.GetDirectoryName(StoreFile));
                File.WriteAllText(StoreFile, JsonConvert.SerializeObject(profiles, Formatting.Indented));
            }
        }

        /// <summary>Splits DOMAIN\user (or user@domain, kept whole as the user name) into user and domain; false for an empty name.</summary>
        public static bool SplitPrincipal(string principal, ref string user, ref string domain)
        {
            if (string.IsNullOrWhiteSpace(principal)) return false;
            int slash = principal.IndexOf('\\');
            if (slash >= 0)
            {
                domain = principal.Substring(0, slash);
                user = principal.Substring(slash + 1);
            }
            else
            {
                domain = string.Empty;
                user = principal;
            }
            return user.Length > 0;
        }

        static Dictionary<string, string> Load()
        {
            lock (gate)
            {
                if (!File.Exists(StoreFile)) return new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                var saved = JsonConvert.DeserializeObject<Dictionary<string, string>>(File.ReadAllText(StoreFile));
                return new Dictionary<string, string>(saved ?? new Dictionary<string, string>(), StringComparer.OrdinalIgnoreCase);
            }
        }
    }
}
