/*
 * Aggregates the volume-analysis data of the bars from leftIndex to rightIndex, inclusive and
 * counted from the start of the history, that pass the session filter. It builds totals, per-price
 * sums and their min/max ranges, all filled once by the constructor. Every contributing bar's data
 * is also merged into one VolumeAnalysisData. When a field is requested, the point-of-control
 * price and the value-area bounds are derived from that merged data. Bars without volume-analysis
 * data are skipped, and HaveAnyData shows whether at least one bar contributed.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.TPO
{
  public class TPOChartItemVolumeInfo
  {
    public double TotalVolume { get; private set; }

    public double TotalDelta { get; private set; }

    public double TotalTrades { get; private set; }

    /// <summary>
    /// Sum of volume at price levels inside the caller's band from vaDown to vaUpper, inclusive at
    /// both ends; it is separate from VAHLevel and VALLevel, which are computed from the merged
    /// data.
    /// </summary>
    public double TotalVolumeVA { get; private set; }

    public MinMax VolumeByBarMinMax { get; private set; }

    public MinMax DeltaByBarMinMax { get; private set; }

    public MinMax TradesByBarMinMax { get; private set; }

    public MinMax VolumeByPriceMinMax { get; private set; }

    public MinMax DeltaByPriceMinMax { get; private set; }

    public MinMax TradesByPriceMinMax { get; private set; }

    /// <summary>
    /// Keyed by exact double price, so prices that differ only by rounding land in separate
    /// entries.
    /// </summary>
    public Dictionary<double, double> TotalVolumeByPrice { get; private set; }

    public Dictionary<double, double> TotalDeltaByPrice { get; private set; }

    public Dictionary<double, double> TotalTradesByPrice { get; private set; }

    public VolumeAnalysisData VolumeAnalysisData { get; private set; }

    /// <summary>
    /// Stays false when no bar in range had non-null volume-analysis data; in that case all totals
    /// stay 0 and the dictionaries stay empty.
    /// </summary>
    internal bool HaveAnyData { get; private set; }

    /// <summary>
    /// POCLevel, VAHLevel and VALLevel stay 0 unless a field is passed and the merged data has
    /// price levels.
    /// </summary>
    public double POCLevel { get; private set; }

    public double VAHLevel { get; private set; }

    public double VALLevel { get; private set; }

    public VolumeAnalysisField POCField { get; private set; }

    public TPOChartItemVolumeInfo(HistoricalData data, int leftIndex, int rightIndex,
      ISessionsContainer sessionsContainer, double vaUpper, double vaDown,
      VolumeAnalysisField? volumeAnalysisField = null, double vaPercent = 0)
    {
      this.VolumeByBarMinMax = new MinMax();
      this.DeltaByBarMinMax = new MinMax();
      this.DeltaByBarMinMax = new MinMax();
      this.TradesByBarMinMax = new MinMax();
      this.VolumeByPriceMinMax = new MinMax();
      this.DeltaByPriceMinMax = new MinMax();
      this.TradesByPriceMinMax = new MinMax();
      this.TotalVolumeByPrice = new Dictionary<double, double>();
      this.TotalDeltaByPrice = new Dictionary<double, double>();
      this.TotalTradesByPrice = new Dictionary<double, double>();
      this.VolumeAnalysisData = new VolumeAnalysisData();
      try
      {
        int firstIndex = leftIndex;
        int lastIndex = rightIndex;
        for (int barIndex = firstIndex; barIndex <= lastIndex; ++barIndex)
        {
          var historyItem = data[barIndex, SeekOriginHistory.Begin];
          // A null container means every bar in range counts.
          if (sessionsContainer == null || sessionsContainer.Contains(historyItem))
          {
            VolumeAnalysisData volumeAnalysisData = historyItem.VolumeAnalysisData;
            if (volumeAnalysisData != null)
            {
              this.HaveAnyData = true;
              this.VolumeByBarMinMax.Min = Math.Min(volumeAnalysisData.Total.Volume, this.VolumeByBarMinMax.Min);
              this.VolumeByBarMinMax.Max = Math.Max(volumeAnalysisData.Total.Volume, this.VolumeByBarMinMax.Max);
              // The delta and trade ranges per bar use absolute values, so Max is the largest
              // magnitude regardless of sign, while TotalDelta keeps the sign.
              this.DeltaByBarMinMax.Min = Math.Min(Math.Abs(volumeAnalysisData.Total.Delta), this.DeltaByBarMinMax.Min);
              this.DeltaByBarMinMax.Max = Math.Max(Math.Abs(volumeAnalysisData.Total.Delta), this.DeltaByBarMinMax.Max);
              this.TradesByBarMinMax.Min = Math.Min((double) Math.Abs(volumeAnalysisData.Total.Trades), this.TradesByBarMinMax.Min);
              this.TradesByBarMinMax.Max = Math.Max((double) Math.Abs(volumeAnalysisData.Total.Trades), this.TradesByBarMinMax.Max);
              this.TotalVolume += volumeAnalysisData.Total.Volume;
              this.TotalDelta += volumeAnalysisData.Total.Delta;
              this.TotalTrades += volumeAnalysisData.Total.Trades;
              // A failure while summing one bar's price levels is logged and can leave that bar
              // partly added; its data is still merged below, and later bars continue.
              try
              {
                foreach (KeyValuePair<double, VolumeAnalysisItem> priceLevel in volumeAnalysisData.PriceLevels)
                {
                  if (!this.TotalVolumeByPrice.ContainsKey(priceLevel.Key))
                    this.TotalVolumeByPrice[priceLevel.Key] = 0.0;
                  this.TotalVolumeByPrice[priceLevel.Key] += priceLevel.Value.Volume;
                  if (!this.TotalDeltaByPrice.ContainsKey(priceLevel.Key))
                    this.TotalDeltaByPrice[priceLevel.Key] = 0.0;
                  this.TotalDeltaByPrice[priceLevel.Key] += priceLevel.Value.Delta;
                  if (!this.TotalTradesByPrice.ContainsKey(priceLevel.Key))
                    this.TotalTradesByPrice[priceLevel.Key] = 0.0;
                  this.TotalTradesByPrice[priceLevel.Key] += priceLevel.Value.Trades;
                  // Checked per bar and level: with levels 100.0 and 100.5 and a band of 100 to
                  // 100.25, only the 100.0 volume is added.
                  if (priceLevel.Key >= vaDown && priceLevel.Key <= vaUpper)
                    this.TotalVolumeVA += priceLevel.Value.Volume;
                }
              }
              catch (Exception ex)
              {
                Core.Instance.Loggers.Log(ex);
              }
              this.VolumeAnalysisData.Combine(volumeAnalysisData);
            }
          }
        }
        // The per-price ranges are computed after all bars are summed, so they describe totals
        // across the range, not single bars.
        foreach (KeyValuePair<double, double> keyValuePair in this.TotalVolumeByPrice)
        {
          this.VolumeByPriceMinMax.Min = Math.Min(keyValuePair.Value, this.VolumeByPriceMinMax.Min);
          this.VolumeByPriceMinMax.Max = Math.Max(keyValuePair.Value, this.VolumeByPriceMinMax.Max);
        }
        foreach (KeyValuePair<double, double> keyValuePair in this.TotalDeltaByPrice)
        {
          this.DeltaByPriceMinMax.Min = Math.Min(Math.Abs(keyValuePair.Value), this.DeltaByPriceMinMax.Min);
          this.DeltaByPriceMinMax.Max = Math.Max(Math.Abs(keyValuePair.Value), this.DeltaByPriceMinMax.Max);
        }
        foreach (KeyValuePair<double, double> keyValuePair in this.TotalTradesByPrice)
        {
          this.TradesByPriceMinMax.Min = Math.Min(Math.Abs(keyValuePair.Value), this.TradesByPriceMinMax.Min);
          this.TradesByPriceMinMax.Max = Math.Max(Math.Abs(keyValuePair.Value), this.TradesByPriceMinMax.Max);
        }
      }
      catch (Exception ex)
      {
        // An error outside the per-bar guard ends the bar loop early; the POC below still uses
        // whatever was merged before the error.
        Core.Instance.Loggers.Log(ex);
      }
      if (!volumeAnalysisField.HasValue || this.VolumeAnalysisData.PriceLevels.Count <= 0)
        return;
      this.POCField = volumeAnalysisField.Value;
      // The sorted item is built from the merged data for the chosen field, and the POC is taken
      // as the price at its MaxItemIndex.
      VolumeAnalysisSortedItem analysisSortedItem = VolumeAnalysisSortedItem.Create(this.VolumeAnalysisData, volumeAnalysisField.Value, true, double.MaxValue, double.MinValue, false, double.NaN);
      this.POCLevel = analysisSortedItem.DataItems[analysisSortedItem.MaxItemIndex].Price;
      // vaPercent is passed to GetVolumeAreaItem, and its top and bottom indices map back to
      // prices in the same DataItems list.
      VolumeAnalysisSortedItem.VolumeAreaItem volumeAreaItem = analysisSortedItem.GetVolumeAreaItem(vaPercent);
      this.VAHLevel = analysisSortedItem.DataItems[volumeAreaItem.TopPriceIndex].Price;
      this.VALLevel = analysisSortedItem.DataItems[volumeAreaItem.BottomPriceIndex].Price;
    }
  }
}
