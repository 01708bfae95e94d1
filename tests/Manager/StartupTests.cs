using System;
using System.IO;
using Core;
using Core.Archive.Models;
using Core.Utilities;
using Xunit;

namespace Tests.Manager
{
    // The start as Manager.Startup.Main makes it before the window opens: configuration, general settings, then
    // the single-instance lock. The window and its pages are WPF, so the test stops where Startup hands over to App.
    public class StartupTests
    {
        [Fact]
        public void AFreshDataFolderGetsDefaultSettingsAndOneInstanceHoldsTheLockUntilItExits()
        {
            // The Win32 file calls exist only on Windows: here the settings choose the managed file handler.
            Product.RepoSettings = new ArchiveSettings { UseNativeFileSystemApi = false };
            Product.RetrieveProductConfigurationInformation();
            // The configuration names the data folder; here it is a fresh one.
            Product.CommonUserDataFolderPath = Path.Combine(Path.GetTempPath(), "start-" + Guid.NewGuid().ToString("N"));

            Product.RetrieveProductGeneralSettingsInformation();
            Assert.True(File.Exists(Path.Combine(Product.SettingsFolder, "GeneralSettings.xml")));
            Assert.Equal(Product.GeneralSettings.CommonArchiveFolderPath, Product.CommonArchiveRepositoryFolderPath);

            Assert.False(Product.IsAnyOtherInstanceAvailable());
            // While this start runs its lock file is held; once Startup releases it on exit, the next start may take it.
            Assert.True(new ExclusiveLockFile(Product.LockFilePath).IsLocked);
            Product.LockFile.Dispose();
            Assert.False(new ExclusiveLockFile(Product.LockFilePath).IsLocked);
        }
    }
}
