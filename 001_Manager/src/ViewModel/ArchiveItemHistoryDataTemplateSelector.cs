/*
 * Chooses the WPF template for each row of an archived item's version history. Header rows get the
 * title template and all other history rows get the item template. Both are found by resource key
 * from the container.
 */
using Core.Archive;
using Core.FileSystem;
using Manager.ViewModel;
using Newtonsoft.Json;
using Pelvera.SharePoint.Core;
using System.Data.SqlClient;
using System.Runtime.CompilerServices;
using System.Windows.Controls;

namespace Manager.ViewModel
{
    public class ArchiveItemHistoryDataTemplateSelector : DataTemplateSelector
    {
        public override System.Windows.DataTemplate SelectTemplate(object item, System.Windows.DependencyObject container)
        {
            if (container is System.Windows.FrameworkElement frameworkElement && item != null && item is ArchiveItemHistoryViewModel)
            {
                if ((item as ArchiveItemHistoryViewModel).IsHeader)
                {
                    return frameworkElement.FindResource("ArchiteHistoryTitleDataTemplateKey") as System.Windows.DataTemplate;
                }
                else
                {
                    return frameworkElement.FindResource("ArchiteHistoryItemDataTemplateKey") as System.Windows.DataTemplate;
                }
            }

            // Items that are not history view models, or containers that are not framework
            // elements, fall back to the default selection.
            return base.SelectTemplate(item, container);
        }
    }
}
