/*
 * Kinds of elements found in an archive, with Unknown as default zero.
 */
namespace Core.Archive
{
    public enum ArchiveElementType
    {
        Unknown,
        Root,
        Web,
        List,
        Team,
        Channel
    }
}
