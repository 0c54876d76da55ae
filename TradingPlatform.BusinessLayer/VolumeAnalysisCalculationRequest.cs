namespace TradingPlatform.BusinessLayer;

/// <summary>A volume analysis of one range of a symbol's trades [From, To] (UTC), with the calculation's settings.</summary>
public class VolumeAnalysisCalculationRequest : VolumeAnalysisCalculationParameters
{
    public Symbol Symbol { get; set; }
    public DateTime From { get; set; }
    public DateTime To { get; set; }
}
