/*
 * Distinguishes Office 365 from on-premises SharePoint; Office365 is the default value.
 */
namespace Manager.ViewModel
{
    public enum SharePointExplorerCategory
    {
        Office365,
        OnPremises
    }
}
