namespace TradingPlatform.BusinessLayer;

/// <summary>The kind of a value shown in a table column or info item, which sets how it is sorted.</summary>
public enum ComparingType
{
    None,
    String,
    Double,
    Integer,
    Long,
    DateTime,
    Bool,
    Int = Integer,
    Null,

    DOUBLE = Double,
    STRING = String,
    DATETIME = DateTime,
    Decimal = 100,
    INTEGER = Integer,
    Numeric = Double,
    @double = Double,
    Boolean = Bool,
    Money = Double,
    Number = Double,
    DateTimeAccurate = 101,
    Price = Double,
    Time = DateTime,
    /// <summary>A value that is not a number, sorted as text.</summary>
    NotNumber = String,
    Text = String,
    /// <summary>A number shown as a percentage.</summary>
    Percentage = Double,
    /// <summary>A point in time shown as a date (044).</summary>
    UnixTime = 102,
    Int64 = Long,
    // the names 046's reports panel maps to its table's sort kinds (a date, a date with time: distinct values, as the
    // panel tells them apart from Time)
    StringType = String,
    Date = 103,
    Datetime = 104,
    // the kinds of account fields the account overview panel tells apart (an amount of money, a count)
    Currency = 105,
    Count = 106,
    // names 035's QUAREVIA vendor uses
    IntType = Integer,
    DoubleType = Double,
    DateTimeType = DateTime,
    INT = Integer,
    Comparable = Double,
    // the watchlist's indicator label kinds: Default is told apart from String there
    Default = 107,
    BigInteger = Long,
    DateAndTime = DateTime,
    // 022's futures symbol info: a large amount (sorted as a number)
    BigNumber = Double,
    // 022's futures account items: a number coloured by its sign (sorted as a number)
    Colorfull = Double,
    // 022's account items: a count (sorted as a whole number)
    Discrete = Integer,
    // names 035's Welteno vendor uses
    CustomDateTime = DateTime,
    // 067's account values: a floating number, told apart from Double there
    Float = 108,
}
