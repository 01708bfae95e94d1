using Core.Archive;
using System.Diagnostics;
using System.Threading.Tasks;

namespace Core.FileSystem
{
    public sealed partial class FileSystemInfoCache
    {
        /// <summary>
        /// Opens the file with the program the shell assigns to its type.
        /// </summary>
        public Task OpenAsync() => Task.Run(() => Process.Start(this.FullName));
    }

    /// <summary>
    /// Opening an archived web, list, team or channel shows its content folder in the shell.
    /// </summary>
    public static class FileSystemTraversorOpen
    {
        public static Task OpenAsync(this FileSystemTraversor traversor, ArchiveElementBase element) =>
            Task.Run(() => Process.Start(element.ElementContentFolderPath));
    }
}
