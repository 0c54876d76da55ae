namespace TradingPlatform.BusinessLayer;

/// <summary>How a table column colours its cells.</summary>
public enum ColouringModes
{
    NoColouring,
    Constantly,
    Dynamically,
    HighLowCells,
    SignCells,
    Text,
    NumericalValue,
    Positive,
}
