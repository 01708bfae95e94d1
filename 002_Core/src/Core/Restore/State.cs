/*
 * Four run states of a restore operation, valued zero to three.
 */
namespace Core.Restore
{
    public enum State
    {
        Processing,
        Cancelled,
        Completed,
        faulted
    }
}
