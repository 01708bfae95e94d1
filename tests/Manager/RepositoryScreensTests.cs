using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using Core;
using Core.Archive;
using Core.Archive.Models;
using Core.Utilities;
using Manager.ViewModel;
using Pelvera.SharePoint.Core;
using Xunit;

namespace Tests.Manager
{
    // The repository, connect and archive settings screens through their view models, on repositories under a
    // temporary folder and the sample site of the SharePoint stand-in.
    public class RepositoryScreensTests
    {
        const string SiteUrl = "http://localhost/sites/demo";

        public RepositoryScreensTests()
        {
            var root = Path.Combine(Path.GetTempPath(), "screens-" + Guid.NewGuid().ToString("N"));
            Environment.SetEnvironmentVariable("SHAREPOINT_STANDIN_ROOT", Path.Combine(Path.GetDirectoryName(typeof(RepositoryScreensTests).Assembly.Location), "data", "sharepoint"));
            Product.CommonUserDataFolderPath = Path.Combine(root, "data");
            Product.CommonArchiveRepositoryFolderPath = Path.Combine(root, "Archives");
            Directory.CreateDirectory(Product.CommonArchiveRepositoryFolderPath);
            Product.RepoSettings = null;
            Product.GeneralSettings.UseNativeFileSystemApi = false; // the Win32 file calls exist only on Windows
        }

        [Fact]
        public async Task ARepositoryCreatedOnTheNewRepositoryScreenIsListed()
        {
            var screen = new NewRepositoryPageViewModel { Name = "Finance ", Description = "Ledgers", Tags = "2024;audit" };

            Assert.NotNull(screen.CreateRepo());
            var repos = new List<ArchiveRepository>();
            await ArchiveRepository.EnumerateReposAsync(repos.Add);
            var listed = repos.Single().ArchiveSettings;
            Assert.Equal("Finance", listed.Name);
            Assert.Equal("Ledgers", listed.Description);
            Assert.Equal(new[] { "2024", "audit" }, listed.Tags);
        }

        [Fact]
        public void TheNewRepositoryScreenRefusesAnEmptyBlankOrTakenName()
        {
            new NewRepositoryPageViewModel { Name = "Taken" }.CreateRepo();
            var screen = new NewRepositoryPageViewModel();

            foreach (var (name, error) in new[] { ("", "Name is required!"), ("   ", "Whitespace is not valid"), ("Taken", "Name already exists!") })
            {
                screen.Name = name;
                Assert.False(screen.CreateButtonIsEnabled);
                Assert.Equal(error, screen.GetErrors("Name").Cast<string>().Single());
            }
            screen.Name = "Fresh";
            Assert.True(screen.CreateButtonIsEnabled);
            Assert.Null(screen.GetErrors("Name"));
        }

        // The credential dialog's Connect (ConnectCommand) signs in first (ConnectToSource), then creates the site's context;
        // the rest of the command reaches WPF types, which don't load here. With the dialog's first mode, Cloud Identity, the
        // sample site signs in, and a site the server does not hold on the same host is refused (404).
        [Fact]
        public async Task TheCredentialDialogSignsInToTheSampleSiteAndNotToOneTheServerDoesNotHold()
        {
            foreach (var (url, connects) in new[] { (SiteUrl, true), ("http://localhost/sites/missing", false) })
            {
                var dialog = new SPCredentialViewModel { SiteUrlText = url, AuthText = "Cloud Identity", ProfileText = "owner@contoso.test", PasswordBoxText = "secret" };
                var signIn = typeof(SPCredentialViewModel).GetMethod("ConnectToSource", BindingFlags.Instance | BindingFlags.NonPublic);

                Assert.Equal(connects, await (Task<bool>)signIn.Invoke(dialog, null));
            }
        }

        // Signing in with a stored profile leaves the password box on its placeholder; the password the SharePoint and
        // OneDrive dialogs save as the profile's after connecting (their password fields) is still the stored one.
        [Fact]
        public async Task SigningInWithAStoredProfileKeepsItsPassword()
        {
            var dataHome = Environment.GetEnvironmentVariable("XDG_DATA_HOME");
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", Product.CommonUserDataFolderPath); // the profiles file, under Mono
            try
            {
                CredentialProvider.SaveCredentials("owner@contoso.test", "secret");
                var hidden = BindingFlags.Instance | BindingFlags.NonPublic;
                foreach (var (dialog, signIn, password) in new (object, string, string)[]
                {
                    (new SPCredentialViewModel { SiteUrlText = SiteUrl, AuthText = "Cloud Identity", ProfileText = "owner@contoso.test", PasswordBoxText = "Stored Credential" }, "ConnectToSource", "password"),
                    (new OneDriveCredentialPageViewModel { SiteUrlText = SiteUrl, AuthText = "Cloud Identity", ProfileText = "owner@contoso.test", PasswordBoxText = "Stored Credential" }, "ConnectToSourceSharePoint", "_userPassword")
                })
                {
                    Assert.True(await (Task<bool>)dialog.GetType().GetMethod(signIn, hidden).Invoke(dialog, null));
                    Assert.Equal("secret", dialog.GetType().GetField(password, hidden).GetValue(dialog));
                }
            }
            finally
            {
                Environment.SetEnvironmentVariable("XDG_DATA_HOME", dataHome);
            }
        }

        // What the explorer adds for a picked library (SharePointExplorerPageViewModel.AddItemToArchiveCommand), kept in
        // the settings as the repository page's save does, and the thresholds saved by the threshold settings view.
        [Fact]
        public async Task ChosenContentAndThresholdsAreReadBackByTheArchiveJobsLoader()
        {
            var settings = new ArchiveSettings { Name = "Projects" };
            settings.ContentSources.Add(new ArchiveSource
            {
                TypeOfArchive = ArchiveJobType.SPOnPremises, Url = SiteUrl + "/Shared Documents", WebUrl = SiteUrl, Type = "List",
                ID = "b1c2d3e4-0000-4000-8000-000000000001", Title = "Documents",
                Profile = new Profile { Name = "owner@contoso.test", AuthenticationMode = SPAuthenticationMode.Windows }
            });
            var thresholds = new ThresholdSettingsViewModel(settings) { BandWidthValue = 75, DataCollectorValue = 4 };
            await (Task)typeof(ThresholdSettingsViewModel).GetMethod("Save", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(thresholds, null);

            Product.ArchiveName = "Projects";
            var loaded = await ArchiveSettings.LoadProjectAsync();
            var source = loaded.ContentSources.Single();
            Assert.Equal(SiteUrl + "/Shared Documents", source.Url);
            Assert.Equal(ArchiveJobType.SPOnPremises, source.TypeOfArchive);
            Assert.Equal("owner@contoso.test", source.Profile.Name);
            Assert.Equal(75, loaded.Threshold.MaxBandwidthUsageInPercentage);
            Assert.Equal(4, loaded.Threshold.MaxConcurrentFileUploadCount);
        }
    }
}
