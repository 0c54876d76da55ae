namespace TradingPlatform.BusinessLayer;

/// <summary>Settings whose current values can become the defaults of new objects of their kind.</summary>
public interface ISetAsDefault
{
    void SetAsDefault();
}
