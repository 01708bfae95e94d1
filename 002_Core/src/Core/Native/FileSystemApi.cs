/*
 * Declares the Win32 file, search, path, volume, security and error-message functions that the
 * process calls directly, with the flag enums and structures they take. The find functions work as
 * one loop: FindFirstFile opens a search handle and fills a WIN32_FIND_DATA, and FindNextFile
 * refills it from the same handle until it returns false. SafeFindHandle then closes the search
 * through FindClose when disposed or finalized. Each call that sets the last error leaves it for
 * Marshal.GetLastWin32Error, and MakeHRFromErrorCode turns such a code into an HRESULT.
 */
using Microsoft.Win32.SafeHandles;
using System;
using System.Runtime.InteropServices;
using System.Text;
namespace Core.Native
{
    /// <summary>
    /// Win32 declarations used by FileSystemHelper, FileEnumerator and the native file system handler.
    /// </summary>
    public static class FileSystemApi
    {
        /// <summary>
        /// Matches the Win32 MAX_PATH, which counts the terminating null, so a name in cFileName
        /// holds at most 259 characters.
        /// </summary>
        public const int MAX_FILEPATH_LIMIT = 260;
        public const uint ErrorSuccess = 0;
        public const int FORMAT_MESSAGE_IGNORE_INSERTS = 0x00000200;
        public const int FORMAT_MESSAGE_FROM_SYSTEM = 0x00001000;
        public const int FORMAT_MESSAGE_ARGUMENT_ARRAY = 0x00002000;
        /// <summary>
        /// All bits set, the value GetFileAttributes returns when the path cannot be read; compare
        /// the result against this before testing any flag.
        /// </summary>
        public static readonly System.IO.FileAttributes INVALID_FILE_ATTRIBUTES = (System.IO.FileAttributes)(-1);
        public static readonly char[] _illegalChar = new[] { '\\', '/' };

        public enum ErrorCodes
        {
            ERROR_FILE_NOT_FOUND = 2,
            ERROR_PATH_NOT_FOUND = 3,
            ERROR_ACCESS_DENIED = 5,
            ERROR_INVALID_NAME = 123,
            ERROR_ALREADY_EXISTS = 183,
            ERROR_OPERATION_ABORTED = 995
        }

        [Flags]
        public enum FileAccess : uint
        {
            FileAppend = 0x00000004,
            GenericWrite = 0x40000000,
            GenericRead = 0x80000000
        }

        [Flags]
        public enum FileShare : uint
        {
            None = 0,
            Read = 1,
            Write = 2,
            Delete = 4
        }

        public enum CreationDisposition : uint
        {
            CreateNew = 1,
            CreateAlways = 2,
            OpenExisting = 3,
            OpenAlways = 4,
            TruncateExisting = 5
        }

        [Flags]
        public enum FileAttributes : uint
        {
            ReadOnly = 0x1,
            Hidden = 0x2,
            System = 0x4,
            Directory = 0x10,
            Archive = 0x20,
            Normal = 0x80,
            /// <summary>
            /// Without this flag CreateFile cannot open a handle to a directory.
            /// </summary>
            BackupSemantics = 0x02000000
        }

        public enum SE_OBJECT_TYPE
        {
            SE_UNKNOWN_OBJECT_TYPE = 0,
            SE_FILE_OBJECT = 1
        }

        [Flags]
        public enum SECURITY_INFORMATION : uint
        {
            OWNER_SECURITY_INFORMATION = 0x1,
            GROUP_SECURITY_INFORMATION = 0x2,
            DACL_SECURITY_INFORMATION = 0x4
        }

        /// <summary>
        /// The string sizes reproduce the native layout, and the Unicode CharSet makes the
        /// marshaler bind the wide find functions; changing either breaks the field offsets.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        public struct WIN32_FIND_DATA
        {
            public FileAttributes dwFileAttributes;
            public System.Runtime.InteropServices.ComTypes.FILETIME ftCreationTime;
            public System.Runtime.InteropServices.ComTypes.FILETIME ftLastAccessTime;
            public System.Runtime.InteropServices.ComTypes.FILETIME ftLastWriteTime;
            public uint nFileSizeHigh;
            public uint nFileSizeLow;
            public uint dwReserved0;
            public uint dwReserved1;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = MAX_FILEPATH_LIMIT)]
            public string cFileName;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 14)]
            public string cAlternate;
        }

        /// <summary>
        /// The marshaler needs the parameterless constructor to create the handle. The
        /// zero-or-minus-one base treats the failure value from FindFirstFile as invalid, so
        /// ReleaseHandle never runs for a failed search.
        /// </summary>
        public sealed class SafeFindHandle : SafeHandleZeroOrMinusOneIsInvalid
        {
            public SafeFindHandle() : base(true) { }

            protected override bool ReleaseHandle()
            {
                return FindClose(handle);
            }
        }

        /// <summary>
        /// Sets the failure bit and the Win32 facility over the code, for example error 5 becomes
        /// 0x80070005.
        /// </summary>
        public static int MakeHRFromErrorCode(int errorCode)
        {
            return unchecked((int)0x80070000 | errorCode);
        }

        [DllImport("kernel32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern SafeFindHandle FindFirstFile(string lpFileName, out WIN32_FIND_DATA lpFindFileData);

        [DllImport("kernel32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern bool FindNextFile(SafeFindHandle hFindFile, out WIN32_FIND_DATA lpFindFileData);

        [DllImport("kernel32.dll", SetLastError = true)]
        private static extern bool FindClose(IntPtr hFindFile);

        /// <summary>
        /// Returns the length copied without the null, or, when the buffer is too small, the size
        /// needed with the null; zero means failure.
        /// </summary>
        [DllImport("kernel32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern uint GetFullPathName(string lpFileName, uint nBufferLength, StringBuilder lpBuffer, IntPtr lpFilePart);

        /// <summary>
        /// The mount point must end with a backslash, as in "C:\".
        /// </summary>
        [DllImport("kernel32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern bool GetVolumeNameForVolumeMountPoint(string lpszVolumeMountPoint, StringBuilder lpszVolumeName, uint cchBufferLength);

        [DllImport("kernel32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern System.IO.FileAttributes GetFileAttributes(string lpFileName);

        [DllImport("kernel32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern int FormatMessage(int dwFlags, IntPtr lpSource, int dwMessageId, int dwLanguageId, StringBuilder lpBuffer, int nSize, IntPtr vaListArguments);

        /// <summary>
        /// Takes share mode, disposition and flags as raw numbers, while CreateFileW below takes
        /// the typed enums; both reach the same wide function.
        /// </summary>
        [DllImport("kernel32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern SafeFileHandle CreateFile(string lpFileName, FileAccess dwDesiredAccess, uint dwShareMode, IntPtr lpSecurityAttributes, uint dwCreationDisposition, uint dwFlagsAndAttributes, IntPtr hTemplateFile);

        [DllImport("kernel32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern SafeFileHandle CreateFileW(string lpFileName, FileAccess dwDesiredAccess, FileShare dwShareMode, IntPtr lpSecurityAttributes, CreationDisposition dwCreationDisposition, FileAttributes dwFlagsAndAttributes, IntPtr hTemplateFile);

        /// <summary>
        /// Reports failure through its return value, not the last error. The descriptor it returns
        /// must be freed with LocalFree, and the owner, group and DACL pointers point into it, so
        /// they are invalid after the free.
        /// </summary>
        [DllImport("advapi32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern uint GetNamedSecurityInfoW(string pObjectName, SE_OBJECT_TYPE ObjectType, SECURITY_INFORMATION SecurityInfo, out IntPtr pSidOwner, out IntPtr pSidGroup, out IntPtr pDacl, out IntPtr pSacl, out IntPtr pSecurityDescriptor);

        [DllImport("advapi32.dll", SetLastError = true)]
        public static extern int GetSecurityDescriptorLength(IntPtr pSecurityDescriptor);

        [DllImport("kernel32.dll", SetLastError = true)]
        public static extern IntPtr LocalFree(IntPtr hMem);

        /// <summary>
        /// Times are FILETIME ticks, as DateTime.ToFileTime gives. Passing by ref means no argument
        /// can be null, so every call sets all three times.
        /// </summary>
        [DllImport("kernel32.dll", SetLastError = true)]
        public static extern bool SetFileTime(SafeFileHandle hFile, ref long lpCreationTime, ref long lpLastAccessTime, ref long lpLastWriteTime);

        [DllImport("kernel32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern bool CopyFile(string lpExistingFileName, string lpNewFileName, bool bFailIfExists);

        [DllImport("kernel32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern bool MoveFile(string lpExistingFileName, string lpNewFileName);

        [DllImport("kernel32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern bool DeleteFile(string lpFileName);

        /// <summary>
        /// Fails unless the directory is empty.
        /// </summary>
        [DllImport("kernel32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern bool RemoveDirectory(string lpPathName);

        [DllImport("kernel32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern bool CreateDirectory(string lpPathName, IntPtr lpSecurityAttributes);

        /// <summary>
        /// With a null high part the distance is a signed 32-bit value; a result of 0xFFFFFFFF
        /// signals failure.
        /// </summary>
        [DllImport("kernel32.dll", SetLastError = true)]
        public static extern uint SetFilePointer(SafeFileHandle hFile, int lDistanceToMove, IntPtr lpDistanceToMoveHigh, uint dwMoveMethod);
    }
}
