namespace Core.Utilities
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Linq;
    using System.Net;
    using System.Security.Cryptography;
    using System.Text;
    using System.Xml.Linq;

    /// <summary>
    /// The saved connection profiles (user name and password) of the current user. Manager saves a
    /// profile after a successful connection; the screens and the job program read it back by name.
    /// Passwords are kept protected for the current user in the user's data folder.
    /// </summary>
    public static class CredentialProvider
    {
        private static readonly object fileLock = new object();

        private static string ProfilesFilePath => Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Archiver", "Profiles.xml");

        private static XDocument Load()
        {
            return File.Exists(ProfilesFilePath) ? XDocument.Load(ProfilesFilePath) : new XDocument(new XElement("Profiles"));
        }

        private static XElement Find(XDocument document, string profileName)
        {
            return document.Root.Elements("Profile").FirstOrDefault(p =>
                string.Equals((string)p.Attribute("Name"), profileName?.Trim(), StringComparison.InvariantCultureIgnoreCase));
        }

        /// <summary>
        /// Names of the saved profiles.
        /// </summary>
        public static IEnumerable<string> GetProfiles()
        {
            lock (fileLock)
                return Load().Root.Elements("Profile").Select(p => (string)p.Attribute("Name")).ToList();
        }

        /// <summary>
        /// The saved credential of a profile; the current Windows user without a saved profile gets
        /// the default credentials; any other name gets null.
        /// </summary>
        public static ICredentials GetCredentials(string profileName)
        {
            XElement profile;
            lock (fileLock)
                profile = Find(Load(), profileName);

            if (profile == null)
            {
                return string.Equals(profileName?.Trim(), $"{Environment.UserDomainName}\\{Environment.UserName}", StringComparison.InvariantCultureIgnoreCase)
                    ? CredentialCache.DefaultCredentials
                    : null;
            }

            string userName = string.Empty, domain = string.Empty;
            TryParseUserName((string)profile.Attribute("Name"), ref userName, ref domain);
            byte[] password = ProtectedData.Unprotect(Convert.FromBase64String((string)profile.Attribute("Password")), null, DataProtectionScope.CurrentUser);
            return new NetworkCredential(userName, Encoding.UTF8.GetString(password), domain);
        }

        /// <summary>
        /// Saves (or replaces) the profile of this user name with this password.
        /// </summary>
        public static void SaveCredentials(string profileName, string password)
        {
            if (string.IsNullOrWhiteSpace(profileName))
                return;

            string protectedPassword = Convert.ToBase64String(
                ProtectedData.Protect(Encoding.UTF8.GetBytes(password ?? string.Empty), null, DataProtectionScope.CurrentUser));
            lock (fileLock)
            {
                XDocument document = Load();
                Find(document, profileName)?.Remove();
                document.Root.Add(new XElement("Profile", new XAttribute("Name", profileName.Trim()), new XAttribute("Password", protectedPassword)));
                Directory.CreateDirectory(Path.GetDirectoryName(ProfilesFilePath));
                document.Save(ProfilesFilePath);
            }
        }

        /// <summary>
        /// Splits "DOMAIN\user" into user and domain; any other non-empty name (user@tenant) is the
        /// user name with no domain.
        /// </summary>
        public static bool TryParseUserName(string principal, ref string userName, ref string domain)
        {
            if (string.IsNullOrWhiteSpace(principal))
                return false;

            int separator = principal.IndexOf('\\');
            domain = separator < 0 ? string.Empty : principal.Substring(0, separator);
            userName = principal.Substring(separator + 1);
            return !string.IsNullOrWhiteSpace(userName);
        }
    }
}
