using System.Linq;

namespace Manager.ViewModel
{
    /// <summary>
    /// Bindable state for one item action: a dirty flag, a title and a geometry path used to draw
    /// its icon.
    /// </summary>
    public class ArchiveItemActionStateViewModel : Core.ViewModel.ViewModelBase
    {
        #region Public properties

        /// <summary>
        /// Gets or sets IsDirty.
        /// </summary>
        public bool IsDirty
        {
            get { return mDirtyFlag; }
            // Each setter raises a change notification even when the value is unchanged.
            set { mDirtyFlag = value; OnPropertyChanged(nameof(IsDirty)); }
        }

        /// <summary>
        /// Gets or sets Title.
        /// </summary>
        public string Title
        {
            get { return mTitle; }
            set { mTitle = value; OnPropertyChanged(nameof(Title)); }
        }
        /// <summary>
        /// Gets or sets the geometry path from the library.
        /// </summary>
        public string GeometryPath
        {
            get { return mRibbonGeometry; }
            set { mRibbonGeometry = value; OnPropertyChanged(nameof(GeometryPath)); }
        }

        #endregion

        #region Private members

        private bool mDirtyFlag;
        private string mTitle = string.Empty;
        private string mRibbonGeometry = string.Empty;

        #endregion

        public ArchiveItemActionStateViewModel()
        {
        }
    }
}
