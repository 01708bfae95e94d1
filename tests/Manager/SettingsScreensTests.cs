/*
 * Checks that general settings round-trip through the settings screen. A settings file is saved
 * and loaded into Product, then changed through SettingsPageViewModel and saved by its command.
 * Product's in-memory settings are then reset and the file is loaded again. Each test instance
 * gets its own temporary root, so the data folder starts empty.
 */
using System;
using System.IO;
using Core;
using Core.Settings;
using Manager.ViewModel;
using Xunit;

namespace Tests.Manager
{
    // The product settings screen.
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
            // The saved file turns the native API on and the screen turns it off, so the later
            // asserts show that the screen's save replaced the file's value.
            new GeneralSettings { CommonArchiveFolderPath = Path.Combine(root, "Archives"), UseNativeFileSystemApi = true }.Save();
            Product.RetrieveProductGeneralSettingsInformation();
            var screen = new SettingsPageViewModel();

            screen.UseNativeFileSystemApi = false;
            screen.DateFormat = DateFormatType.UseSimpleText;
            Assert.True(screen.IsDirty);
            screen.SaveSettingsCommand.Execute(null);

            // Resetting the in-memory settings first makes the next load depend only on the file
            // the screen saved.
            Product.generalSettings = new GeneralSettings { UseNativeFileSystemApi = false };
            Product.RetrieveProductGeneralSettingsInformation();
            Assert.False(Product.GeneralSettings.UseNativeFileSystemApi);
            Assert.False(Product.UseNativeFileSystemApi);
            Assert.Equal(DateFormatType.UseSimpleText, Product.GeneralSettings.DateFormat);
            Assert.Equal(Path.Combine(root, "Archives"), Product.CommonArchiveRepositoryFolderPath);
            // A field the screen never touched keeps the default of a new GeneralSettings.
            Assert.Equal(new GeneralSettings().ServerRenderingFileExtensions, Product.GeneralSettings.ServerRenderingFileExtensions);
        }
    }
}
