/*
 * Describes one entry in the restore settings list: a name, a description, path data and layout
 * values, all held as strings. Height and width default to "45" and "50", and the rest default to
 * empty strings. Every setter raises a change notification under the matching property name, so
 * bound views refresh on each change.
 */
using Core.ViewModel;
using Manager.Utilities;
using System.Data.SqlTypes;

namespace Manager.ViewModel
{
    public class RestoreSettingItemViewModel : ViewModelBase
    {
        string itemsName = string.Empty;
        string itemsDescription = string.Empty;
        string itemsPathData = string.Empty;
        string height = "45";
        string width = "50";
        string margin = string.Empty;

        public string SettingsName { get { return itemsName; } set { itemsName = value; NotifyPropertyChanged("SettingsName"); } }

        public string SettingsDescription { get { return itemsDescription; } set { itemsDescription = value; NotifyPropertyChanged("SettingsDescription"); } }

        public string PathData { get { return itemsPathData; } set { itemsPathData = value; NotifyPropertyChanged("PathData"); } }

        public string HeightValue { get { return height; } set { height = value; NotifyPropertyChanged("HeightValue"); } }

        public string WidthValue { get { return width; } set { width = value; NotifyPropertyChanged("WidthValue"); } }

        public string MarginValue { get { return margin; } set { margin = value; NotifyPropertyChanged("MarginValue"); } }

    }
}
