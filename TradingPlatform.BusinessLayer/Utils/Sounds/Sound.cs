namespace TradingPlatform.BusinessLayer.Utils.Sounds;

/// <summary>The program's sounds (files of its sounds folder).</summary>
public static class Sound
{
    /// <summary>The sound an alert plays unless another is chosen (its file name is not in the repository: a marker).</summary>
    public const string DefaultAlert = "{DefaultAlert}";

    // The program's other sounds; their file names are not in the repository either, so each is a marker.
    public const string ConnectionFinished = "{ConnectionFinished}";
    public const string ConnectionLost = "{ConnectionLost}";
    public const string OrderCreatedCancelledReplaced = "{OrderCreatedCancelledReplaced}";
    public const string OrderFilled = "{OrderFilled}";
    public const string OrderRejected = "{OrderRejected}";
    public const string PositionClosed = "{PositionClosed}";
    public const string UpdateAvailable = "{UpdateAvailable}";
    public const string DeltaUpALert = "{DeltaUpALert}"; // the power trades' delta signals
    public const string DeltaDownALert = "{DeltaDownALert}";
    public const string FilterAlert = "{FilterAlert}"; // the power trades' filtered-volume signal

    /// <summary>The file each sound plays unless the user picks another (its name, relative to the sounds folder).</summary>
    public static readonly IReadOnlyDictionary<string, string> Defaults = new Dictionary<string, string>
    {
        [DefaultAlert] = DefaultAlert,
        [ConnectionFinished] = ConnectionFinished,
        [ConnectionLost] = ConnectionLost,
        [OrderCreatedCancelledReplaced] = OrderCreatedCancelledReplaced,
        [OrderFilled] = OrderFilled,
        [OrderRejected] = OrderRejected,
        [PositionClosed] = PositionClosed,
        [UpdateAvailable] = UpdateAvailable,
        [DeltaUpALert] = DeltaUpALert,
        [DeltaDownALert] = DeltaDownALert,
        [FilterAlert] = FilterAlert,
    };
}
