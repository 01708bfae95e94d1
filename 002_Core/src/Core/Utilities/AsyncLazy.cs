using System;
using System.Threading.Tasks;

namespace Core.Utilities
{
    /// <summary>
    /// Lazy task that can be awaited directly; the task starts on first access to the value.
    /// </summary>
    public sealed class AsyncLazy<T> : Lazy<Task<T>>
    {
        public System.Runtime.CompilerServices.TaskAwaiter<T> GetAwaiter() { return Value.GetAwaiter(); }
    }
}
