using Core.ViewModel;
using System;
using System.Collections.ObjectModel;
using System.Runtime.InteropServices;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;

namespace Manager.ViewModel
{
    /// <summary>
    /// The view model for displaying archive item properties in the details view.
    /// </summary>
    public sealed class ArchivePropertiesViewModel : ViewModelBase
    {
        #region Members

        private bool mShowPropertiesPanel;
        private bool mMouseLeftButtonClicked;
        private bool mFocusProperties;
        private string mArchiveItemName = string.Empty;
        private RelayCommand mTogglePropertiesCommand;
        private object lockObject = new object();
        #endregion

        #region Constructors

        /// <summary>
        /// Creates the view model with a synchronized properties collection.
        /// </summary>
        public ArchivePropertiesViewModel()
        {           
            // The collection is registered with WPF under lockObject, so bound views may read it
            // while code on another thread changes it under the same lock.
            ArchiveItemProperties = new ObservableCollection<ArchiveItemProperty>();
            // Only this first collection is registered. Collections assigned later through
            // ArchiveItemProperties are not registered by this call.
            BindingOperations.EnableCollectionSynchronization(ArchiveItemProperties, lockObject);
        }
        #endregion
        #region ICommand

        /// <summary>
        /// The command to be bound to toggle properties panel in the details view model.
        /// </summary>
        public ICommand TogglePropertiesPanelCommand
        {
            get
            {
                // The command is created on first access and cached, so every binding shares one
                // instance.
                return mTogglePropertiesCommand ?? (mTogglePropertiesCommand = new RelayCommand(async (obj) =>
                {
                    // The panel visibility flips on every invocation, even when the parameter is
                    // not a detail item, in which case no properties are loaded.
                    ArchiveItemPropertyPanelVisible = !ArchiveItemPropertyPanelVisible;
                    if (obj is ArchiveDetailViewItemViewModel)
                    {
                        var archiveItem = obj as ArchiveDetailViewItemViewModel;
                        
                        // Properties are loaded before the scroll flag is raised, so the panel
                        // scrolls to the top of the new content and not the old.
                        await LoadProperties(archiveItem);
                        ////move the control to the top so as to display the properties
                        AutoScrollToTopArchiveItemPropertyPanel = true;
                    }
                   
                    //set the focus to the panel when button is clicked
                    IsArchiveItemPropertyPanelFocused = ArchiveItemPropertyPanelVisible;

                    return;
                }));
            }
        }


        /// <summary>
        /// Errors are logged and not rethrown, so a failed load leaves the previous name and
        /// whatever collection was last assigned.
        /// </summary>
        private async Task LoadProperties(ArchiveDetailViewItemViewModel archiveDetailViewItemViewModel)
        {
            try
            {
                if (archiveDetailViewItemViewModel != null)
                {
                    // The header comes from ContainerViewModel.CurrentItem and not the clicked
                    // item itself. For a current item named "Budget", it reads "Properties -
                    // Budget".
                    this.ArchiveItemName = $"Properties - {archiveDetailViewItemViewModel.ContainerViewModel.CurrentItem.Name}";
                    this.ArchiveItemProperties = new System.Collections.ObjectModel.ObservableCollection<ArchiveItemProperty>();
                    lock (lockObject)
                    {
                        this.ArchiveItemProperties.Clear();
                    }
                    // The panel ends up bound to the detail item's own ItemProperties instance, so
                    // changes to that collection show in the panel directly.
                    this.ArchiveItemProperties = archiveDetailViewItemViewModel.ItemProperties;
                }
            }
            catch (Exception ex) { ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchivePropertiesViewModel", nameof(LoadProperties), new string[] { ex.Message}); }
        }
        #endregion
        #region Publics

        /// <summary>
        /// Gets or sets whether the properties panel should be scrolled to the top.
        /// </summary>
        public bool AutoScrollToTopArchiveItemPropertyPanel
        {
            // Despite the field name, this flag only requests a scroll to the top. It is set to
            // true after properties load and is never reset here.
            get { return mMouseLeftButtonClicked; }
            set
            {
                mMouseLeftButtonClicked = value;
                OnPropertyChanged(nameof(AutoScrollToTopArchiveItemPropertyPanel));
            }
        }

        /// <summary>
        /// Gets or sets IsPropertiesPanelFocused whether the focus should be set to the control.
        /// </summary>
        public bool IsArchiveItemPropertyPanelFocused
        {
            get { return mFocusProperties; }
            set
            {
                // The command sets this to match visibility, so opening the panel requests focus
                // and closing it releases focus.
                mFocusProperties = value;
                OnPropertyChanged(nameof(IsArchiveItemPropertyPanelFocused));
            }
        }

        /// <summary>
        /// Gets or sets ShowPropertiesPanel which is an indicator whether properties panel should be visible.
        /// </summary>
        public bool ArchiveItemPropertyPanelVisible
        {
            get { return mShowPropertiesPanel; }
            set
            {
                mShowPropertiesPanel = value;
                OnPropertyChanged(nameof(ArchiveItemPropertyPanelVisible));
            }
        }
        /// <summary>
        /// Gets or sets properties panel name.
        /// </summary>
        public string ArchiveItemName
        {
            get { return mArchiveItemName; }
            set
            {
                mArchiveItemName = value;
                OnPropertyChanged(nameof(ArchiveItemName));
            }
        }
        /// <summary>
        /// Gets or sets the properties.
        /// </summary> 
        public ObservableCollection<ArchiveItemProperty> ArchiveItemProperties
        {
            get { return mPropertiesCollection; }
            set
            {
                mPropertiesCollection = value;
                OnPropertyChanged(nameof(ArchiveItemProperties));
            }
        }

        private ObservableCollection<ArchiveItemProperty> mPropertiesCollection;

        #endregion
    }
}
