/*
 * Selects the file-system API for long folders; the application default is value 0.
 */
namespace Manager.ViewModel
{
    public enum LongFolderSupportApiType
    {
        UseApplicationDefault,
        UseNativeFileSystemApi,
        UseManagedFileSystemApi
    }
}
