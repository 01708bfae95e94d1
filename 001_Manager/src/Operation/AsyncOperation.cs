using System.Threading.Tasks;
using DockitArchiver.SnapArchiver.Services;
using Manager.ViewModel;

namespace Manager.Operation
{
    /// <summary>
    /// Hands snapshot rows to the size calculator service, which measures each snapshot on disk
    /// in the background.
    /// </summary>
    public sealed class AsyncOperation
    {
        private readonly SnapsizeCalculatorService snapsizeCalculator = new SnapsizeCalculatorService();

        public Task ExecuteAsync(SnapViewModel snap)
        {
            return this.snapsizeCalculator.ExecuteAsync(snap);
        }
    }
}
