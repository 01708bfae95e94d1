/*
 * Chooses the WPF template for each archived item property row. Team properties get the team
 * template. Other properties with a null, empty or whitespace value get the blank-value template,
 * and the rest get the standard item template. Each is found by resource key from the container.
 */
using Core.Archive;
using Core.FileSystem;
using Manager.ViewModel;
using Newtonsoft.Json;
using Pelvera.SharePoint.Core;
using System;
using System.Data.SqlClient;
using System.Runtime.CompilerServices;
using System.Windows.Controls;

namespace Manager.ViewModel
{
    public class ArchiveItemPropertiesDataTemplateSelector : DataTemplateSelector
    {
        public override System.Windows.DataTemplate SelectTemplate(object item, System.Windows.DependencyObject container)
        {
            if (container is System.Windows.FrameworkElement frameworkElement && item != null && item is ArchiveItemProperty)
            {
                var property = item as ArchiveItemProperty;
                // The team check runs first, so a team property with a blank value still gets the
                // team template.
                if(property.IsTeam)
                {
                    return frameworkElement.FindResource("ArchiveTeamItemDataTemplateKey") as System.Windows.DataTemplate;
                }
                else if (String.IsNullOrWhiteSpace(property.PropertyValue))
                {
                    return frameworkElement.FindResource("ArchiteItemBlankValueDataTemplateKey") as System.Windows.DataTemplate;
                }
                else
                {
                    return frameworkElement.FindResource("ArchiteItemDataTemplateKey") as System.Windows.DataTemplate;
                }
            }

            // Anything that is not a property, or has no framework element container, falls back
            // to the default selection.
            return base.SelectTemplate(item, container);
        }
    }
}
