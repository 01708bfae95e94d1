/*
 * Kinds of job, with None as the default zero value.
 */
namespace Core.Archive.Models
{
    public enum JobType
    {
        None,
        Office365,
        OneDrive,
        PersonalSite,
        SPOnPremises,
        AuditSiteInventory
    }
}
