// Chart centre: stand-in for the hidden string holder DisplayPowerTradeInfoContainerPropertyNames the chart files read (its texts are absent):
// each member returns a marker made from its own name; no text is guessed.
internal static class DisplayPowerTradeInfoContainerPropertyNames
{
    public const string ShowBasisRatioPercent = "{DisplayPowerTradeInfoContainerPropertyNames.ShowBasisRatioPercent}";
    public const string ShowBuyVolume = "{DisplayPowerTradeInfoContainerPropertyNames.ShowBuyVolume}";
    public const string ShowDeltaPercent = "{DisplayPowerTradeInfoContainerPropertyNames.ShowDeltaPercent}";
    public const string ShowLevel2RatioPercent = "{DisplayPowerTradeInfoContainerPropertyNames.ShowLevel2RatioPercent}";
    public const string ShowSellVolume = "{DisplayPowerTradeInfoContainerPropertyNames.ShowSellVolume}";
    public const string ShowVolume = "{DisplayPowerTradeInfoContainerPropertyNames.ShowVolume}";
}
