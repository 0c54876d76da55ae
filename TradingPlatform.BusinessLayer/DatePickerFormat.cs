namespace TradingPlatform.BusinessLayer;

/// <summary>What a date-time setting's editor shows.</summary>
public enum DatePickerFormat
{
    Date,
    LongTime,
    ShortTime,
    DateAndTime,
    DateAndTimeSeconds,
    /// <summary>The date alone (the name some panels use for Date).</summary>
    DateOnly = Date,
    /// <summary>A time of day (046's sessions manager: session open and close; the risk rules' time pickers).</summary>
    Time = ShortTime,
    /// <summary>A date and time (the forward curve's expiry date picker).</summary>
    UTC = DateAndTime,
    /// <summary>A date and time with seconds (the VWAP drawing's range pickers).</summary>
    DateTimeLong = DateAndTimeSeconds,
}
