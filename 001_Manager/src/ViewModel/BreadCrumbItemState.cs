/*
 * Two breadcrumb states; Loaded is value 0 and so the default.
 */
namespace Manager.ViewModel
{
    public enum BreadCrumbItemState
    {
        Loaded,
        Unloaded
    }
}
