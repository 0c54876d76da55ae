namespace TradingPlatform.BusinessLayer.Utils;

/// <summary>An action an <see cref="ActionRepeater"/> repeats, given the repeater's stop token.</summary>
public delegate void ActionRepeaterCallback(CancellationToken token);

public static class ActionRepeaterCallbackExtensions
{
    /// <summary>Repeats the callback as <see cref="ActionRepeater.BeginRepeat(Action{CancellationToken}, TimeSpan)"/> does.</summary>
    public static void BeginRepeat(this ActionRepeater repeater, ActionRepeaterCallback callback, TimeSpan period)
        => repeater.BeginRepeat(new Action<CancellationToken>(callback), period);
}
