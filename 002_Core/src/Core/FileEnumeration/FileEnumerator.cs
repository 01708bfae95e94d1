/*
 * Lists the entries of one directory through the Win32 find-first and find-next calls and wraps
 * each match as a FileSystemInfoCache tied to the caller's traversor and directory path.
 * EnumerateFiles and EnumerateDirectories both feed Enumerate, which normalizes the search path
 * through FileSystemHelper and opens a find handle with OpenFindHandle. Enumerate then streams
 * results lazily. Entries with the System attribute are never yielded, and directory results leave
 * out "." and "..". Because Enumerate is an iterator, the handle opens on the first MoveNext and
 * stays open until the sequence ends or its enumerator is disposed.
 */
using Core.FileSystem;
using Core.Native;
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;

namespace Core.FileEnumeration
{
    internal sealed class FileEnumerator
    {
        /// <summary>
        /// Chooses which entry kinds Enumerate yields; each check only excludes the opposite kind,
        /// so FilesAndFolders lets both through.
        /// </summary>
        private enum EnumerationOptions
        {
            FilesOnly,
            FoldersOnly,
            FilesAndFolders
        }

        /// <summary>
        /// Returns an open find handle with the first entry in firstFileData, or null when nothing
        /// matches the pattern.
        /// </summary>
        private static FileSystemApi.SafeFindHandle OpenFindHandle(string path, out FileSystemApi.WIN32_FIND_DATA firstFileData)
        {
            FileSystemApi.SafeFindHandle safeFindHandle = FileSystemApi.FindFirstFile(path, out firstFileData);
            if (safeFindHandle.IsInvalid)
            {
                int lastWin32Error = Marshal.GetLastWin32Error();
                // A missing match gives an empty result rather than an error; every other failure
                // code becomes a typed exception from FileSystemHelper.
                if (lastWin32Error != (int)FileSystemApi.ErrorCodes.ERROR_FILE_NOT_FOUND)
                {
                    throw FileSystemHelper.GetExceptionFromWin32Error(lastWin32Error);
                }
                return null;
            }
            return safeFindHandle;
        }

        private static bool IsDotEntry(string c)
        {
            return c.Equals(".", StringComparison.OrdinalIgnoreCase) || c.Equals("..", StringComparison.OrdinalIgnoreCase);
        }

        private static IEnumerable<FileSystemInfoCache> Enumerate(FileSystemTraversor traversor, string path, string searchPattern, EnumerationOptions options)
        {
            FileSystemApi.SafeFindHandle hndl = null;
            // For example, path "C:\data" with the default "*.*" becomes "\\?\C:\data\*.*"; the
            // yielded entries still carry the unnormalized path.
            string str = FileSystemHelper.NormalizeLongPath(Path.Combine(path, searchPattern));
            FileSystemApi.WIN32_FIND_DATA findData;
            hndl = OpenFindHandle(str, out findData);
            try
            {
                if (hndl != null)
                {
                    while (true)
                    {
                        // System entries are skipped whether they are files or directories, but
                        // the loop still advances past them.
                        if ((findData.dwFileAttributes & FileSystemApi.FileAttributes.System) != FileSystemApi.FileAttributes.System)
                        {
                            if (!FileSystemHelper.IsDirectory(findData.dwFileAttributes))
                            {
                                if (options != EnumerationOptions.FoldersOnly)
                                {
                                    yield return new FileSystemInfoCache(traversor, path, findData);
                                }
                            }
                            else if (options != EnumerationOptions.FilesOnly && !IsDotEntry(findData.cFileName))
                            {
                                yield return new FileSystemInfoCache(traversor, path, findData);
                            }
                        }
                        // Error code 18 ends the loop normally; any other failure stops the
                        // enumeration with an exception.
                        if (!FileSystemApi.FindNextFile(hndl, out findData))
                        {
                            int lastWin32Error = Marshal.GetLastWin32Error();
                            if (lastWin32Error != 18)
                            {
                                throw FileSystemHelper.GetExceptionFromWin32Error(lastWin32Error);
                            }
                            break;
                        }
                    }
                    // Releasing the handle once the loop ends leaves the finally block to cover
                    // only an early exit, such as a thrown error or a consumer that stops
                    // iterating and disposes the enumerator.
                    hndl.Dispose();
                    hndl = null;
                }
            }
            finally
            {
                if (hndl != null)
                {
                    hndl.Dispose();
                }
            }
        }

        /// <summary>
        /// The default "*.*" pattern matches every entry; the two public methods differ only in the
        /// option they pass.
        /// </summary>
        public static IEnumerable<FileSystemInfoCache> EnumerateFiles(FileSystemTraversor traversor, string path, string searchPattern = "*.*")
        {
            return Enumerate(traversor, path, searchPattern, EnumerationOptions.FilesOnly);
        }

        public static IEnumerable<FileSystemInfoCache> EnumerateDirectories(FileSystemTraversor traversor, string path, string searchPattern = "*.*")
        {
            return Enumerate(traversor, path, searchPattern, EnumerationOptions.FoldersOnly);
        }
    }
}
