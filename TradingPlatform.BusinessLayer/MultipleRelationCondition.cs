namespace TradingPlatform.BusinessLayer;

/// <summary>How the visibility rules of a multiple relation combine.</summary>
public enum MultipleRelationCondition
{
    And,
    Or,
    // 007's simulation controls' name
    All = And,
    // 007's P&L plate style
    AND = And,
}
