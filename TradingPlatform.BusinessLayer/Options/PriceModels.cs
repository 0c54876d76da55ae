namespace TradingPlatform.BusinessLayer.Options;

/// <summary>The pricing models a panel can pick (PriceModel.CreateModel).</summary>
public enum PriceModels
{
    /// <summary>Black-Scholes-Merton, computed here.</summary>
    BlackScholes,
    /// <summary>Volatility and Greeks as the connection supplies them.</summary>
    ConnectionBased,
    /// <summary>Black-Scholes under the name 067's option providers use.</summary>
    Bs = BlackScholes,
}
