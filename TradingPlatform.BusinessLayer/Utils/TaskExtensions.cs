namespace TradingPlatform.BusinessLayer.Utils;

public static class TaskExtensions
{
    /// <summary>Waits for the task's result without resuming on the caller's synchronization context.</summary>
    public static T GetResultWithoutContextCapturing<T>(this Task<T> task) => task.ConfigureAwait(false).GetAwaiter().GetResult();
}
