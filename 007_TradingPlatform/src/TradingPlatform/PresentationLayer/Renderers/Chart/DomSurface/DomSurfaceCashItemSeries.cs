/*
 * Maps each historical data item of the cash item to an index equal to its own position, so after
 * recalculation the index list reads 0, 1, 2 and so on up to the item count minus one.
 * RecalculateIndices either rebuilds that list or appends its missing tail, then sets the time
 * borders from the first and last items and one data block. Setting FullRecalculateIndices makes
 * the next call rebuild, and that call clears the flag again.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
namespace TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface
{
    public class DomSurfaceCashItemSeries: ChartCashItemSeries
    {
        private bool fullRecalculateIndices;
        public bool FullRecalculateIndices
        {
            get
            {
                return fullRecalculateIndices;
            }
            set
            {
                fullRecalculateIndices = value;
            }
        }
        protected override bool FastTimeConverting => true;
        public DomSurfaceCashItemSeries(Chart chart, CashItem newCashItem, DateTime from, DateTime to, ChartCashItemSeriesSettings settings, ChartHistoryRangeMode customRange, bool loadVolumeData = true, object token = null, bool forceReload = false) : base(chart, newCashItem, from, to, settings, customRange)
        {
            UseRecalcIndicesSmart = false;
        }
        public override void RecalculateIndices()
        {
            try
            {
                int count = cashItem.historicalData.Count;
                // With no data, the indices, borders and blocks keep their previous values and the
                // flag stays set.
                if (count == 0)
                {
                    return;
                }
                // A list longer than the data cannot be trimmed by appending, so it is rebuilt: 5
                // indices over 3 items become 0, 1, 2.
                if (FullRecalculateIndices || FIndexList.Count > count)
                {
                    int[] array = new int[count];
                    for (int i = 0; i < count; i++)
                    {
                        array[i] = i;
                    }
                    FIndexList = new List<int>(array);
                }
                else
                {
                    // Only the missing positions are added: 3 indices over 5 items gain 3 and 4.
                    if (FIndexList.Count < count)
                    {
                        for (int j = FIndexList.Count; j < count; j++)
                        {
                            FIndexList.Add(j);
                        }
                    }
                }
                if (ZeroTimes == null || ZeroTimes.Count == 0)
                {
                    ZeroTimes = new List<long> { 0L };
                }
                // Borders run from the left tick of the first item to the right tick of the last
                // item.
                LeftRelativeBorder = cashItem.historicalData[0, SeekOriginHistory.Begin].TicksLeft;
                RightRelativeBorder = cashItem.historicalData[0, SeekOriginHistory.End].TicksRight;
                ChartCashItemSeriesDataBlock chartCashItemSeriesDataBlock = new ChartCashItemSeriesDataBlock(0, LeftRelativeBorder);
                // Any earlier blocks are replaced by one block starting at index 0 at the left
                // border.
                dataBlocks = new List<ChartCashItemSeriesDataBlock> { chartCashItemSeriesDataBlock };
                FullRecalculateIndices = false;
            }
            catch
            {
            }
        }
    }
}
