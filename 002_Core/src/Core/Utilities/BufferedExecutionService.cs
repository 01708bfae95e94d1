/*
 * Queues items in a bounded BufferBlock that feeds an ActionBlock, which calls the subclass's
 * OnBufferedExecution for each item with limited parallelism. ExecuteAsync filters items through
 * ValidateBuffering and waits for buffer space, so callers slow down when both blocks are full.
 * Failures while queueing, processing or completing are caught and written to ErrorLogger rather
 * than passed to the caller. Call WhenAllCompleted once all items have been sent; the completed
 * buffer declines later items, and those refusals are logged.
 */
using System;
using System.Threading.Tasks;
using System.Threading.Tasks.Dataflow;
using Diagnostics2;

namespace Core.Utilities
{
    public abstract class BufferedExecutionService<T>
    {
        /// <summary>
        /// Guid of this service
        /// </summary>
        protected readonly System.Guid serviceGuid = System.Guid.NewGuid();

        /// <summary>
        /// Name of the service
        /// </summary>
        protected readonly string serviceLabel;

        /// <summary>
        /// Holds accepted items until the execution block can take them. Example with the
        /// one-argument constructor on 8 processors, an upload count of 4 and parallelism 2: about
        /// 8 items wait here plus 4 in the execution block (2 of them running) before SendAsync
        /// starts waiting.
        /// </summary>
        readonly BufferBlock<T> _BufferBlock;
        /// <summary>
        /// Runs ExecuteBufferedAsync per item; its BoundedCapacity counts both waiting and running
        /// items, while MaxDegreeOfParallelism caps only the running ones.
        /// </summary>
        readonly ActionBlock<T> _ExecutionBlock;

        /// <summary>
        /// Worker thread executed on buffering the data
        /// </summary>
        protected abstract Task OnBufferedExecution(T data);

        /// <summary>
        /// Initialize the buffer block
        /// </summary>
        protected BufferedExecutionService(string ServiceName) : this(ServiceName, Environment.ProcessorCount, Convert.ToInt16(Product.RepoSettings.Threshold.MaxConcurrentFileUploadCount), Core.Settings.ThresholdSettings.MaxDegreeOfParallelism)
        { }

        /// <summary>
        /// Initialize the buffer block
        /// </summary>
        protected BufferedExecutionService(string ServiceName, int BufferBoundedSize, int BufferedItemsBoundedSize, int DefaultMaxDegreeOfParallelism)
            : this(ServiceName, new DataflowBlockOptions() { BoundedCapacity = BufferBoundedSize }, new ExecutionDataflowBlockOptions() { BoundedCapacity = BufferedItemsBoundedSize, MaxDegreeOfParallelism = DefaultMaxDegreeOfParallelism })
        { }

        /// <summary>
        /// Initialize the buffer block
        /// </summary>
        protected BufferedExecutionService(string ServiceName, DataflowBlockOptions bufferDataflowBlockOptions, ExecutionDataflowBlockOptions executionDataFlowBlockOptions)
        {
            serviceLabel = ServiceName;
            _BufferBlock = new BufferBlock<T>(bufferDataflowBlockOptions);
            _ExecutionBlock = new ActionBlock<T>(this.ExecuteBufferedAsync, executionDataFlowBlockOptions);
            // PropagateCompletion makes the execution block complete once the completed buffer has
            // drained, which WhenAllCompleted relies on.
            _BufferBlock.LinkTo(_ExecutionBlock, new DataflowLinkOptions() { PropagateCompletion = true });
        }

        /// <summary>
        /// Override to filter items; an item that returns false is dropped silently, with no log
        /// entry.
        /// </summary>
        protected virtual bool ValidateBuffering(T data)
        {
            return true;
        }

        /// <summary>
        /// Buffers the data for deferred execution
        /// </summary>
        public async Task ExecuteAsync(T data)
        {
            try
            {
                if (ValidateBuffering(data))
                {
                    // SendAsync waits while the bounded blocks are full and returns false when the
                    // buffer declines the item, for example after Complete has been called.
                    if (!await _BufferBlock.SendAsync(data))
                        ErrorLogger.GetInstance().WriteError(this.serviceGuid, "BufferedExecutionService", "AddAsync", new string[] { "The execution was not buffered for deferred execution", data.ToString() });
                }
            }
            catch (Exception ex)
            {
                // Logged and swallowed, so the task returned to the caller still completes
                // normally.
                ErrorLogger.GetInstance().WriteError(this.serviceGuid, "BufferedExecutionService", "AddAsync", new string[] { "Unable to add for buffered execution", data.ToString(), ex.Message });
            }
        }

        /// <summary>
        /// Waits for the completion of all the async actions in the block
        /// </summary>
        public async Task WhenAllCompleted()
        {
            try
            {
                // Complete must come first: the buffer stops accepting items and, after draining,
                // passes completion on to the execution block.
                _BufferBlock.Complete();
                // Finishes only after every accepted item has gone through ExecuteBufferedAsync.
                await Task.WhenAll(_BufferBlock.Completion, _ExecutionBlock.Completion);
            }
            catch (Exception ex)
            {
                // A faulted block surfaces here; the fault is logged instead of being rethrown.
                ErrorLogger.GetInstance().WriteError(this.serviceGuid, "BufferedExecutionService", "WhenAllCompleted", new string[] { serviceLabel, ex.Message });
            }
        }

        /// <summary>
        /// Name of the service
        /// </summary>
        public string ServiceName
        {
            get { return this.serviceLabel; }
        }

        /// <summary>
        /// Guid of this service
        /// </summary>
        public System.Guid ServiceID
        {
            get { return this.serviceGuid; }
        }

        async Task ExecuteBufferedAsync(T data)
        {
            try
            {
                // An unhandled exception in an ActionBlock delegate would fault the block and stop
                // all later items. Catching it here lets processing continue with the next item.
                await this.OnBufferedExecution(data);
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(this.serviceGuid, "BufferedExecutionService", "Execution", new string[] { serviceLabel, ex.Message });
            }
        }
    }
}
