/*
 * Kinds of restorable items, numbered from one so none is zero; File is 3 and each later member is
 * one more.
 */
namespace Core.Restore
{
    public enum RestoreItemType
    {
        Site = 1,
        List = 2,
        File,
        Folder,
        ListItem,
        Attachement,
        DocumentSet,
        Field,
        ContentType,
        View,
        Newsfeed,
        Workflow,
        WebPart,
        TermStore,
        TermGroup,
        TermSet,
        Term
    }
}
