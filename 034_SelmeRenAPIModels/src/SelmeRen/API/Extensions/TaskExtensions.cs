/*
 * Blocks on a task and returns its result; GetAwaiter().GetResult() rethrows the task's own
 * exception rather than an AggregateException.
 */
using System.Threading.Tasks;

namespace SelmeRen.API.Extensions
{
    public static class TaskExtensions
    {
        internal static T GetResultWithoutContextCapturing<T>(this Task<T> task)
        {
            return task.ConfigureAwait(false).GetAwaiter().GetResult();
        }
    }
}
