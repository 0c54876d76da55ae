namespace TradingPlatform.BusinessLayer;

/// <summary>What a date-time setting's editor shows.</summary>
public enum DatePickerFormat
{
    Date,
    LongTime,
    ShortTime,
    DateAndTime,
    DateAndTimeSeconds,
}
