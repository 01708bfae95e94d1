/*
 * Chooses the native or managed traversor from the Product.UseNativeFileSystemApi flag, read on
 * every call, and passes the traversal type through.
 */
using Core.FileSystem.Providers;

namespace Core.FileSystem
{
    public sealed class FileSystemTraversorFactory
    {
        public static FileSystemTraversor CreateTraversor(FileSystemFolderTraversalType traversalType)
        {
            if (Product.UseNativeFileSystemApi) return new NativeFileSystemTraversor(traversalType);
            return new ManagedFileSystemTraversor(traversalType);
        }
    }
}
