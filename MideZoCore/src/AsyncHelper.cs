using System;
using System.Threading;
using System.Threading.Tasks;

namespace MideZo.Core
{
    /// <summary>
    /// Activates async command line execution for void and Task&lt;&gt;.
    /// </summary>
    public static class AsyncHelper
    {
        /// <summary>
        /// Shared factory on the default thread-pool scheduler, so delegates run without the
        /// caller's synchronization context.
        /// </summary>
        private static readonly TaskFactory TaskFactory = new TaskFactory(CancellationToken.None,
            TaskCreationOptions.None, TaskContinuationOptions.None, TaskScheduler.Default);

        /// <summary>
        /// Executes a task that returns a generic value synchronously.
        /// </summary>
        /// <typeparam name="TResult">The return value type</typeparam>
        /// <param name="func">The delegate to execute as a task</param>
        public static TResult RunSync<TResult>(Func<Task<TResult>> func)
        {
            // StartNew moves func onto a pool thread, so its awaits do not try to resume on a
            // context the caller is blocking. Unwrap yields the inner task, and GetResult rethrows
            // its first exception directly rather than as an AggregateException.
            return TaskFactory
                .StartNew(() => func())
                .Unwrap<TResult>()
                .ConfigureAwait(false)
                .GetAwaiter()
                .GetResult();
        }

        /// <summary>
        /// Executes a task that has no return value synchronously.
        /// </summary>
        /// <param name="func">The delegate to execute as a task</param>
        public static void RunSync(Func<Task> func)
        {
            // Same as the generic overload, for tasks without a result.
            TaskFactory
                .StartNew(() => func())
                .Unwrap()
                .ConfigureAwait(false)
                .GetAwaiter()
                .GetResult();
        }
    }
}
