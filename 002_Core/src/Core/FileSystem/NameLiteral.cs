/*
 * Holds one entry's current name, proposed new name, rename status and message, readable and
 * settable only inside this assembly.
 */
namespace Core.FileSystem
{
    public sealed class NameLiteral
    {
        internal NameLiteral(string name)
        {
            Name = name;
            // NewName starts equal to Name, so an entry left untouched proposes no change.
            NewName = name;
            Status = RenameState.None;
            Message = string.Empty;
        }

        internal string Name { get; set; }
        internal string NewName { get; set; }
        internal RenameState Status { get; set; }
        internal string Message { get; set; }
    }
}
