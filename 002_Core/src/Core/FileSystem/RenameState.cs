/*
 * States of a rename step, with None as the default zero value.
 */
namespace Core.FileSystem
{
    public enum RenameState
    {
        None,
        Renamed,
        Error,
        Fixed
    }
}
