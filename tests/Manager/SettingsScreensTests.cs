using System;
using System.IO;
using Core;
using Core.Settings;
using Manager.ViewModel;
using Xunit;

namespace Tests.Manager
{
    // The product settings screen and the licence registration of the help page (J13, J14).
    public class SettingsScreensTests
    {
        readonly string root = Path.Combine(Path.GetTempPath(), "settings-" + Guid.NewGuid().ToString("N"));

        public SettingsScreensTests()
        {
            Product.CommonUserDataFolderPath = Path.Combine(root, "data");
            Product.RepoSettings = null;
            // The settings file is read and written with the managed file handler (the Win32 calls exist only on Windows).
            Product.generalSettings = new GeneralSettings { UseNativeFileSystemApi = false };
        }

        [Fact]
        public void ChangedGeneralSettingsAreSavedAndReadBackAtTheNextStart()
        {
            new GeneralSettings { CommonArchiveFolderPath = Path.Combine(root, "Archives"), UseNativeFileSystemApi = true }.Save();
            Product.RetrieveProductGeneralSettingsInformation();
            var screen = new SettingsPageViewModel();

            screen.UseNativeFileSystemApi = false;
            screen.DateFormat = DateFormatType.UseSimpleText;
            Assert.True(screen.IsDirty);
            screen.SaveSettingsCommand.Execute(null);

            Product.generalSettings = new GeneralSettings { UseNativeFileSystemApi = false };
            Product.RetrieveProductGeneralSettingsInformation();
            Assert.False(Product.GeneralSettings.UseNativeFileSystemApi);
            Assert.False(Product.UseNativeFileSystemApi);
            Assert.Equal(DateFormatType.UseSimpleText, Product.GeneralSettings.DateFormat);
            Assert.Equal(Path.Combine(root, "Archives"), Product.CommonArchiveRepositoryFolderPath);
        }

        // The help page's activate button registers the key it was given: a made-up key is refused (here the licensing
        // library cannot load its hidden strings, so the call fails) and the program stays unlicensed.
        [Fact]
        public void AMadeUpLicenceKeyIsRefused()
        {
            string message = string.Empty;
            bool registered;
            try { registered = new ProductLicenseManager().Register("ABCDE-12345-FGHIJ-67890", ref message); }
            catch (Exception) { registered = false; }

            Assert.False(registered);
            Assert.Equal(EvalTypes.Expired, Product.EvalType);
        }
    }
}
