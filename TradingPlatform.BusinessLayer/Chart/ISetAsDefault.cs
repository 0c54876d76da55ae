namespace TradingPlatform.BusinessLayer.Chart;

/// <summary>A chart object whose current settings can become the defaults of new objects of its kind.</summary>
public interface ISetAsDefault
{
    void SetAsDefault();
}
