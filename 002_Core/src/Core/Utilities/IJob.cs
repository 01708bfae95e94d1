using System;
using System.Threading.Tasks;

namespace Core.Utilities
{

    /// <summary>
    ///  Interface definition to handle the common functionalities in different job extensions.
    /// </summary>
    public interface IJob : IDisposable
    {
        #region Properties
        /// <summary>
        /// Returns <see langword="true"/> if job can be processed , otherwise returns <see langword="false"/>.
        /// </summary>
        bool CanProceed { get; }

        /// <summary>
        /// Returns <see langword="true"/> if trail/paid license to process jobs.
        /// </summary>
        bool HaveLicensedUnits { get; }
        #endregion

        #region Methods
        /// <summary>
        /// Executes current job as async task.
        /// </summary>
        /// <returns>Returns async task.</returns>
        Task ExecuteAsync();

        /// <summary>
        /// To Cancel current running task.
        /// </summary>
        void Cancel();
        #endregion
    }
}
