/*
 * Four run states of an archive operation, valued zero to three.
 */
namespace Core.Archive
{
    public enum State
    {
        Processing,
        Cancelled,
        Completed,
        faulted
    }
}
