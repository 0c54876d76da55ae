/*
 * Keeps one QBoardView per board id and turns board state, price values and bar history into view
 * data, reporting each change through events. CreateViewPanel adds a view only for a new id,
 * ReplacePanel rebuilds one only for a known id, UpdateViewPanelValues refreshes an existing view,
 * and RemoveBoard drops it. Unknown or duplicate ids are ignored without an event. Both refresh
 * paths go through UpdatePanelValues, which scales each bar to percentages of the shared high-low
 * range of the shown bars and copies the current fonts into the view.
 */
using QuoteBoardPanel.Views;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Linq;
using TradingPlatform.BusinessLayer;
using static TradingPlatform.BusinessLayer.loc;

namespace QuoteBoardPanel.Models
{
    internal sealed class QBoardViewer
    {
        private readonly Dictionary<Guid, QBoardView> viewPanels;
        private readonly TerminalHelper th;

        public Font Font { get; set; }
        public Font HeaderFont { get; set; }

        internal event Action<QBoardView> OnBoardAdded;
        internal event Action<Guid> OnBoardRemoved;
        internal event Action<QBoardView, QUpdateViewType> OnBoardUpdated;

        public QBoardViewer(TerminalHelper terminalHelper, Font headerFont, Font font)
        {
            th = terminalHelper;
            Font = font;
            HeaderFont = headerFont;
            viewPanels = new Dictionary<Guid, QBoardView>();
        }

        internal void Localize()
        {
            // OnBoardUpdated is raised once per value item of a view, so a view with no values
            // gets no event.
            foreach (var view in viewPanels.Values)
            {
                view.Head.ViewRange = _(view.Head.Range);
                foreach(var item in view.Values)
                {
                    item.ViewName = _(item.BaseShortName);
                    item.TooltipName = _(item.BaseName);
                    OnBoardUpdated?.Invoke(view, QUpdateViewType.Full);
                }
            }
        }

        internal void UpdateViewPanelValues(Guid id, List<SymbolPrice> values, HistoricalData historicalData)
        {
            if (!viewPanels.TryGetValue(id, out var qbv))
                return;

            UpdatePanelValues(qbv, values, historicalData);
            OnBoardUpdated?.Invoke(qbv, QUpdateViewType.Values);
        }

        internal void ReplacePanel(Guid id, QBoardState state, List<SymbolPrice> values, HistoricalData historicalData)
        {
            if (!viewPanels.ContainsKey(id))
                return;

            // Builds a fresh view, so a changed bar count, style, symbol or colour takes effect,
            // and stores it under the same id.
            var boardView = GetQBoardViewInstance(id, state, values);
            viewPanels[id] = boardView;

            UpdatePanelValues(boardView, values, historicalData);
            OnBoardUpdated?.Invoke(boardView, QUpdateViewType.Full);
        }

        internal void RemoveBoard(Guid id)
        {
            if (!viewPanels.ContainsKey(id))
                return;

            if (viewPanels.Remove(id))
                OnBoardRemoved?.Invoke(id);
        }

        internal void CreateViewPanel(Guid id, QBoardState state, List<SymbolPrice> values)
        {
            if (viewPanels.ContainsKey(id))
                return;

            var qboardView = GetQBoardViewInstance(id, state, values);
            viewPanels.Add(id, qboardView);
            OnBoardAdded?.Invoke(qboardView);
        }

        private void UpdatePanelValues(QBoardView qbv, List<SymbolPrice> values, HistoricalData historicalData)
        {
            // With no history, or with fewer items than bars, nothing is updated, not even the
            // value texts or the fonts.
            if (historicalData == null || (historicalData.Count < qbv.Bars.Length))
                return;

            // Bar i receives the i-th of the last Bars.Length history items, in enumeration order.
            var dataSent = historicalData.TakeLast(qbv.Bars.Length).Select(h => h as HistoryItemBar).ToArray();
            var maxHigh = dataSent.Max(b => b.High);
            var minLow = dataSent.Min(b => b.Low);
            // When every bar has the same high and low this is 0, and the percentages below are 0.
            var fieldHeight = Math.Abs(maxHigh - minLow);

            for (var i = 0; i < qbv.Bars.Length; i++)
            {
                var item = dataSent[i];
                if (item.Open > item.Close)
                    qbv.Bars[i].BodyColorClass = "down";
                else if (item.Open < item.Close)
                    qbv.Bars[i].BodyColorClass = "up";
                else
                    qbv.Bars[i].BodyColorClass = "doji";

                // Both percentages are measured from the top of the field. Example: maxHigh 110
                // and minLow 100 give fieldHeight 10, so a bar with High 108 and Low 102 gets
                // topPercent 20 and heightPercent 60.
                var topPercent = fieldHeight != 0 ? Math.Abs(maxHigh - item.High) * 100 / fieldHeight : 0;
                var heightPercent = fieldHeight != 0 ? Math.Abs(item.High - item.Low) * 100 / fieldHeight : 0;

                CalcParams(item.Open, item.High, item.Low, item.Close, out double bodyTopDeviation, out double bodyHeight);
                
                if (qbv.Bars[i].TypeName == BarItem.Bar.Name)
                {
                    // Body values are percentages of this bar's own high-low range, not of the
                    // field. For the Bar style the left tick marks the open and the right tick the
                    // close. Example: High 108, Low 102, Open 103 and Close 106 give
                    // bodyTopDeviation 33.3 and bodyHeight 50, so leftTopPercent is 83.3 (the
                    // open) and rightTopPercent is 33.3 (the close).
                    qbv.Bars[i].Parameters = new Dictionary<string, double>
                    {
                        { "topPercent", topPercent },
                        { "heightPercent", heightPercent },
                        { "leftTopPercent", item.Open > item.Close ? bodyTopDeviation : bodyTopDeviation + bodyHeight },
                        { "rightTopPercent", item.Open < item.Close ? bodyTopDeviation : bodyTopDeviation + bodyHeight }
                    };
                }
                else if (qbv.Bars[i].TypeName == BarItem.Candle.Name)
                {
                    // When open equals close and heightPercent is not 0, the line height is 160
                    // divided by heightPercent, rounded to one decimal, so heightPercent 40 gives
                    // 4.0. Otherwise bodyHeight is used.
                    qbv.Bars[i].Parameters = new Dictionary<string, double>
                    {
                        { "topPercent", topPercent },
                        { "heightPercent", heightPercent },
                        { "lineTopPercent", bodyTopDeviation },
                        { "lineHeightPercent", item.Open != item.Close || heightPercent == 0 ? bodyHeight : Math.Round(160d / heightPercent, 1) }
                    };
                }
            }

            foreach (var item in values)
            {
                // Requires every value's Id to exist in the view's list, which
                // GetQBoardViewInstance builds from the values given when the view is made; Find
                // returns null otherwise.
                var spv = qbv.Values.Find(x => x.Id == item.Info.Id);
                spv.IsChecked = item.Info.IsChecked;
                spv.Value = item.FormatedValue;
            }

            qbv.Head.Font.Family = HeaderFont.FontFamily.Name;
            // Regular style is written as "normal", and any other style uses its FontStyle name,
            // such as "Bold". Sizes use the invariant culture, so 9.75 becomes "9.75px" in any
            // locale.
            qbv.Head.Font.Weight = HeaderFont.Style == FontStyle.Regular ? "normal" : HeaderFont.Style.ToString();
            qbv.Head.Font.Size = HeaderFont.Size.ToString(CultureInfo.InvariantCulture) + "px";
            qbv.Font.Family = Font.FontFamily.Name;
            qbv.Font.Weight = Font.Style == FontStyle.Regular ? "normal" : Font.Style.ToString();
            qbv.Font.Size = Font.Size.ToString(CultureInfo.InvariantCulture) + "px";
        }

        /// <summary>
        /// Gives the body's top offset and height as percentages of high minus low. When high
        /// equals low it returns 0 and 100.
        /// </summary>
        private void CalcParams(double open, double high, double low, double close, out double topPercent, out double heightPercent)
        {
            var priceRange = Math.Abs(high - low);
            topPercent = 0;
            heightPercent = 100;

            if (priceRange != 0)
            {
                topPercent = Math.Abs(high - (close > open ? close : open)) * 100 / priceRange;
                heightPercent = Math.Abs(close - open) * 100 / priceRange;
            }
        }


        private QBoardView GetQBoardViewInstance(Guid id, QBoardState state, List<SymbolPrice> values)
        {
            return new QBoardView
            {
                Bars = GetBars(state),
                ID = id,
                Head = new HeadInfo(state.Symbol.Name, th.GetConnectionName(state.Symbol), 
                                        state.Range.ShortName, ColorToRGBAForCSS(state.TextColor), _(state.Range.ShortName),
                                        new FontView { Family = HeaderFont.FontFamily.Name, Weight = HeaderFont.Style == FontStyle.Regular ? "normal" : HeaderFont.Style.ToString(), Size = HeaderFont.Size.ToString(CultureInfo.InvariantCulture) + "px" }),
                Values = (from item in values
                          select new SymbolPriceView
                          {
                              Id = item.Info.Id,
                              BaseName = item.Info.FullName,
                              BaseShortName = item.Info.ShortName,
                              ViewName = item.Info.ShortName,
                              TooltipName = item.Info.FullName,
                              Value = item.FormatedValue,
                              IsChecked = item.Info.IsChecked
                          }).ToList(),
                Font = new FontView { Family = Font.FontFamily.Name, Weight = Font.Style == FontStyle.Regular ? "normal" : Font.Style.ToString(), Size = Font.Size.ToString(CultureInfo.InvariantCulture) + "px" }

            };
        }

        private string ColorToRGBAForCSS(Color c)
        {
            // Alpha is mapped from 0–255 to 0–1 with an invariant decimal point, so A 255 gives
            // rgba(r,g,b,1) and A 0 gives a final 0.
            return $"rgba({c.R},{c.G},{c.B},{((double)c.A / 255).ToString(CultureInfo.InvariantCulture)})";
        }

        private BarView[] GetBars(QBoardState state)
        {
            // Every bar gets the state's style; a QuantityOfBars of 0 yields an empty array.
            var result = new BarView[state.QuantityOfBars];
            for (var i = 0; i < result.Length; i++)
                result[i] = new BarView(state.Style);

            return result;
        }
    }
}
