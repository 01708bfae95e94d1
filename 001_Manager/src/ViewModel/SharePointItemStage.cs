/*
 * Item stage: Normal, the default value 0, or Provisioning.
 */
namespace Manager.ViewModel
{
    public enum SharePointItemStage
    {
        Normal,
        Provisioning
    }
}
