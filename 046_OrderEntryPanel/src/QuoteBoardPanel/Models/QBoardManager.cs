/*
 * Keeps the ordered list of quote boards and turns requests and loaded history into board state,
 * reporting each change through events. CreateModel, ReplaceBoard and the remove methods change
 * the list and raise OnBoardAdded, OnBoardUpdated or OnBoardRemoved. SetHistoricalData and
 * RecalculateData store or reuse bars, fill each board's values in ReCalculate and raise
 * OnBoardCalculated. The bar count is one setting for the manager, copied into the state of every
 * board.
 */
namespace QuoteBoardPanel.Models
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;

    internal sealed class QBoardManager
    {
        /// <summary>
        /// Display order follows this list; ReplaceBoard keeps a board at its old index.
        /// </summary>
        private readonly List<QBoard> panels;
        private readonly TerminalSettings ts;

        /// <summary>
        /// Bars shown per board; starts at 3 and only the setter below changes it.
        /// </summary>
        private int quantityOfBars;

        internal event Action<QBoard> OnBoardAdded;

        internal event Action<QBoard> OnBoardRemoved;

        internal event Action<QBoard> OnBoardCalculated;

        internal event Action<QBoard> OnBoardUpdated;

        public int QuantityOfBars
        {
            get
            {
                return this.quantityOfBars;
            }
            set
            {
                // Values outside 1 to 5 are ignored with no update raised. An accepted value is
                // copied into every board's state and each board is reported updated, without
                // recalculation.
                if (value > 0 && value < 6)
                {
                    this.quantityOfBars = value;
                    this.panels.ForEach(p => p.State.QuantityOfBars = this.quantityOfBars);
                    this.UpdateAll();
                }
            }
        }

        public QBoardManager(TerminalSettings terminalService)
        {
            this.panels = new List<QBoard>();
            this.ts = terminalService;
            this.quantityOfBars = 3;
        }

        /// <summary>
        /// An existing Id is not rejected; a duplicate is appended and lookups by Id keep returning
        /// the earlier board.
        /// </summary>
        internal void CreateModel(Request output)
        {
            var panel = this.GetBoardInstance(output);

            this.panels.Add(panel);
            this.OnBoardAdded?.Invoke(panel);
        }

        /// <summary>
        /// Unknown Ids are ignored, so data for a board that was removed or never added is dropped.
        /// The event fires even when ReCalculate returns early for fewer than two bars.
        /// </summary>
        internal void SetHistoricalData(Guid id, HistoricalData hd)
        {
            if (!this.IsExist(id))
            {
                return;
            }

            QBoard panel = this.GetPanel(id);
            panel.StoreHistoricalData(hd);

            this.ReCalculate(panel);

            this.OnBoardCalculated?.Invoke(panel);
        }

        /// <summary>
        /// Rebuilds the board from the request so its values and state follow the edit, then swaps
        /// it into the old board's position; does nothing if no board has the request's Id.
        /// </summary>
        internal void ReplaceBoard(Request output)
        {
            var pnl = panels.Find(q => q.Id == output.ID);

            if (pnl == null)
            {
                return;
            }
            QBoard panel = this.GetBoardInstance(output);


            // History is reused only when symbol and range are unchanged; otherwise the new board
            // has no data and its values stay unset until SetHistoricalData is called for it.
            if (pnl.State.Symbol.Equals(output.Symbol) && pnl.State.Range.CompareTo(output.Range) == 0)
            {
                panel.StoreHistoricalData(pnl.HistoricalData);
                this.ReCalculate(panel);
            }

            int index = this.panels.IndexOf(pnl);
            this.panels[index] = panel;

            this.OnBoardUpdated?.Invoke(panel);
        }

        /// <summary>
        /// The count is fixed first and the head element is removed on each pass, because
        /// RemoveBoard shrinks the list and a forward index would skip boards.
        /// </summary>
        internal void RemoveAll()
        {
            int cnt = panels.Count;

            for (int i = 0; i < cnt; i++)
            {
                var itm = panels[0];
                this.RemoveBoard(itm.Id);
            }
        }

        /// <summary>
        /// Counts all boards whatever their symbols; the plugin title shows this number.
        /// </summary>
        internal int SelectedExchangeCount()
        {
            return panels.Count;
        }

        /// <summary>
        /// Boards with no stored history are skipped and raise no event.
        /// </summary>
        internal void RecalculateData()
        {
            for (int i = 0; i < panels.Count; i++)
            {
                if (panels[i].HistoricalData != null)
                {
                    this.ReCalculate(panels[i]);
                    this.OnBoardCalculated?.Invoke(panels[i]);
                }
            }
        }

        /// <summary>
        /// OnBoardRemoved fires only when a board was actually taken out of the list.
        /// </summary>
        internal void RemoveBoard(Guid id)
        {
            QBoard panel = this.GetPanel(id);
            if (panel == null)
            {
                return;
            }

            if (this.panels.Remove(panel))
            {
                this.OnBoardRemoved?.Invoke(panel);
            }
        }

        internal bool IsExist(Guid id)
        {
            return this.GetPanel(id) != null;
        }

        internal bool IsEmpty()
        {
            return !this.panels.Any();
        }

        internal QBoard GetPanel(Guid id)
        {
            return this.panels.Find(i => i.Id.CompareTo(id) == 0);
        }

        /// <summary>
        /// The symbol is compared with CompareTo and the range with ==, while ReplaceBoard compares
        /// ranges with CompareTo.
        /// </summary>
        internal QBoard GetPanel(Symbol symbol, Models.Range range)
        {
            return this.panels.Find(x => x.State.Symbol.CompareTo(symbol) == 0
                                           && x.State.Range == range);
        }

        internal List<Request> GetAllModels()
        {
            return panels.Select(Request.FromModel).ToList();
        }

        /// <summary>
        /// The state copies style, symbol, range and text color from the request, plus the
        /// manager's current bar count. Only the keys of request.Values are used: each becomes a
        /// SymbolPrice with just its Info set, in enumeration order, and values stay unset until
        /// ReCalculate.
        /// </summary>
        private QBoard GetBoardInstance(Request request)
        {
            var state = new QBoardState()
            {
                Style = request.Style,
                Symbol = request.Symbol,
                Range = request.Range,
                TextColor = request.TextColor,
                QuantityOfBars = this.QuantityOfBars,
            };

            var values = new List<SymbolPrice>();

            foreach (var el in request.Values)
            {
                values.Add(new SymbolPrice{ Info = PriceInfo.GetPriceInfoByValueType(el.Key) });
            }

            return new QBoard
            {
                Id = request.ID,
                State = state,
                Values = values
            };
        }

        /// <summary>
        /// Needs at least two bars because Change compares with the previous close; with fewer, the
        /// values keep their earlier contents. Value types missing from the switch get NaN and an
        /// empty string.
        /// </summary>
        private void ReCalculate(QBoard panel)
        {
            if (panel.HistoricalData == null || panel.HistoricalData.Count < 2)
            {
                return;
            }

            // Index 0 from End is taken as the current bar and index 1 as the previous one.
            var current = panel.HistoricalData[0, SeekOriginHistory.End] as HistoryItemBar;
            var previous = panel.HistoricalData[1, SeekOriginHistory.End] as HistoryItemBar;

            var symbol = panel.HistoricalData.Symbol;

            foreach (var el in panel.Values)
            {
                double data = double.NaN;
                string formatedData = "";

                switch (el.Info.ValueType)
                {
                    case QValueType.High:
                        data = current[PriceType.High];
                        formatedData = panel.HistoricalData.Symbol.FormatPrice(data);
                        break;
                    case QValueType.Low:
                        data = current[PriceType.Low];
                        formatedData = panel.HistoricalData.Symbol.FormatPrice(data);
                        break;
                    case QValueType.Open:
                        data = current[PriceType.Open];
                        formatedData = panel.HistoricalData.Symbol.FormatPrice(data);
                        break;
                    case QValueType.Close:
                        data = current[PriceType.Close];
                        formatedData = panel.HistoricalData.Symbol.FormatPrice(data);
                        break;
                    case QValueType.Volume:
                        // Falls back to the tick count when the bar has no volume, e.g. Volume 0
                        // and Ticks 120 give 120.
                        data = current.Volume == 0 ? current.Ticks : current.Volume;
                        // With abbreviation on, the quantity is formatted using the lot display
                        // flag for this symbol type; otherwise the raw number is printed.
                        if (ts.AbbreviateVolumes)
                        {
                            formatedData = panel.HistoricalData.Symbol.FormatQuantity(
                                data,
                                Application.Instance.NeedDisplayQuantityInLots(panel.HistoricalData.Symbol.SymbolType),
                                ts.AbbreviateVolumes);
                        }
                        else
                        {
                            formatedData = data.ToString();
                        }
                        break;
                    case QValueType.Ask:
                        // Ask, Bid and Last come from the symbol's live quotes, not from the bars.
                        data = panel.HistoricalData.Symbol.Ask;
                        formatedData = panel.HistoricalData.Symbol.FormatPrice(data);
                        break;
                    case QValueType.Change:
                        // Percent change of the last close against the previous close, rounded to
                        // two places; e.g. closes 100 then 105 give (105 - 100) / 100 * 100 = 5,
                        // shown as "5 %".
                        data = Math.Round((current.Close - previous.Close) / previous.Close * 100, 2);
                        formatedData = data.ToString() + " %";
                        break;
                    case QValueType.Bid:
                        data = panel.HistoricalData.Symbol.Bid;
                        formatedData = panel.HistoricalData.Symbol.FormatPrice(data);
                        break;
                    case QValueType.Last:
                        data = panel.HistoricalData.Symbol.Last;
                        formatedData = panel.HistoricalData.Symbol.FormatPrice(data);
                        break;
                    case QValueType.Ticks:
                        data = current[PriceType.Ticks];
                        formatedData = panel.HistoricalData.Symbol.FormatPrice(data);
                        break;
                    case QValueType.DeltaHighLow:
                        // Bar height rounded to the symbol's tick size; e.g. high 101.25 and low
                        // 100.50 give 0.75.
                        data = symbol.RoundPriceToTickSize(current[PriceType.High] - current[PriceType.Low], symbol.TickSize);
                        formatedData = symbol.FormatPrice(data);
                        break;
                    case QValueType.DeltaHighLowTicks:
                        data = symbol.CalculateTicks(current[PriceType.High], current[PriceType.Low]);
                        formatedData = symbol.FormatOffset(data, null);
                        break;
                    case QValueType.DeltaHighLowPercent:
                        // Bar height as a percent of the low; e.g. high 102 and low 100 give 2 *
                        // 100 / 100 = 2.
                        data = Math.Round((current[PriceType.High] - current[PriceType.Low]) * 100 / current[PriceType.Low], 2);
                        formatedData = data.ToString(System.Globalization.CultureInfo.CurrentCulture);
                        break;
                    case QValueType.HighLowRange:
                        // The number is the height, but the text shows both ends, e.g. high 102
                        // and low 100 appear as "102 - 100" in the symbol's price format.
                        data = current[PriceType.High] - current[PriceType.Low];
                        formatedData = symbol.FormatPrice(current[PriceType.High]) + " - " + symbol.FormatPrice(current[PriceType.Low]);
                        break;
                    case QValueType.OpenInterest:
                        data = current[PriceType.OpenInterest];
                        formatedData = symbol.FormatQuantity(data);
                        break;
                    case QValueType.FundingRates:
                        data = current[PriceType.FundingRates];
                        formatedData = symbol.FormatPrice(data);
                        break;
                    case QValueType.QuoteAssetVolume:
                        data = current[PriceType.QuoteAssetVolume];
                        formatedData = symbol.FormatPrice(data);
                        break;
                }

                el.Value = data;
                el.FormatedValue = formatedData;
            }
        }

        /// <summary>
        /// Only raises OnBoardUpdated for every board; nothing is recalculated.
        /// </summary>
        private void UpdateAll()
        {
            this.panels.ForEach(p => this.OnBoardUpdated?.Invoke(p));
        }
    }
}
