/*
 * Outcome of a restore step: Done is 1, Ignored 0, Failed -1.
 */
namespace Core.Restore
{
    public enum RestoreStatus
    {
        Done = 1,
        Failed = -1,
        Ignored = 0
    }
}
