/*
 * Gives archive item view models the FileObjectDataTemplateKey template.
 */
using System.Windows;
using System.Windows.Controls;
namespace Manager.ViewModel
{
    public class ArchiveItemDataTemplateSelector : DataTemplateSelector
    {
        public override DataTemplate SelectTemplate(object item, DependencyObject container)
        {
            FrameworkElement element = container as FrameworkElement;
            if (element != null && item != null)
            {
                if (item is ArchiveDetailViewItemViewModel)
                {
                    return element.FindResource("FileObjectDataTemplateKey") as DataTemplate;
                }
            }

            // Other items, or containers that are not framework elements, get the base selector's
            // result.
            return base.SelectTemplate(item, container);
        }
    }
}
