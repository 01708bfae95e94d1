using Core.ViewModel;

namespace Manager.ViewModel
{
	/// <summary>
	/// View model for Property ListBox
	/// </summary>
	public sealed class ArchiveItemProperty : ViewModelBase
	{
		private string searchText;
		private string propertyName;
		private string propertyValue;
		/// <summary>
		/// Stays false unless the four-argument constructor or the setter sets it.
		/// </summary>
		private bool isTeam;

		/// <summary>
		/// Add Archive Item default constructor
		/// </summary>
		public ArchiveItemProperty()
		{
		}

		/// <summary>
		/// Constructor the set the property
		/// </summary>
		/// <param name="propertyName">Set Column Name</param>
		/// <param name="propertyValue">Set Column Value</param>
		/// <param name="searchText">Highlight Set Search Text</param>
		public ArchiveItemProperty(string propertyName, string propertyValue, string searchText)
		{
			// A missing name shows as the literal "{Null}" so the row still has a visible label,
			// while a missing value and search text become empty strings.
			this.propertyName = propertyName ?? "{Null}";
			this.propertyValue = propertyValue ?? string.Empty;
			this.searchText = searchText ?? string.Empty;
		}

		/// <summary>
		/// Constructor the set the property
		/// </summary>
		/// <param name="propertyName">Set Column Name</param>
		/// <param name="propertyValue">Set Column Value</param>
		/// <param name="searchText">Highlight Set Search Text</param>
		/// <param name="isTeam">Indicate is it Team property.</param>
		public ArchiveItemProperty(string propertyName, string propertyValue, string searchText, bool isTeam)
		{
			this.propertyName = propertyName ?? "{Null}";
			this.propertyValue = propertyValue ?? string.Empty;
			this.searchText = searchText ?? string.Empty;
			this.isTeam = isTeam;
		}

		/// <summary>
		/// Gets or sets Property Name
		/// </summary>
		public string PropertyName
		{
			get => this.propertyName;
			set
			{
				// Unlike the constructors, the setter does not replace null, so PropertyName can
				// become null after construction.
				this.propertyName = value;
				// The event name must match the property name exactly or bound views will not
				// refresh.
				RaisePropertyChanged("PropertyName");
			}
		}

		/// <summary>
		/// Gets or sets Property Value
		/// </summary>
		public string PropertyValue
		{
			get => this.propertyValue;
			set
			{
				this.propertyValue = value;
				RaisePropertyChanged("PropertyValue");
			}
		}

		/// <summary>
		/// Gets or sets search text
		/// </summary>
		public string SearchText
		{
			get => this.searchText;
			set
			{
				// Null is stored as given here; only the constructors turn a null search text into
				// an empty string.
				this.searchText = value;
				RaisePropertyChanged("SearchText");
			}
		}

		/// <summary>
		/// Gets or sets whether properties is team property.
		/// </summary>
		public bool IsTeam
		{
			get => this.isTeam;
			set
			{
				this.isTeam = value;
				RaisePropertyChanged("IsTeam");
			}
		}
	}
}
