/*
 * Holds a SharePoint field cache and an archive field cache together with an integer result.
 */
namespace Core.Restore
{
    public class MappedFieldCache
    {
        public Pelvera.SharePoint.Core.SPFieldCache SPFieldCache { get; set; }
        public Core.Archive.ArchiveFieldCache ArchiveFieldCache { get; set; }
        
        public int ActionResult { get; set; }
    }
}
