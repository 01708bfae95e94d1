/*
 * Names four parser states: initialized, open, end of file and faulted.
 */
namespace Core.Utilities
{
    public enum ParserState
    {
        Initialized = 0,
        Open = 1,
        EndOfFile = 2,
        Faulted = 3,
    }
}
