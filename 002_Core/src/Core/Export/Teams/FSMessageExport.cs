/*
 * Declares an empty public class with no members or behavior.
 */
namespace Core.Export.Teams
{
    public class FSMessageExport
    {
    }
}
