/*
 * Works out each snap's size on disk in the background through the buffered execution base class.
 * Locked view models are refused at buffering time. Each accepted one shows a progress bar while
 * its snap's size is awaited, then stores the result in SizeOnDisk.
 */
using Core.Utilities;
using DockitArchiver.SnapArchiver;
using Manager.ViewModel;
using System;
using System.Threading.Tasks;

namespace DockitArchiver.SnapArchiver.Services
{
    internal sealed class SnapsizeCalculatorService : BufferedExecutionService<SnapViewModel>
    {
        /// <summary>
        /// Passes a name, two fixed values and the machine's processor count to the base buffered
        /// executor.
        /// </summary>
        internal SnapsizeCalculatorService() : base("SnapSizeCalculatorService", 100, Environment.ProcessorCount, 32)
        {
        }

        protected override bool ValidateBuffering(SnapViewModel data)
        {
            if (data.IsLocked)
            {
                return false;
            }
            return true;
        }

        protected override async Task OnBufferedExecution(SnapViewModel viewModel)
        {
            viewModel.ShowProgressBar = true;

            viewModel.SizeOnDisk = await viewModel.Snap.SnapSize;

            viewModel.ShowProgressBar = false;

        }
    }
}
