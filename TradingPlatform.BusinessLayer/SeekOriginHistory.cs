namespace TradingPlatform.BusinessLayer;

/// <summary>Where an index into a history counts from: Begin is the oldest item, End the newest.</summary>
public enum SeekOriginHistory
{
    Begin,
    End,
}
