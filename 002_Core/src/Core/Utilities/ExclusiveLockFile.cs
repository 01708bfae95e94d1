namespace Core.Utilities
{
    using System;
    using System.IO;
    using System.Text;
    using Diagnostics2;

    /// <summary>
    /// Creates a file with exclusive rights (FileShare.NONE flag) which notifies all apps that try to
    /// open this file that it is already in use. The OS releases rights to the file when the app gracefully calls 
    /// Close, Dispose or when the app dies. 
    /// </summary>
    public sealed class ExclusiveLockFile : IDisposable
    {
        private FileStream _stream;
        private bool _locked;
        private readonly string _fileName;

        public ExclusiveLockFile(string filePath)
        {
            _fileName = filePath;
        }

        /// <summary>
        /// Opens a file exclusively. 
        /// </summary>
        /// <returns>True if the file is locked. False if an error occurs.</returns>
        public bool OpenExclusive()
        {
            var success = true;
            try
            {                
                // Deleting first discards text from an earlier run. If another process still holds
                // the file, Delete or the open throws and the method returns false.
                if (File.Exists(_fileName))
                {
                    File.Delete(_fileName);
                }
                // FileShare.None makes every other open fail until Release, Dispose or process
                // exit.
                _stream = new FileStream(_fileName, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None);

                _locked = true;
            }
            catch (Exception e)
            {
                success = false;
                _locked = false;
                ErrorLogger.GetInstance().WriteError(Guid.Empty, nameof(ExclusiveLockFile), "Lock", e.Message);
            }
            return success;
        }

        /// <summary>
        /// Writes the text into the locked file.
        /// </summary>
        /// <param name="text">Text to write.</param>
        public bool WriteText(string text)
        {
            var success = true;
            try
            {
                // When the lock is not held, nothing is written and true is returned.
                if (_locked && _stream != null)
                {
                    var data = Encoding.UTF8.GetBytes(text);
                    _stream.Write(data, 0, data.Length);
                    _stream.Flush();
                }
            }
            catch (Exception e)
            {
                success = false;
                ErrorLogger.GetInstance().WriteError(Guid.Empty, nameof(ExclusiveLockFile), nameof(WriteText), e.Message);
            }
            return success;
        }

        /// <summary>
        /// Checks if the current file is locked.
        /// </summary>
        public bool IsLocked
        {
            get
            {
                // Probes by opening with FileShare.None. Success means nobody holds the file, and
                // the probe handle is closed at once. While this instance holds the lock, its own
                // stream makes the probe fail, so it reports true.
                var isLocked = _locked;
                try
                {
                    // if the file does not exist then it cannot be locked
                    if (File.Exists(_fileName))
                    {
                        using (new FileStream(_fileName, FileMode.Open, FileAccess.ReadWrite, FileShare.None))
                        {
                            isLocked = false;
                            ErrorLogger.GetInstance().WriteLine(Guid.Empty, nameof(ExclusiveLockFile), nameof(IsLocked), _fileName, "The file is free to use");
                        }
                    }
                    else
                    {
                        isLocked = false;
                    }
                }
                catch (Exception e)
                {
                    // The file is already locked by another app since we can't open it
                    isLocked = true;
                    ErrorLogger.GetInstance().WriteError(Guid.Empty, nameof(ExclusiveLockFile), nameof(IsLocked), _fileName, e.Message);
                }
                return isLocked;
            }
        }

        /// <summary>
        /// Releases the lock on this file to another app. The file cannot be used locally after this call.
        /// </summary>
        public void Release()
        {
            try
            {
                // Does nothing when no lock is held, so repeated calls have no effect. The file
                // stays on disk after release.
                if (_locked && _stream != null)
                {
                    _stream.Close();
                    _stream.Dispose();
                    _stream = null;
                    _locked = false;
                }
            }
            catch (Exception e)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "ProjectSettings", nameof(Release), e.Message);
            }
        }

        /// <summary>
        /// IDisposable implementation. Same as Release.
        /// </summary>
        public void Dispose()
        {
            Release();
        }
    }
}
