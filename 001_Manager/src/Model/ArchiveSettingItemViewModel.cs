/*
 * Holds the text values for one archive setting entry as notifying properties: a name, a
 * description, path data, height, width and margin. Each setter stores the new value and then
 * calls the inherited OnPropertyChanged with that property's name. It does not compare against the
 * old value first, so assigning an equal value still raises a notification.
 */
using Core.ViewModel;
using System;

namespace Manager.Model
{
    public class ArchiveSettingItemViewModel : ViewModelBase
    {
        /// <summary>
        /// Starts as an empty string rather than null, so readers get an empty string until
        /// something is assigned; the setter itself does not reject null.
        /// </summary>
        private String settingsName = String.Empty;
        public String SettingsName
        {
            get
            {
                return settingsName;
            }
            set
            {
                settingsName = value;
                OnPropertyChanged("SettingsName");
            }
        }

        private String settingsDescription = String.Empty;
        public String SettingsDescription
        {
            get
            {
                return settingsDescription;
            }
            set
            {
                settingsDescription = value;
                OnPropertyChanged("SettingsDescription");
            }
        }

        private String pathData = String.Empty;
        public String PathData
        {
            get
            {
                return pathData;
            }
            set
            {
                pathData = value;
                OnPropertyChanged("PathData");
            }
        }

        /// <summary>
        /// Height and width are kept as strings, and unlike the other fields they have non-empty
        /// defaults of "45" and "50"; no parsing or range check happens here.
        /// </summary>
        private String heightValue = "45";
        public String HeightValue
        {
            get
            {
                return heightValue;
            }
            set
            {
                heightValue = value;
                OnPropertyChanged("HeightValue");
            }
        }

        private String widthValue = "50";
        public String WidthValue
        {
            get
            {
                return widthValue;
            }
            set
            {
                widthValue = value;
                OnPropertyChanged("WidthValue");
            }
        }

        private String marginValue = String.Empty;
        public String MarginValue
        {
            get
            {
                return marginValue;
            }
            set
            {
                marginValue = value;
                OnPropertyChanged("MarginValue");
            }
        }

    }
}
