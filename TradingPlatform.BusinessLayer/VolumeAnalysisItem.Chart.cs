namespace TradingPlatform.BusinessLayer;

public partial class VolumeAnalysisItem
{
    /// <summary>
    /// The figure of this item (bar or price level) named by the field. Buys are the ask-side (aggressive buy) trades,
    /// sells the bid-side ones. Figures the item does not hold (prices of the largest trade, open interest, running
    /// values over several bars) are NaN.
    /// </summary>
    public double GetValue(VolumeAnalysisField field)
    {
        double delta = this.BuyVolume - this.SellVolume;
        switch (field)
        {
            case VolumeAnalysisField.Volume:
            case VolumeAnalysisField.VolumeBusiness:
            case VolumeAnalysisField.VolumeNegativeAndPositive:
                return this.Volume;
            case VolumeAnalysisField.BuyVolume:
            case VolumeAnalysisField.Buy:
            case VolumeAnalysisField.VolumeBuy:
            case VolumeAnalysisField.Ask:
            case VolumeAnalysisField.AskVolume:
            case VolumeAnalysisField.VolumePositive:
                return this.BuyVolume;
            case VolumeAnalysisField.SellVolume:
            case VolumeAnalysisField.Sell:
            case VolumeAnalysisField.Bid:
            case VolumeAnalysisField.BidVolume:
            case VolumeAnalysisField.VolumeNegative:
                return this.SellVolume;
            case VolumeAnalysisField.Trades:
            case VolumeAnalysisField.TradesBusiness:
            case VolumeAnalysisField.AskPlusBidTrade:
                return this.Trades;
            case VolumeAnalysisField.BuyTrades:
            case VolumeAnalysisField.TradesBuy:
            case VolumeAnalysisField.AskTrade:
                return this.BuyTrades;
            case VolumeAnalysisField.SellTrades:
            case VolumeAnalysisField.BidTrade:
                return this.SellTrades;
            case VolumeAnalysisField.Delta:
            case VolumeAnalysisField.VolumeDelta:
            case VolumeAnalysisField.DeltaAskBid:
            case VolumeAnalysisField.Delta_bid_ask:
                return delta;
            case VolumeAnalysisField.DeltaPercent:
                return Percent(delta, this.Volume);
            case VolumeAnalysisField.BuyVolumePercent:
            case VolumeAnalysisField.BuyPercent:
                return Percent(this.BuyVolume, this.Volume);
            case VolumeAnalysisField.SellVolumePercent:
                return Percent(this.SellVolume, this.Volume);
            case VolumeAnalysisField.AverageSize:
                return Ratio(this.Volume, this.Trades);
            case VolumeAnalysisField.AverageBuySize:
                return Ratio(this.BuyVolume, this.BuyTrades);
            case VolumeAnalysisField.AverageSellSize:
                return Ratio(this.SellVolume, this.SellTrades);
            case VolumeAnalysisField.DeltaAvg:
                return Ratio(delta, this.Trades);
            case VolumeAnalysisField.TradesDelta:
                return this.BuyTrades - this.SellTrades;
            case VolumeAnalysisField.TradesDeltaPercent:
                return Percent(this.BuyTrades - this.SellTrades, this.Trades);
            case VolumeAnalysisField.MaxOneTradeVolume:
                return this.MaxOneTradeVolume;
            case VolumeAnalysisField.MinDelta:
                return this.MinDelta;
            case VolumeAnalysisField.MaxDelta:
                return this.MaxDelta;
            case VolumeAnalysisField.DeltaRange:
                return this.MaxDelta - this.MinDelta;
            case VolumeAnalysisField.Ratio:
                return Ratio(this.BuyVolume, this.SellVolume);
            default:
                return double.NaN;
        }
    }

    private static double Ratio(double a, double b) => b == 0 ? 0 : a / b;

    private static double Percent(double a, double b) => b == 0 ? 0 : a * 100.0 / b;
}
