/*
 * Wraps Win32 file-system calls from FileSystemApi so that paths longer than the usual limit can
 * be used, and gives callers .NET-style results. Many members first pass the path through
 * NormalizeLongPath or AddLongPathPrefix, which resolve it to a full path and add the \\?\ or
 * \\?\UNC\ prefix. The native result is then checked, and the last Win32 error is turned into a
 * .NET exception through GetExceptionFromWin32Error. Failures are handled in three ways. Delete,
 * DeleteDirectory and CreateDirectory log and throw. The copy, move, time-setting and
 * stream-opening methods log and return false, null or nothing. The owner, access-control and
 * existence queries return null or false. All logging goes through the shared Diagnostics2 error
 * logger.
 */
using Microsoft.Win32.SafeHandles;
using System;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.IO;
using System.Runtime.InteropServices;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Text;
namespace Core.Native
{
    /// <summary>
    /// Helper methods for FileSystem operations.
    /// </summary> 
    public static class FileSystemHelper
    {
        /// <summary>
        /// Move method for SetFilePointer that measures the offset from the end of the file; it
        /// places appended streams after the existing content.
        /// </summary>
        const uint FILE_END = 2;

        /// <summary>
        /// Win32 error codes that GetExceptionFromWin32Error maps to DriveNotFoundException and
        /// PathTooLongException.
        /// </summary>
        const int ERROR_INVALID_DRIVE = 15;
        const int ERROR_FILENAME_EXCED_RANGE = 206;

        /// <summary>
        /// Composite format string whose {0} takes the name of the thing being validated; it lists
        /// the same nine characters as InvalidCharacters.
        /// </summary>
        public static string InvalidCharacterMessage
        {
            get
            {
                return "The {0} cannot contain any of the following characters:\n\t \\ / : * ? \" < > |";
            }
        }

        /// <summary>
        /// A new array is built on each read, so a caller can change the returned array without
        /// affecting later calls.
        /// </summary>
        public static char[] InvalidCharacters
        {
            get
            {
                return "\\/:*?\"<>|".ToCharArray();
            }
        }

        /// <summary>
        /// True when name holds none of the InvalidCharacters; an empty name passes, and a null
        /// name throws NullReferenceException.
        /// </summary>
        public static bool IsValidName(string name)
        {
            return (name.IndexOfAny(InvalidCharacters) < 0);
        }

        public static string NormalizeLongPath(string path)
        {
            return FileSystemHelper.NormalizeLongPath(path, "path");
        }

        /// <summary>
        /// Resolves path to a full path with GetFullPathName and then adds the long-path prefix; a
        /// null, empty or whitespace path throws an ArgumentException that names paramName.
        /// </summary>
        public static string NormalizeLongPath(string path, string paramName)
        {
            if (string.IsNullOrWhiteSpace(path))
            {
                throw new ArgumentException(string.Format(global::System.Globalization.CultureInfo.CurrentCulture, "'{0}' cannot be an empty string.", new object[] { paramName }), paramName);
            }

            // The first attempt uses a buffer one char longer than the input, which fits paths
            // that are already full. When the result is longer, the API returns the size it needs
            // including the terminator. For "a.txt" with current directory "C:\work", the buffer
            // is 6 and the call returns 14. Capacity then grows to 15, and the second call returns
            // 13, the length of "C:\work\a.txt".
            StringBuilder stringBuilder = new StringBuilder(path.Length + 1);
            uint fullPathName = FileSystemApi.GetFullPathName(path, (uint)stringBuilder.Capacity, stringBuilder, IntPtr.Zero);
            if (fullPathName > stringBuilder.Capacity)
            {
                stringBuilder.Capacity = (int)fullPathName + 1;
                fullPathName = FileSystemApi.GetFullPathName(path, fullPathName, stringBuilder, IntPtr.Zero);
            }
            // Zero means the API failed on either attempt, and the last Win32 error becomes the
            // exception.
            if (fullPathName == 0u)
            {
                throw FileSystemHelper.GetExceptionFromLastWin32Error(paramName);
            }

            // For the example above this gives "\\?\C:\work\a.txt".
            return AddLongPathPrefix(stringBuilder.ToString());
        }

        /// <summary>
        /// Prepends "\\?\" to path
        /// </summary>
        /// <param name="path"></param>
        /// <returns></returns>
        private static string AddLongPathPrefix(string path)
        {
            // UNC paths are recognized by parsing the path as a Uri. A path the Uri constructor
            // rejects, such as a relative one, is logged and then handled by the checks below. A
            // UNC path gets the \\?\UNC\ prefix after the characters in FileSystemApi._illegalChar
            // are trimmed from both ends.
            try
            {
                System.Uri tp = new System.Uri(path);
                if (tp.IsUnc)
                {
                    return string.Concat("\\\\?\\UNC\\", path.Trim(FileSystemApi._illegalChar));
                }
            }
            catch (Exception ex)
            {
                Diagnostics2.ErrorLogger.GetLogger().WriteError(Guid.Empty, "FileSystemHelper", "AddLongPathPrefix", new string[] { "UNC", path, ex.Message });
            }
            // A relative path is resolved to a full path first, since the prefix requires one.
            if (!Path.IsPathRooted(path))
            {
                // NormalizeLongPath hands back a rooted path that is already prefixed, so this
                // recursion goes only one level deep for a path it can resolve.
                return NormalizeLongPath(path);
            }
            // A bare drive such as "D:" or "D:\" is looked up as a volume mount point with a
            // backslash appended. On success, the volume name the API writes into the 100-char
            // buffer is returned instead of a prefixed path.
            if (path.TrimEnd(new char[] { '\\' }).EndsWith(":"))
            {
                StringBuilder volume = new StringBuilder(100);
                if (FileSystemApi.GetVolumeNameForVolumeMountPoint(path + @"\", volume, 100))
                {
                    return volume.ToString();
                }
            }
            // Any other rooted path gets the \\?\ prefix with its trailing backslashes removed, so
            // "C:\data\" becomes "\\?\C:\data".
            return string.Concat("\\\\?\\", path.TrimEnd(new char[] { '\\' }));
        }

        /// <summary>
        /// Returns 0 on success or the Win32 error code on failure. The path must already be
        /// normalized, since it goes straight to GetFileAttributes, which returns the all-ones
        /// value checked below when it fails.
        /// </summary>
        public static int TryGetFileAttributes(string normalizedPath, out FileAttributes attributes)
        {
            attributes = FileSystemApi.GetFileAttributes(normalizedPath);
            if (attributes == ((FileAttributes)(-1)))
            {
                return Marshal.GetLastWin32Error();
            }
            return 0;
        }

        /// <summary>
        /// Any failure, not only a missing path, gives false; a null or blank path throws from
        /// NormalizeLongPath instead.
        /// </summary>
        public static bool Exists(string path)
        {
            FileAttributes fileAttributes;
            return FileSystemHelper.TryGetFileAttributes(FileSystemHelper.NormalizeLongPath(path), out fileAttributes) == 0;
        }

        public static bool Exists(string path, out FileAttributes attributes)
        {
            return FileSystemHelper.TryGetFileAttributes(FileSystemHelper.NormalizeLongPath(path), out attributes) == 0;
        }

        public static bool IsDirectory(FileAttributes attributes)
        {
            return (attributes & FileAttributes.Directory) == FileAttributes.Directory;
        }


        /// <summary>
        /// Same directory test for the native attribute enum found in find data, which is how
        /// FileEnumerator uses it.
        /// </summary>
        public static bool IsDirectory(FileSystemApi.FileAttributes attributes)
        {
            return (attributes & FileSystemApi.FileAttributes.Directory) == FileSystemApi.FileAttributes.Directory;
        }

        /// <summary>
        /// Non-directories are rejected before any drive lookup. Otherwise fullName must equal a
        /// logical drive's root text apart from case, so "C:\" matches while "C:" or a
        /// \\?\-prefixed root does not. Errors while listing or reading drives are logged and give
        /// false.
        /// </summary>
        public static bool IsDriveRootDirectory(string fullName, FileAttributes attributes)
        {
            if (!FileSystemHelper.IsDirectory(attributes))
            {
                return false;
            }
            try
            {
                string[] logicalDrives = global::System.IO.Directory.GetLogicalDrives();
                for (int i = 0; i < logicalDrives.Length; i++)
                {
                    string name = logicalDrives[i];
                    DriveInfo driveInfo = new DriveInfo(name);
                    string fullName2 = driveInfo.RootDirectory.FullName;
                    if (fullName.Equals(fullName2, StringComparison.InvariantCultureIgnoreCase))
                    {
                        return true;
                    }
                }
            }
            catch (Exception ex)
            {
                Diagnostics2.ErrorLogger.GetLogger().WriteError(Guid.Empty, "FileSystemHelper", "IsDriveRootDirectory", new string[] { fullName ?? "Path is null", ex.Message });
            }
            return false;
        }

        /// <summary>
        /// Reads the thread's last Win32 error, so it must run right after the failing native call
        /// and before any other call that may overwrite that error.
        /// </summary>
        public static Exception GetExceptionFromLastWin32Error()
        {
            return FileSystemHelper.GetExceptionFromLastWin32Error("path");
        }

        public static Exception GetExceptionFromLastWin32Error(string parameterName)
        {
            int lastWin32Error = Marshal.GetLastWin32Error();
            return FileSystemHelper.GetExceptionFromWin32Error(lastWin32Error, parameterName);
        }

        public static Exception GetExceptionFromWin32Error(int errorCode)
        {
            return FileSystemHelper.GetExceptionFromWin32Error(errorCode, "path");
        }

        /// <summary>
        /// Maps common codes to the matching .NET exception types, each carrying the system message
        /// text. parameterName is used only for ERROR_INVALID_NAME, which becomes an
        /// ArgumentException. Unknown codes become an IOException whose HResult comes from
        /// FileSystemApi.MakeHRFromErrorCode.
        /// </summary>
        public static Exception GetExceptionFromWin32Error(int errorCode, string parameterName)
        {
            string message = getErrorMessage(errorCode);
            switch (errorCode)
            {
                case (int)FileSystemApi.ErrorCodes.ERROR_FILE_NOT_FOUND:
                    return new FileNotFoundException(message);
                case (int)FileSystemApi.ErrorCodes.ERROR_PATH_NOT_FOUND:
                    return new DirectoryNotFoundException(message);
                case (int)FileSystemApi.ErrorCodes.ERROR_ACCESS_DENIED:
                    return new UnauthorizedAccessException(message);
                case ERROR_FILENAME_EXCED_RANGE:
                    return new PathTooLongException(message);
                case ERROR_INVALID_DRIVE:
                    return new DriveNotFoundException(message);
                case (int)FileSystemApi.ErrorCodes.ERROR_OPERATION_ABORTED:
                    return new OperationCanceledException(message);
                case (int)FileSystemApi.ErrorCodes.ERROR_INVALID_NAME:
                    return new ArgumentException(message, parameterName);
                default:
                    return new IOException(message, FileSystemApi.MakeHRFromErrorCode(errorCode));
            }
        }

        /// <summary>
        /// Asks FormatMessage for the system text of errorCode with inserts ignored, using a
        /// 512-char buffer.
        /// </summary>
        private static string getErrorMessage(int errorCode)
        {
            StringBuilder lpBuffer = new StringBuilder(512);
            FileSystemApi.FormatMessage(
                FileSystemApi.FORMAT_MESSAGE_ARGUMENT_ARRAY |
                        FileSystemApi.FORMAT_MESSAGE_FROM_SYSTEM |
                        FileSystemApi.FORMAT_MESSAGE_IGNORE_INSERTS
                        ,
                IntPtr.Zero,
                errorCode,
                0, // Let system pick language to use.
                lpBuffer,
                lpBuffer.Capacity,
                IntPtr.Zero
            );
            return lpBuffer.ToString();
        }

        /// <summary>
        /// Opens a handle on a path that is already normalized, passing FileShare, FileMode and
        /// FileOptions as numbers for the native share, disposition and flags; an invalid handle
        /// throws with the last Win32 error.
        /// </summary>
        private static SafeFileHandle _OpenFileHandle(string normalizedPath, FileMode mode, FileAccess access, FileShare share, FileOptions options)
        {
            FileSystemApi.FileAccess win32Access = convertFileAccess(access);
            SafeFileHandle handle = FileSystemApi.CreateFile(normalizedPath,
            win32Access,
            (uint)share,
            IntPtr.Zero,
            (uint)mode,
            (uint)options,
            IntPtr.Zero
            );
            if (handle.IsInvalid)
            {
                throw GetExceptionFromLastWin32Error();
            }
            return handle;
        }

        /// <summary>
        /// Only the three defined FileAccess values are accepted; any other value throws
        /// ArgumentOutOfRangeException naming access.
        /// </summary>
        private static FileSystemApi.FileAccess convertFileAccess(FileAccess fileAccess)
        {
            FileSystemApi.FileAccess result;
            switch (fileAccess)
            {
                case FileAccess.Read:
                    result = FileSystemApi.FileAccess.GenericRead;
                    break;
                case FileAccess.Write:
                    result = FileSystemApi.FileAccess.GenericWrite;
                    break;
                case FileAccess.ReadWrite:
                    result = FileSystemApi.FileAccess.GenericRead | FileSystemApi.FileAccess.GenericWrite;
                    break;
                default:
                    throw new ArgumentOutOfRangeException("access");
            }
            return result;
        }

        /// <summary>
        /// Returns the owner as an NTAccount reference, or null when the security query does not
        /// return success; Translate throws IdentityNotMappedException when the SID maps to no
        /// account.
        /// </summary>
        public static IdentityReference GetOwner(string path)
        {
            IdentityReference reference = null;
            string normalizedPath = NormalizeLongPath(path);

            IntPtr sidOwner, sidGroup, dacl, sacl;
            IntPtr pSecurityDescriptor = IntPtr.Zero;

            uint ret = FileSystemApi.GetNamedSecurityInfoW(normalizedPath,
                        FileSystemApi.SE_OBJECT_TYPE.SE_FILE_OBJECT,
                        FileSystemApi.SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION,
                        out sidOwner, out sidGroup, out dacl, out sacl, out pSecurityDescriptor);
            if (ret == FileSystemApi.ErrorSuccess)
            {
                SecurityIdentifier sid = new SecurityIdentifier(sidOwner);

                reference = sid.Translate(typeof(NTAccount));
                FileSystemApi.LocalFree(pSecurityDescriptor);
            }

            return reference;
        }

        /// <summary>
        /// Reads the owner, group and DACL but not the SACL. The native descriptor is copied into a
        /// managed byte array so the native buffer can be freed at once, then rebuilt as
        /// FileSecurity or DirectorySecurity depending on isFolder. Returns null when the query
        /// fails.
        /// </summary>
        public static FileSystemSecurity GetAccessControl(string path, bool isFolder)
        {
            FileSystemSecurity security = null;
            string normalizedPath = NormalizeLongPath(path);

            IntPtr sidOwner, sidGroup, dacl, sacl;
            IntPtr pSecurityDescriptor = IntPtr.Zero;
            uint ret = FileSystemApi.GetNamedSecurityInfoW(
                            normalizedPath,
                            FileSystemApi.SE_OBJECT_TYPE.SE_FILE_OBJECT,
                            FileSystemApi.SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION | FileSystemApi.SECURITY_INFORMATION.GROUP_SECURITY_INFORMATION | FileSystemApi.SECURITY_INFORMATION.DACL_SECURITY_INFORMATION,
                            out sidOwner, out sidGroup, out dacl, out sacl, out pSecurityDescriptor
                            );

            if (ret == FileSystemApi.ErrorSuccess)
            {
                int length = FileSystemApi.GetSecurityDescriptorLength(pSecurityDescriptor);
                byte[] securityDescriptor = new byte[length];

                Marshal.Copy(pSecurityDescriptor, securityDescriptor, 0, length);
                FileSystemApi.LocalFree(pSecurityDescriptor);
                if (!isFolder)
                    security = new FileSecurity();
                else
                    security = new DirectorySecurity();

                security.SetSecurityDescriptorBinaryForm(securityDescriptor);
            }
            return security;
        }

        /// <summary>
        /// Returns the text before the last occurrence of the file name, keeping the trailing
        /// separator, so "C:\a\b.txt" gives "C:\a\". A path with no file-name part, such as one
        /// ending in a separator, gives an empty string, as does a logged exception.
        /// </summary>
        public static string GetDirectoryName(string fullPath)
        {
            string result = String.Empty;
            try
            {
                string fileName = System.IO.Path.GetFileName(fullPath);
                if (!String.IsNullOrEmpty(fileName))
                {
                    int count = fullPath.LastIndexOf(fileName);
                    result = fullPath.Substring(0, count);
                }
            }
            catch (Exception exception)
            {
                Diagnostics2.ErrorLogger.GetLogger().WriteError(Guid.Empty, "FileSystemHelper", "GetDirectoryName", new string[] { exception.Message });
            }
            return result;
        }

        /// <summary>
        /// Opens an existing file or directory for reading and writing; the backup-semantics flag
        /// is what lets CreateFile open a directory. The error is read right after CreateFileW so
        /// that logging cannot change it. On failure the invalid handle is still returned through
        /// sfh, so the caller's next native call fails and is logged there.
        /// </summary>
        private static void GetFileSafeHandle(string sPath, ref SafeFileHandle sfh)
        {
            sfh = FileSystemApi.CreateFileW(AddLongPathPrefix(sPath), (FileSystemApi.FileAccess.GenericRead | FileSystemApi.FileAccess.GenericWrite), FileSystemApi.FileShare.Read | FileSystemApi.FileShare.Write, IntPtr.Zero, FileSystemApi.CreationDisposition.OpenExisting, FileSystemApi.FileAttributes.BackupSemantics, IntPtr.Zero);
            var error = Marshal.GetLastWin32Error();
            if (sfh.IsInvalid)
            {
                Diagnostics2.ErrorLogger.GetLogger().WriteError(Guid.NewGuid(), "FileSystemHelper", "GetFileSafeHandle", new string[] { new System.ComponentModel.Win32Exception(error).Message });
            }
        }

        /// <summary>
        /// Sets only the creation time: the new value goes in the first SetFileTime slot, and the
        /// other two slots receive the zero held in unchangedTime. Failures are logged rather than
        /// thrown, and the handle is closed afterwards.
        /// </summary>
        internal static void SetCreationTimeUtc(string path, DateTime time)
        {
            SafeFileHandle sfh = null;
            GetFileSafeHandle(path, ref sfh);
            long newCreationTime = time.ToFileTimeUtc();
            long unchangedTime = 0;
            if (!FileSystemApi.SetFileTime(sfh, ref newCreationTime, ref unchangedTime, ref unchangedTime))
            {
                var error = Marshal.GetLastWin32Error();
                Diagnostics2.ErrorLogger.GetLogger().WriteError(Guid.NewGuid(), "FileSystemHelper", "SetCreationTimeUtc", new string[] { new System.ComponentModel.Win32Exception(error).Message });
            }
            Close(ref sfh);
        }
        /// <summary>
        /// Same pattern as SetCreationTimeUtc, but the new value goes in the last slot, the
        /// last-write time.
        /// </summary>
        internal static void SetLastWriteTimeUtc(string path, DateTime time)
        {
            SafeFileHandle sfh = null;
            GetFileSafeHandle(path, ref sfh);
            long newWriteTime = time.ToFileTimeUtc();
            long unchangedTime = 0;
            if (!FileSystemApi.SetFileTime(sfh, ref unchangedTime, ref unchangedTime, ref newWriteTime))
            {
                var error = Marshal.GetLastWin32Error();
                Diagnostics2.ErrorLogger.GetLogger().WriteError(Guid.Empty, "FileSystemHelper", "SetLastWriteTimeUtc", new string[] { new System.ComponentModel.Win32Exception(error).Message });
            }
            Close(ref sfh);
        }

        /// <summary>
        /// Passes false as the fail-if-exists flag, so an existing target is overwritten. Neither
        /// path gets the long-path prefix. A false result from the API is returned as it is, and
        /// only thrown exceptions are logged.
        /// </summary>
        public static bool CopyFile(string sourcefilePath, string targetFilePath)
        {
            try
            {
                return FileSystemApi.CopyFile(sourcefilePath, targetFilePath, false);
            }
            catch (Exception ex)
            {
                Diagnostics2.ErrorLogger.GetLogger().WriteError(Guid.NewGuid(), "FileSystemHelper", "CopyFile", new string[] { ex.Message });
            }
            return false;
        }

        /// <summary>
        /// Only the target path gets the long-path prefix. The outcome is logged, and then a
        /// positive last Win32 error is logged as an error while zero is logged as an ordinary
        /// line. The API result is returned, and an exception is logged and gives false.
        /// </summary>
        public static bool MoveFile(string sourcefilePath, string targetFilePath)
        {
            try
            {
                bool result = FileSystemApi.MoveFile(sourcefilePath, AddLongPathPrefix(targetFilePath));
                Diagnostics2.ErrorLogger.GetLogger().WriteLine(Guid.Empty, "FileSystemHelper", "MoveFile", new string[] { result ? "Success" : "Failure", sourcefilePath, targetFilePath });

                int error = Marshal.GetLastWin32Error();
                if (error > 0)
                {
                    Diagnostics2.ErrorLogger.GetLogger().WriteError(Guid.Empty, "FileSystemHelper", "MoveFile", new[] { new global::System.ComponentModel.Win32Exception(error).Message, sourcefilePath, targetFilePath });
                }
                else
                {
                    Diagnostics2.ErrorLogger.GetLogger().WriteLine(Guid.Empty, "FileSystemHelper", "MoveFile", new[] { new global::System.ComponentModel.Win32Exception(error).Message, sourcefilePath, targetFilePath });
                }
                return result;
            }
            catch (Exception ex)
            {
                Diagnostics2.ErrorLogger.GetLogger().WriteError(Guid.Empty, "FileSystemHelper", "MoveFile", new string[] { ex.Message, sourcefilePath, targetFilePath });
            }
            return false;
        }

        /// <summary>
        /// Deletes a single file through its long-path form; on failure the Win32 error is logged
        /// with the path and thrown as a Win32Exception.
        /// </summary>
        public static void Delete(string filePath)
        {
            var SUCCEEDED = FileSystemApi.DeleteFile(AddLongPathPrefix(filePath));

            if (!SUCCEEDED)
            {
                var errorCode = Marshal.GetLastWin32Error();
                var requestedException = new Win32Exception(errorCode);
                Diagnostics2.ErrorLogger.GetLogger().WriteError(Guid.Empty, "FileSystemHelper", "Delete", new string[] { filePath, requestedException?.Message ?? $"The Win32 error code is {errorCode}" });
                throw requestedException;
            }
        }

        /// <summary>
        /// Removes a directory the same way; the native call needs the directory to be empty,
        /// otherwise its error is logged and thrown.
        /// </summary>
        public static void DeleteDirectory(string directoryPath)
        {
            var SUCCEEDED = FileSystemApi.RemoveDirectory(AddLongPathPrefix(directoryPath));

            if (!SUCCEEDED)
            {
                var errorCode = Marshal.GetLastWin32Error();
                var requestedException = new Win32Exception(errorCode);
                Diagnostics2.ErrorLogger.GetLogger().WriteError(Guid.Empty, "FileSystemHelper", "Delete", new string[] { requestedException?.Message ?? $"The Win32 error code is {errorCode}" });
                throw requestedException;
            }
        }

        /// <summary>
        /// Accepts a null handle and clears the caller's reference through ref so the closed handle
        /// cannot be used again.
        /// </summary>
        private static void Close(ref SafeFileHandle sfh)
        {
            if (sfh != null)
            {
                sfh.Close();
                sfh.Dispose();
                sfh = null;
            }
        }

        public static string GetFullPath(string filePath)
        {
            return filePath;
        }

        /// <summary>
        /// A directory that already exists counts as success and returns quietly. Every other
        /// failure, such as a missing parent, is logged with its code and thrown as a
        /// Win32Exception.
        /// </summary>
        public static void CreateDirectory(string filePath)
        {
            bool success = FileSystemApi.CreateDirectory(AddLongPathPrefix(filePath), IntPtr.Zero);
            if (!success)
            {
                var errorCode = Marshal.GetLastWin32Error();
                if (errorCode == (int)FileSystemApi.ErrorCodes.ERROR_ALREADY_EXISTS)
                    return;
                var requestedException = new Win32Exception(errorCode);
                Diagnostics2.ErrorLogger.GetLogger().WriteError(Guid.Empty, "FileSystemHelper", "CreateDirectory", new string[] { filePath, errorCode.ToString(), requestedException?.Message });
                throw requestedException;
            }
        }

        /// <summary>
        /// Opens path exclusively, with no sharing, and wraps the handle in a FileStream; when the
        /// open fails, it logs and returns null. FileMode values pass straight through as the
        /// native creation disposition, except Append, which has no native counterpart. Append
        /// instead opens an existing file with append access and then moves the file pointer to the
        /// end.
        /// </summary>
        internal static FileStream CreateFileStream(string path, FileMode mode)
        {
            FileStream fileStream = default(FileStream);

            var win32FileAccess = mode == FileMode.Append ? FileSystemApi.FileAccess.FileAppend : FileSystemApi.FileAccess.GenericRead | FileSystemApi.FileAccess.GenericWrite;

            // Leading and trailing whitespace is removed before the prefix is added, so " a.txt"
            // opens "a.txt".
            path = path.Trim();
            var handle = FileSystemApi.CreateFileW(AddLongPathPrefix(path), win32FileAccess, FileSystemApi.FileShare.None, IntPtr.Zero, mode == FileMode.Append ? FileSystemApi.CreationDisposition.OpenExisting : (FileSystemApi.CreationDisposition)mode, FileSystemApi.FileAttributes.Normal, IntPtr.Zero);
            int lastWin32Error = Marshal.GetLastWin32Error();

            if (handle.IsInvalid)
            {
                Diagnostics2.ErrorLogger.GetLogger().WriteError(Guid.Empty, "FileSystemHelper", "CreateFileStream", new string[] { path, new System.ComponentModel.Win32Exception(lastWin32Error).Message });
                return fileStream;
            }

            fileStream = new FileStream(handle, FileAccess.ReadWrite);
            if (mode == FileMode.Append && !handle.IsInvalid)
                FileSystemApi.SetFilePointer(handle, 0, IntPtr.Zero, FILE_END);

            return fileStream;
        }

        /// <summary>
        /// A missing file is created with CreateNew. An existing file is truncated with Create, or
        /// opened at its end when append is true. If the open fails, CreateFileStream returns null
        /// and the StreamWriter constructor throws ArgumentNullException. That exception, like any
        /// other, is logged, and the method then falls back to StreamWriter(path, append, e)
        /// without the long-path prefix.
        /// </summary>
        internal static StreamWriter CreateStreamWriter(string path, bool append, Encoding e)
        {
            try
            {
                if (!File.Exists(path))
                {
                    return new StreamWriter(CreateFileStream(path, FileMode.CreateNew), e);
                }

                FileMode mode = FileMode.Create;

                if (append)
                    mode = FileMode.Append;


                return new StreamWriter(CreateFileStream(path, mode, FileAccess.Write), e);
            }
            catch (Exception ex)
            {
                Diagnostics2.ErrorLogger.GetLogger().WriteError(Guid.Empty, "FileSystemHelper", "StreamWriter", new string[] { ex.Message });
            }
            return new StreamWriter(path, append, e);
        }

        /// <summary>
        /// Three-argument form used by CreateStreamWriter for existing files. It handles Append the
        /// same way as the two-argument overload, while every other mode opens with read and write
        /// access. Unlike that overload, it does not trim the path and logs only the error message.
        /// </summary>
        internal static FileStream CreateFileStream(string path, FileMode mode, FileAccess access)
        {
            FileStream fileStream = default(FileStream);

            FileSystemApi.FileAccess win32FileAccess = (FileSystemApi.FileAccess)((uint)access);
            FileSystemApi.CreationDisposition win32CreationDispsition = (FileSystemApi.CreationDisposition)mode;

            if (mode == FileMode.Append)
            {
                win32FileAccess = FileSystemApi.FileAccess.FileAppend;
                win32CreationDispsition = FileSystemApi.CreationDisposition.OpenExisting;
            }
            else
            {
                win32FileAccess = FileSystemApi.FileAccess.GenericRead | FileSystemApi.FileAccess.GenericWrite;
            }

            var handle = FileSystemApi.CreateFileW(AddLongPathPrefix(path), win32FileAccess, FileSystemApi.FileShare.None, IntPtr.Zero, win32CreationDispsition, FileSystemApi.FileAttributes.Normal, IntPtr.Zero);
            int lastWin32Error = Marshal.GetLastWin32Error();

            if (handle.IsInvalid)
            {
                Diagnostics2.ErrorLogger.GetLogger().WriteError(Guid.Empty, "FileSystemHelper", "CreateFileStream", new string[] { new System.ComponentModel.Win32Exception(lastWin32Error).Message });
                return fileStream;
            }

            fileStream = new FileStream(handle, FileAccess.ReadWrite);
            // After an append open the pointer is moved to the end, so writes go after the
            // existing content.
            if (mode == FileMode.Append && !handle.IsInvalid)
                FileSystemApi.SetFilePointer(handle, 0, IntPtr.Zero, FILE_END);

            return fileStream;
        }
    }
}
