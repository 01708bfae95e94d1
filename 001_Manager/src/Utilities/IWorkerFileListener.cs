using System.Threading.Tasks;

namespace Manager.Utilities
{
    /// <summary> 
    /// Interface that defines methods to support in listening and task 
    /// delegation functionality for archiving feature. 
    /// </summary>
    public interface IWorkerFileListener
    {
        /// <summary>
        /// The folder to watch and the file name filter used inside it; each create or delete event
        /// passes the full file path.
        /// </summary>
        string ListenerLocation { get; }
        string ListenerFilter { get; }
        Task OnWorkerFileCreatedAsync(string filePath);
        Task OnWorkerFileDeletedAsync(string filePath);
    }
}
