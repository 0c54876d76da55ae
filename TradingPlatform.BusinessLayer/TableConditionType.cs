namespace TradingPlatform.BusinessLayer;

/// <summary>How a table filter or row alert compares a cell (with a value or with another cell).</summary>
public enum TableConditionType
{
    Equal,
    NotEqual,
    Greater,
    GreaterAndEqual,
    Less,
    LessAndEqual,
    Contains,
    NotContains,
    StartsWith,
    NotStartsWith,
    EndsWith,
    NotEndsWith,
    Regex,
    True,
    False,
    Positive,
    Negative,
    Zero,
    PassingThroughValue,
    AscendThroughValue,
    DescendThroughValue,
    Is,

    EqualTo = Equal,
    NotEqualTo = NotEqual,
    GreaterThan = Greater,
    MoreThan = Greater,
    GreaterThanOrEqualTo = GreaterAndEqual,
    MoreEqualThan = GreaterAndEqual,
    LessThan = Less,
    LessThanOrEqualTo = LessAndEqual,
    Contain = Contains,
    IsEqual = Equal, // the watchlist's name
    // the notification center's category filter names (046)
    Equals = Equal,
    NotEquals = NotEqual,
}
