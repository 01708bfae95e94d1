using System;
using System.Threading.Tasks;
using System.Threading.Tasks.Dataflow;
using Diagnostics2;

namespace Core.Utilities
{
    /// <summary>
    /// Collects queued items into arrays of a set size and hands each array to the derived worker
    /// with bounded parallelism; failures are logged, not thrown.
    /// </summary>
    public abstract class BatchExecutionService<T>
    {
        /// <summary>
        /// Guid of this service
        /// </summary>
        protected readonly System.Guid serviceGuid = System.Guid.NewGuid();

        /// <summary>
        /// Name of the service
        /// </summary>
        protected readonly string serviceLabel;

        readonly BatchBlock<T> _BufferBlock;
        readonly ActionBlock<T[]> _ExecutionBlock;

        /// <summary>
        /// Worker thread executed on buffering the data
        /// </summary>
        protected abstract Task OnBufferedExecution(T[] data);

        /// <summary>
        /// Initialize the buffer block
        /// </summary>
        protected BatchExecutionService(string ServiceName) : this(ServiceName, Environment.ProcessorCount, Convert.ToInt16(Product.RepoSettings.Threshold.MaxConcurrentFileUploadCount), Core.Settings.ThresholdSettings.MaxDegreeOfParallelism)
        { }

        /// <summary>
        /// Initialize the buffer block
        /// </summary>
        protected BatchExecutionService(string ServiceName, int BatchSize, int BufferedItemsBoundedSize, int DefaultMaxDegreeOfParallelism)
            : this(ServiceName, BatchSize, new ExecutionDataflowBlockOptions() { BoundedCapacity = BufferedItemsBoundedSize, MaxDegreeOfParallelism = DefaultMaxDegreeOfParallelism })
        { }

        /// <summary>
        /// Initialize the buffer block
        /// </summary>
        protected BatchExecutionService(string ServiceName, int BatchSize, ExecutionDataflowBlockOptions executionDataFlowBlockOptions)
        {
            serviceLabel = ServiceName;
            // The batching block accepts at most 50 pending items, so senders wait once it is
            // full.
            _BufferBlock = new BatchBlock<T>(BatchSize, new GroupingDataflowBlockOptions() { BoundedCapacity = 50 });
            _ExecutionBlock = new ActionBlock<T[]>(this.ExecuteBufferedAsync, executionDataFlowBlockOptions);
            // Completion flows from the batching block to the execution block, so completing the
            // first drains and then ends the second.
            _BufferBlock.LinkTo(_ExecutionBlock, new DataflowLinkOptions() { PropagateCompletion = true });
        }

        /// <summary>
        /// Derived services override this to drop an item before it is queued; the default accepts
        /// everything.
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
                    // SendAsync waits for space and returns false if the block refused the item,
                    // such as after completion; that case is logged and the item lost.
                    if (!await _BufferBlock.SendAsync(data))
                        ErrorLogger.GetInstance().WriteError(this.serviceGuid, "BatchExecutionService", "AddAsync", new string[] { "The execution was not buffered for deferred execution", data.ToString() });
                }
            }
            catch (Exception ex)
            {
                // Exceptions are logged and swallowed so one bad item does not stop the caller.
                ErrorLogger.GetInstance().WriteError(this.serviceGuid, "BatchExecutionService", "AddAsync", new string[] { "Unable to add for buffered execution", data.ToString(), ex.Message }); //Ignore the exception and proceed
            }
        }

        /// <summary>
        /// Waits for the completion of all the async actions in the block
        /// </summary>
        public Task WhenAllCompleted()
        {
            // Completing flushes any partial batch smaller than the batch size, and no further
            // items can be queued afterward.
            _BufferBlock.Complete();
            return Task.WhenAll(_BufferBlock.Completion, _ExecutionBlock.Completion);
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

        /// <summary>
        /// Catching here keeps one failed batch from faulting the execution block and stopping all
        /// later batches.
        /// </summary>
        async Task ExecuteBufferedAsync(T[] data)
        {
            try
            {
                await this.OnBufferedExecution(data);
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(this.serviceGuid, "BatchExecutionService", "Execution", new string[] { serviceLabel, ex.Message });
            }
        }
    }
}
