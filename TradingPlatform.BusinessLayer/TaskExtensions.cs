namespace TradingPlatform.BusinessLayer;

public static class TaskExtensions
{
    /// <summary>Waits for the task's result without resuming on the caller's synchronization context.</summary>
    public static T GetResultWithoutContextCapturing<T>(this Task<T> task) => task.ConfigureAwait(false).GetAwaiter().GetResult();

    /// <summary>Waits for the task without resuming on the caller's synchronization context (its exception is thrown).</summary>
    public static void GetResultWithoutContextCapturing(this Task task) => task.ConfigureAwait(false).GetAwaiter().GetResult();
}
