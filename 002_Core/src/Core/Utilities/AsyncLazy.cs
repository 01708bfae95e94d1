/*
 * Creates its task only on the first read of Value. It starts the factory with
 * Task.Factory.StartNew, unwrapping the inner task when the factory is asynchronous, and lets the
 * object be awaited directly.
 */
using System;
using System.Threading;
using System.Threading.Tasks;

namespace Core.Utilities
{
    public sealed class AsyncLazy<T> : Lazy<Task<T>>
    {
        public AsyncLazy(Func<T> valueFactory, LazyThreadSafetyMode mode) : base(() => Task.Factory.StartNew(valueFactory), mode) { }

        public AsyncLazy(Func<Task<T>> taskFactory, LazyThreadSafetyMode mode) : base(() => Task.Factory.StartNew(taskFactory).Unwrap(), mode) { }

        public System.Runtime.CompilerServices.TaskAwaiter<T> GetAwaiter() { return Value.GetAwaiter(); }
    }
}
