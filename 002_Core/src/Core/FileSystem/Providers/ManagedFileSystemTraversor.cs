/*
 * Implements FileSystemTraversor over System.IO. Caches wrap DirectoryInfo or FileInfo objects,
 * and enumerations sort full paths case-insensitively before wrapping each one. Existence checks
 * use Directory.Exists and File.Exists. The base constructor gets false here, where the native
 * traversor passes true.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

using Core.FileSystem;

namespace Core.FileSystem.Providers
{
    internal sealed class ManagedFileSystemTraversor : FileSystemTraversor
    {
        internal ManagedFileSystemTraversor(FileSystemFolderTraversalType traversalType)
            : base(traversalType, false)
        {
        }

        public override FileSystemInfoCache CreateDirectoryCache(string path)
        {
            // Constructing DirectoryInfo does not check the disk, so a missing path still yields a
            // cache object.
            return new FileSystemInfoCache(this, new DirectoryInfo(path));
        }

        public override FileSystemInfoCache CreateFileCache(string path)
        {
            return new FileSystemInfoCache(this, new FileInfo(path));
        }

        public override IEnumerable<FileSystemInfoCache> EnumerateDirectories(string path, string searchPattern = "*.*")
        {
            // Lazy enumeration: directory errors surface while the caller iterates, not when this
            // method is called.
            // Name order, as NTFS lists entries, so archived items come back in the order they were written.
            foreach (var folder in Directory.EnumerateDirectories(path, searchPattern).OrderBy(d => d, StringComparer.OrdinalIgnoreCase))
            {
                yield return new FileSystemInfoCache(this, new DirectoryInfo(folder));
            }
        }

        public override IEnumerable<FileSystemInfoCache> EnumerateFiles(string path, string searchPattern = "*.*")
        {
            // OrderBy reads the whole listing before yielding the first item; with ordinal
            // ignore-case comparison "a.txt" sorts before "B.txt".
            foreach (var file in Directory.EnumerateFiles(path, searchPattern).OrderBy(f => f, StringComparer.OrdinalIgnoreCase))
            {
                yield return new FileSystemInfoCache(this, new FileInfo(file));
            }
        }

        public override bool IsDirectory(string path)
        {
            // Directory.Exists returns false instead of throwing for invalid or inaccessible
            // paths, so false does not prove the path is absent.
            return Directory.Exists(path);
        }

        public override bool IsFile(string path)
        {
            return File.Exists(path);
        }
    }
}
