namespace TradingPlatform.BusinessLayer.Utils;

/// <summary>
/// Runs actions again and again at their periods on background tasks, until the repeater is disposed. An action that
/// throws is logged and runs again at its next turn.
/// </summary>
public sealed class ActionRepeater : IDisposable
{
    private readonly CancellationTokenSource cancellation = new();

    /// <summary>Starts calling the action every period (the first call after one period).</summary>
    public void BeginRepeat(Action<CancellationToken> action, TimeSpan period)
    {
        var token = this.cancellation.Token;
        _ = Task.Run(async () =>
        {
            while (!token.IsCancellationRequested)
            {
                try
                {
                    await Task.Delay(period, token).ConfigureAwait(false);
                }
                catch (OperationCanceledException)
                {
                    return;
                }

                try
                {
                    action(token);
                }
                catch (Exception ex) when (!token.IsCancellationRequested)
                {
                    Core.Instance.Loggers.Log(ex);
                }
                catch (Exception)
                {
                    return;
                }
            }
        }, token);
    }

    /// <summary>Stops every repeated action.</summary>
    public void Dispose()
    {
        if (!this.cancellation.IsCancellationRequested)
            this.cancellation.Cancel();
    }
}
