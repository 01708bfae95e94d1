/*
 * Combinable flags for what a traversal visits, e.g. Files | Folders is 3.
 */
using System;

namespace Core.FileSystem
{
    [Flags]
    public enum FileSystemTraversalOption
    {
        None = 0,
        Files = 1,
        Folders = 2,
        TopFolderOnly = 4,
        Recursive = 8
    }
}
