/*
 * Implements FileSystemTraversor through FileEnumerator and FileSystemHelper instead of System.IO
 * objects. Each cache is built from a path and an attribute value that the caller's choice of
 * method supplies. Enumeration is handed to FileEnumerator, and type checks read attributes
 * through FileSystemHelper.
 */
using System.Collections.Generic;
using System.IO;

using Core.FileEnumeration;
using Core.FileSystem;
using Core.Native;

namespace Core.FileSystem.Providers
{
    internal sealed class NativeFileSystemTraversor : FileSystemTraversor
    {
        internal NativeFileSystemTraversor(FileSystemFolderTraversalType traversalType)
            : base(traversalType, true)
        {
        }

        public override FileSystemInfoCache CreateDirectoryCache(string path)
        {
            // The Directory attribute comes from which method was called and is not read from
            // disk, so the cache reflects the caller's request.
            return new FileSystemInfoCache(this, path, System.IO.FileAttributes.Directory);
        }

        public override FileSystemInfoCache CreateFileCache(string path)
        {
            return new FileSystemInfoCache(this, path, System.IO.FileAttributes.Normal);
        }

        public override IEnumerable<FileSystemInfoCache> EnumerateDirectories(string path, string searchPattern = "*.*")
        {
            return FileEnumerator.EnumerateDirectories(this, path, searchPattern);
        }

        public override IEnumerable<FileSystemInfoCache> EnumerateFiles(string path, string searchPattern = "*.*")
        {
            return FileEnumerator.EnumerateFiles(this, path, searchPattern);
        }

        public override bool IsDirectory(string path)
        {
            // The out argument overwrites the Normal start value; the result is true only when the
            // path exists and its attributes mark a directory.
            var attributes = FileAttributes.Normal;
            var details = FileSystemHelper.Exists(path, out attributes);

            return details && FileSystemHelper.IsDirectory(attributes);
        }

        public override bool IsFile(string path)
        {
            var attributes = FileAttributes.Normal;
            var details = FileSystemHelper.Exists(path, out attributes);

            // A missing path gives false here as in IsDirectory, so false from both means the path
            // was not found.
            return details && !FileSystemHelper.IsDirectory(attributes);
        }
    }
}
