/*
 * Result a traversal callback returns: Continue is zero, Break is one.
 */
namespace Core.FileSystem
{
    public enum FileSystemTraversalCallbackResult
    {
        Continue,
        Break
    }
}
