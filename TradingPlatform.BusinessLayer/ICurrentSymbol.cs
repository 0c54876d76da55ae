namespace TradingPlatform.BusinessLayer;

/// <summary>An object that works with one symbol at a time.</summary>
public interface ICurrentSymbol
{
    Symbol CurrentSymbol { get; set; }
}
