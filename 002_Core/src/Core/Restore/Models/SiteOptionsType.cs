/*
 * How a restored site is placed: as a child or merged.
 */
namespace Core.Restore.Models
{
    public enum SiteOptionsType
    {
        AsChild,
        Merge
    }
}
