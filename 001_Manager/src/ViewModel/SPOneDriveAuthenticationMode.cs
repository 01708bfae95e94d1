/*
 * Sign-in mode for SharePoint or OneDrive; None is the default value.
 */
namespace Manager.ViewModel
{
    public enum SPOneDriveAuthenticationMode
    {
        None,
        CloudIdentity,
        Federated
    }
}
