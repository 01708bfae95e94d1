/*
 * Keeps the given restore settings and builds three fixed paths, for a settings folder, a detail
 * XML file and a lock file inside it, all under the common user data folder. IsLocked asks an
 * ExclusiveLockFile on the lock path for its state and turns any exception into a logged error and
 * a false result.
 */
using Core.Utilities;
using System;
using System.Runtime.CompilerServices;
using System.IO;
using Core.Restore.Models;

namespace Core.Restore
{
    public sealed class RestoreWorkspace
    {
        private readonly RestoreSettings _restoreSettings;
        private readonly string _restoreSettingsFolderPath;
        private readonly string _restoreDetailsXmlFilePath;
        private readonly string _restoreDetailsLockFilePath;

        public RestoreSettings RestoreSettings
        {
            [CompilerGenerated]
            get
            {
                return this._restoreSettings;
            }
        }

        public string RestoreSettingsFolderPath
        {
            [CompilerGenerated]
            get
            {
                return this._restoreSettingsFolderPath;
            }
        }

        public string RestoreDetailsXmlFilePath
        {
            [CompilerGenerated]
            get
            {
                return this._restoreDetailsXmlFilePath;
            }
        }

        public string RestoreDetailsLockFilePath
        {
            [CompilerGenerated]
            get
            {
                return this._restoreDetailsLockFilePath;
            }
        }

        public RestoreWorkspace(RestoreSettings restoreSettings)
        {
            this._restoreSettings = restoreSettings;
            // The paths do not depend on restoreSettings, so every instance gets the same ones,
            // for example <common user data folder>/Restore/Settings/Detail~1.lock.
            this._restoreSettingsFolderPath = Path.Combine(Product.CommonUserDataFolderPath, "Restore", "Settings");
            this._restoreDetailsXmlFilePath = Path.Combine(this._restoreSettingsFolderPath, "Detail.xml");
            this._restoreDetailsLockFilePath = Path.Combine(this._restoreSettingsFolderPath, "Detail~1.lock");
        }

        public bool IsLocked()
        {
            try
            {
                // The using block disposes the lock object before the result leaves the method,
                // including when reading IsLocked throws.
                using (ExclusiveLockFile exclusiveLockFile = new ExclusiveLockFile(this._restoreDetailsLockFilePath))
                {
                    return exclusiveLockFile.IsLocked;
                }
            }
            catch (Exception ex)
            {
                Diagnostics2.ErrorLogger.GetInstance().WriteError(Guid.Empty, "RestoreWorkspace", "IsLocked", new string[1]
                {
                    ex.Message
                });
            }
            // Reached only after a caught exception, so callers cannot tell a failed check from an
            // unlocked file.
            return false;
        }
    }
}
