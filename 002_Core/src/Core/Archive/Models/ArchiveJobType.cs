/*
 * Kinds of archive job, from None through sites, Teams, lists and items.
 */
namespace Core.Archive.Models
{
    public enum ArchiveJobType
    {
        None,
        SiteCollections,
        Office365,
        OneDrive,
        PersonalSite,
        SPOnPremises,
        Teams,
        Lists,
        ListItems
    }
}
