/*
 * PrepareListView sets up an archive explorer list view for one of four column groups, None
 * included.
 */
using Manager.ViewModel;

namespace Manager.Pages
{
    public enum ListViewColumnGroupType
    {
        None,
        Standard,
        ArchiveSnaps,
        Teams
    }

    public interface IArchiveExplorerPageViewService
    {
        void PrepareListView(ListViewColumnGroupType groupType);
    }
}
