/*
 * Item kinds from network, domain, server and share through drives and folders to archive objects;
 * None is default.
 */
namespace Manager.ViewModel
{
    public enum ItemCategory
    {
        None,
        
        Network,
        Domain,
        Server,
        Share,
        ThisPC,
        Drive,
        SpecialFolder,
        Folder,
        File,
        CommonArchiveFolderPath,
        ArchiveRepository,
        ArchiveSnap,
        ArchiveFolder,
        ArchiveFile
    }
}
