/*
 * Collects the name, description and tags for a new archive repository and creates it. Every
 * change to Name runs ValidateProperty, which fills Errors and switches CreateButtonIsEnabled.
 * CreateRepo then builds ArchiveSettings from the fields and calls ArchiveRepository.CreateRepo. A
 * failed result is shown as a notification, and an exception is logged. Name must be set before
 * CreateRepo is called; otherwise TrimEnd throws, the exception is logged, and null is returned.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using Core.Archive;
using Core.Archive.Models;
using Core.ViewModel;
using Manager.Utilities;

namespace Manager.ViewModel
{
    /// <summary>
    ///     View model for the new Repository page
    /// </summary>
    public class NewRepositoryPageViewModel : ViewModelBase
    {
        private string description;
        private string name;
        private string tags;
        /// <summary>
        /// Starts true, so the button is enabled before any name is typed; only ValidateProperty
        /// clears it.
        /// </summary>
        private bool create_button_is_enabled = true;

        public NewRepositoryPageViewModel()
        {
        }

        /// <summary>
        /// Gets or sets the name.
        /// </summary>
        /// <value>The name.</value>
        public string Name
        {
            get => name;
            set
            {
                name = value;
                OnPropertyChanged();

                // CallerMemberName makes the errors key "Name", since the call comes from this
                // setter.
                ValidateProperty();
            }
        }

        /// <summary>
        /// Gets or sets the description.
        /// </summary>
        /// <value>The description.</value>
        public string Description
        {
            get => description;
            set
            {
                description = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Gets or sets the tags.
        /// </summary>
        /// <value>The tags.</value>
        public string Tags
        {
            get => tags;
            set
            {
                tags = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether [create button is enabled].
        /// </summary>
        /// <value><c>true</c> if [create button is enabled]; otherwise, <c>false</c>.</value>
        public bool CreateButtonIsEnabled
        {
            get => create_button_is_enabled;
            set
            {
                create_button_is_enabled = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Creates the repo.
        /// </summary>
        /// <returns>ArchiveRepository.</returns>
        public ArchiveRepository CreateRepo()
        {
            try
            {
                // Tags split on semicolons: "a;b" gives two entries and "" gives one empty entry.
                // A null tags string leaves Tags null. Only the end of the name is trimmed: "Docs
                // " becomes "Docs" and leading spaces stay.
                var settings = new ArchiveSettings
                {
                    Name = name.TrimEnd(),
                    Description = Description,
                    Tags = tags?.Split(';').ToList()
                };

                // The field is trimmed directly, so neither change notification nor validation
                // runs for this change.
                name = name.TrimEnd();
                var repo = new ArchiveRepository(name);

                var result = repo.CreateRepo(settings);
                // A failed status does not throw; the notification shows Remarks and the
                // repository object is still returned.
                if (!result.IsSuccessStatusCode) NotificationBoxHelper.OpenNotification(result.Remarks);

                return repo;
            }
            catch (Exception ex)
            {
                // Logged with an empty Guid; the method then falls through to return null.
                ErrorLogger.GetLogger().WriteError(Guid.Empty, nameof(NewRepositoryPageViewModel), nameof(CreateRepo),
                    name ?? "Name was not set properly", ex.Message);
            }

            return null;
        }

        /// <summary>
        /// Validates the property.
        /// </summary>
        /// <param name="propertyName">Name of the property.</param>
        private void ValidateProperty([CallerMemberName] string propertyName = null)
        {
            // Enabled is reset first, then the first failing check (empty, whitespace only,
            // existing name) replaces the error list and disables it.
            CreateButtonIsEnabled = true;
            if (string.IsNullOrEmpty(name))
            {
                Errors[propertyName] = new List<string> { "Name is required!" };
                CreateButtonIsEnabled = false;
            }
            else if (string.IsNullOrWhiteSpace(name))
            {
                Errors[propertyName] = new List<string> { "Whitespace is not valid" };
                CreateButtonIsEnabled = false;
            }
            else if (new ArchiveRepository(name).Exists())
            {
                Errors[propertyName] = new List<string> { "Name already exists!" };
                CreateButtonIsEnabled = false;
            }
            else if (Errors.ContainsKey(propertyName))
            {
                // A valid name clears earlier errors for this property.
                Errors.Remove(propertyName);
            }

            // ErrorsChanged is raised on every call, even when nothing changed.
            OnErrorsChanged(propertyName);
        }
    }
}
