/*
 * Draws recent trades as circles at their price level along the right edge of the chart, green or
 * red by aggressor side. Symbol_NewLast filters each incoming trade by size and either merges it
 * into the newest stored trade or inserts a new one at index 0. CircleCalculation then re-sizes
 * every circle and drops the oldest ones once they no longer fit the window. OnPaintChart lays the
 * list out right to left from the newest. CalcCircleDiameter sizes each circle from the text width
 * that FormatTradeSize produces, so a circle is as wide as its label.
 */
using System;
using System.Collections.Generic;
using System.Collections.Concurrent;
using System.Drawing;
using System.Drawing.Text;
using System.Linq;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;


namespace VolumeIndicators
{
    public class IndicatorTradeFlow : Indicator
    {
        #region Params

        /// <summary>
        /// Floor for every circle diameter, also used as the size of unlabeled circles.
        /// </summary>
        private int minDiameter = 8;
        /// <summary>
        /// Cap on circle diameter; a value of zero or less turns the cap off.
        /// </summary>
        private int maxDiameter = 60;
        /// <summary>
        /// Trades at or above this size get a text label, and their diameter is taken from the
        /// label's width.
        /// </summary>
        private double displayedSize = 1;
        private bool aggregate;
        /// <summary>
        /// Trades smaller than this are ignored entirely; the default of zero keeps all of them.
        /// </summary>
        private double filterSize;
        /// <summary>
        /// Percentage of the window width that the painted row of circles may occupy.
        /// </summary>
        private int width = 30;
        private int fontSize = 10;
        private int borderWith = 1;
        /// <summary>
        /// Length in milliseconds of the time bucket that aggregation uses.
        /// </summary>
        private int aggregationTime = 1;
        private int rightOffset;
        private int circleDistance = 1;
        private Color sellColor = Color.Red;
        private Color sellBorderColor = Color.IndianRed;
        private Color buyColor = Color.Green;
        private Color buyBorderColor = Color.DarkOliveGreen;
        private Color fontColor = Color.White;

        private SolidBrush sellBrush;
        private SolidBrush buyBrush;
        private Pen sellBorderPen;
        private Pen buyBorderPen;
        private SolidBrush fontBrush;
        private Font font;
        /// <summary>
        /// Newest trade first at index 0; the oldest is at the end, where CircleCalculation removes
        /// entries.
        /// </summary>
        private List<TradeData> trades = new List<TradeData>();
        /// <summary>
        /// Sum of the stored circle diameters, rebuilt by CircleCalculation.
        /// </summary>
        private float totalTradesSize;

        #endregion

        private StringFormat format = new(StringFormatFlags.NoWrap);

        public IndicatorTradeFlow()
            : base()
        {
            Name = "Trades Flow";
            OnBackGround = true;
        }

        protected override void OnInit()
        {
            Symbol.NewLast += Symbol_NewLast;

            // Brushes, pens and font are built here from the current field values; the Settings
            // setter only stores those values.
            sellBrush = new SolidBrush(sellColor);
            buyBrush = new SolidBrush(buyColor);
            fontBrush = new SolidBrush(fontColor);
            sellBorderPen = new Pen(sellBorderColor, borderWith);
            buyBorderPen = new Pen(buyBorderColor, borderWith);
            font = new Font("Arial", fontSize);
            format.Alignment = StringAlignment.Center;
            format.LineAlignment = StringAlignment.Center;

            // Runs CircleCalculation once on a separate thread.
            Thread th = new Thread(CircleCalculation);
            if (th.ThreadState != ThreadState.Running)
                th.Start();
            totalTradesSize = 0;
        }

        /// <summary>
        /// Handles each new last trade from the symbol, subscribed in OnInit and removed in
        /// OnClear.
        /// </summary>
        private void Symbol_NewLast(Symbol symbol, Last last)
        {
            double lastSize = last.Size;
            if (lastSize >= filterSize)
            {
                bool aggregated = false;
                var price = last.Price;
                var flag = last.AggressorFlag;
                var time = last.Time;

                if (aggregate && trades.Count > 0)
                {
                    // Integer division of tick counts gives a bucket index. With 100 ms (1,000,000
                    // ticks), trades at .050 and .090 share a bucket, while .090 and .110 do not.
                    // Only the newest stored trade is compared.
                    TimeSpan timeThreshold = new TimeSpan(0, 0, 0, 0, aggregationTime);
                    if ((time.Ticks / timeThreshold.Ticks == trades[0].time.Ticks / timeThreshold.Ticks) &&
                        flag == trades[0].flag &&
                        price == trades[0].price)
                    {
                        trades[0].size += lastSize;
                        // A merged trade only has its own diameter recomputed; CircleCalculation
                        // is not run on this path.
                        trades[0].circleDiameter = CalcCircleDiameter(trades[0].size);
                        aggregated = true;

                    }
                }

                if (!aggregated)
                {

                    var tradeData = new TradeData(
                        flag,
                        lastSize,
                        price,
                        CalcCircleDiameter(lastSize),
                        time);
                    // Inserting at the front keeps the newest-first order that painting and
                    // trimming rely on.
                    trades.Insert(0, tradeData);
                    CircleCalculation();

                }

            }
        }

        public override void OnPaintChart(PaintChartEventArgs args)
        {
            if (trades.Count == 0)
                return;
            var gr = args.Graphics;
            gr.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias;
            gr.SetClip(args.Rectangle);

            float offset = 0;
            // Circles are placed leftward from the window's right edge, less rightOffset. Each
            // step moves left by the diameter plus the gap.
            float tempRight = CurrentChart.MainWindow.ClientRectangle.Width - rightOffset;

            for (int i = 0; i < trades.Count - 1; i++)
            {
                float d = trades[i].circleDiameter;
                tempRight -= d + circleDistance;
                offset += d + circleDistance;

                // Stops once the accumulated width passes the allowed share plus the current
                // diameter. For example, a window of 1000 px at 30% with d = 20 stops when offset
                // reaches 320.
                if (offset >= CurrentChart.MainWindow.ClientRectangle.Width * width / 100 + d)
                {
                    break;
                }

                double tradeInfo = trades[i].size;
                // Centers the circle vertically on the trade's price.
                float y = (float)CurrentChart.MainWindow.CoordinatesConverter.GetChartY(trades[i].price) - d / 2;

                var board = new RectangleF(tempRight, y, d, d);
                gr.FillEllipse(trades[i].flag == AggressorFlag.Buy ? buyBrush : sellBrush, board);
                gr.DrawEllipse(trades[i].flag == AggressorFlag.Buy ? buyBorderPen : sellBorderPen, board);

                // Uses the same threshold as CalcCircleDiameter, so only circles sized to their
                // text get text.
                if (tradeInfo >= displayedSize)
                {
                    var formattedSize = FormatTradeSize(tradeInfo);
                    gr.DrawString(formattedSize, font, fontBrush, board, format);
                }
            }
            gr.ResetClip();
        }

        protected override void OnClear()
        {
            Symbol.NewLast -= Symbol_NewLast;
        }

        /// <summary>
        /// Whole sizes print with N0. Otherwise the decimal count comes from the symbol's tick
        /// size, with trailing zeros trimmed. With no usable tick size it falls back by magnitude,
        /// e.g. 12.345 becomes "12.3".
        /// </summary>
        private string FormatTradeSize(double size)
        {
            // Tolerance absorbs floating-point noise, so 5.0000000001 prints as "5".
            if (Math.Abs(size - Math.Round(size)) < 1e-9)
            {
                double rounded = Math.Round(size);
                return rounded.ToString("N0");
            }

            var decimals = GetDecimalsFromStep(Symbol?.TickSize ?? 0);
            if (decimals.HasValue)
            {
                int d = decimals.Value;
                // Example: size 2.5 with tick 0.01 gives d = 2, "2.50", then "2.5" after trimming.
                string formatted = Math.Round(size, d, MidpointRounding.AwayFromZero).ToString("N" + d);
                return TrimTrailingZeros(formatted);
            }

            if (size >= 100) return size.ToString("N0");
            if (size >= 10) return size.ToString("N1");
            return size.ToString("N2");
        }

        /// <summary>
        /// Multiplies the step by ten until it is integral, counting the steps. For example, 0.25
        /// gives 2.5, then 25, which returns 2, and a step of 1 returns 0. It stops at 10 decimals
        /// and returns null for a non-positive, NaN or infinite step.
        /// </summary>
        private static int? GetDecimalsFromStep(double step)
        {
            if (step <= 0 || double.IsNaN(step) || double.IsInfinity(step))
                return null;
            step = Math.Abs(step);
            int d = 0;
            while (Math.Abs(step - Math.Round(step)) > 1e-12 && d < 10)
            {
                step *= 10;
                d++;
            }
            return d;
        }

        /// <summary>
        /// Trims zeros only when the current culture's decimal separator is present, so "120" stays
        /// intact. "3.10" becomes "3.1", and "4.00" becomes "4." and then "4".
        /// </summary>
        private static string TrimTrailingZeros(string s)
        {
            string decimalSep = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator;
            if (s.Contains(decimalSep))
            {
                s = s.TrimEnd('0');
                if (s.EndsWith(decimalSep))
                    s = s.Substring(0, s.Length - decimalSep.Length);
            }
            return s;
        }

        /// <summary>
        /// Labeled circles are the measured text width plus 18 px of padding, e.g. 22 px of text
        /// gives 40. Unlabeled ones use minDiameter. The cap applies first and the floor last, so
        /// minDiameter wins if it exceeds maxDiameter.
        /// </summary>
        private float CalcCircleDiameter(double size)
        {
            float diameter = size >= displayedSize
                ? 18 + TradingPlatform.PresentationLayer.Renderers.Chart.TextRenderer
                    .MeasureText(FormatTradeSize(size), font).Width
                : minDiameter;

            if (maxDiameter > 0)
                diameter = Math.Min(diameter, maxDiameter);

            return Math.Max(minDiameter, diameter);
        }

        /// <summary>
        /// The getter rebuilds the items from the current fields each time. The three separator
        /// groups split them into display, chart and color/font sections.
        /// </summary>
        public override IList<SettingItem> Settings
        {
            get
            {
                var displaySetting = new SettingItemSeparatorGroup("Display settings", 1);
                var chartSetting = new SettingItemSeparatorGroup("Chart settings", 2);
                var colorSetting = new SettingItemSeparatorGroup("Colors and font settings", 3);

                var tmp = base.Settings;
                tmp.Add(new SettingItemInteger("MinDiameter", minDiameter)
                {
                    Text = "Min diameter",
                    SortIndex = 0,
                    Minimum = 5,
                    Dimension = "px",
                    SeparatorGroup = chartSetting
                });
                tmp.Add(new SettingItemInteger("MaxDiameter", maxDiameter)
                {
                    Text = "Max diameter",
                    SortIndex = 0,
                    Minimum = 5,
                    Dimension = "px",
                    SeparatorGroup = chartSetting
                });
                tmp.Add(new SettingItemInteger("CircleDistance", circleDistance)
                {
                    Text = "Circle distance",
                    SortIndex = 0,
                    Dimension = "px",
                    SeparatorGroup = chartSetting
                });
                tmp.Add(new SettingItemDouble("FilterSize", filterSize)
                {
                    Text = "Size filter",
                    SortIndex = 0,
                    Increment = 0.00001,
                    DecimalPlaces = 5,
                    SeparatorGroup = displaySetting
                });
                tmp.Add(new SettingItemDouble("DisplayedSize", displayedSize)
                {
                    Text = "Displayed size",
                    SortIndex = 0,
                    Increment = 0.00001,
                    DecimalPlaces = 5,
                    SeparatorGroup = displaySetting
                });
                tmp.Add(new SettingItemInteger("RightOffset", rightOffset)
                {
                    Text = "Right Offset",
                    Dimension = "px",
                    Minimum = 0,
                    SeparatorGroup = chartSetting
                });
                var modeItem = new SettingItemBoolean("Aggregation", aggregate)
                {
                    Text = "Aggregation", SeparatorGroup = displaySetting
                };
                tmp.Add(modeItem);

                // Shows the AggregationTime item only while the Aggregation item is true.
                var modeRel = new SettingItemRelationVisibility("Aggregation", true);
                tmp.Add(new SettingItemInteger("AggregationTime", aggregationTime)
                {
                    Text = "Aggregation time", Dimension = "ms", Relation = modeRel, SeparatorGroup = displaySetting
                });
                tmp.Add(new SettingItemInteger("BorderWidth", borderWith)
                {
                    Text = "Borders width",
                    Dimension = "px",
                    Minimum = 1,
                    SeparatorGroup = chartSetting
                });
                tmp.Add(new SettingItemInteger("Width", width)
                {
                    Text = "Width", Minimum = 0, Maximum = 100, Dimension = "%", SeparatorGroup = chartSetting
                });
                tmp.Add(new SettingItemPairColor("BuyColors",
                    new PairColor(buyColor, buyBorderColor, "Fill", "Border"))
                {
                    Text = "Buy colors", SeparatorGroup = colorSetting
                });
                tmp.Add(new SettingItemPairColor("SellColors",
                    new PairColor(sellColor, sellBorderColor, "Fill", "Border"))
                {
                    Text = "Sell colors", SeparatorGroup = colorSetting
                });
                tmp.Add(new SettingItemColor("FontColor", fontColor)
                {
                    Text = "Font Color", SeparatorGroup = colorSetting
                });
                tmp.Add(new SettingItemInteger("FontSize", fontSize)
                {
                    Text = "Font size", SortIndex = 0, Dimension = "Point", SeparatorGroup = colorSetting
                });

                return tmp;
            }
            set
            {
                // Each value is applied only when its key is present, so a partial settings list
                // leaves the other fields unchanged.
                if (value.TryGetValue("MinDiameter", out int variable1))
                {
                    minDiameter = variable1;
                }
                if (value.TryGetValue("MaxDiameter", out int variable2))
                {
                    maxDiameter = variable2;
                }
                if (value.TryGetValue("Aggregation", out bool variable3))
                {
                    aggregate = variable3;
                }
                if (value.TryGetValue("AggregationTime", out int variable4))
                {
                    aggregationTime = variable4;
                }
                if (value.TryGetValue("FontSize", out int variable5))
                {
                    fontSize = variable5;
                }
                if (value.TryGetValue("BorderWidth", out int variable6))
                {
                    borderWith = variable6;
                }
                if (value.TryGetValue("FilterSize", out double variable7))
                {
                    filterSize = variable7;
                }
                if (value.TryGetValue("DisplayedSize", out double variable8))
                {
                    displayedSize = variable8;
                }
                if (value.TryGetValue("RightOffset", out int variable9))
                {
                    rightOffset = variable9;
                }
                if (value.TryGetValue("CircleDistance", out int variable10))
                {
                    circleDistance = variable10;
                }
                if (value.TryGetValue("Width", out int variable11))
                {
                    width = variable11;
                }
                if (value.TryGetValue("BuyColors", out PairColor variable12))
                {
                    // The pair's first color is the fill and the second is the border, matching
                    // the "Fill"/"Border" labels in the getter.
                    buyColor = variable12.Color1;
                    buyBorderColor = variable12.Color2;
                }
                if (value.TryGetValue("SellColors", out PairColor variable13))
                {
                    sellColor = variable13.Color1;
                    sellBorderColor = variable13.Color2;
                }
                if (value.TryGetValue("FontColor", out Color variable14))
                {
                    fontColor = variable14;
                }

                // The base class receives the full list after the fields are updated, and then
                // OnSettingsUpdated runs.
                base.Settings = value;
                OnSettingsUpdated();
            }
        }

        /// <summary>
        /// Sizes every stored circle again, then removes the oldest trades from the end until the
        /// total width, less the spacing between circles, fits under 110% of the window width or
        /// the list is empty. It runs at init and after each new trade is stored.
        /// </summary>
        private void CircleCalculation()
        {
            totalTradesSize = 0;
            for (int i = 0; i < trades.Count; i++)
            {
                double size = trades[i].size;
                trades[i].circleDiameter = CalcCircleDiameter(size);
                totalTradesSize += trades[i].circleDiameter;
            }

            // The allowed width is 110% of the window minus the gaps, e.g. 1100 − 9 for ten
            // circles in a 1000 px window with a 1 px gap. If CurrentChart is null, the lifted
            // comparison is false and nothing is removed.
            while (trades.Count > 0 && totalTradesSize >= CurrentChart?.MainWindow.ClientRectangle.Width * 1.1 - circleDistance * (trades.Count - 1))
            {
                totalTradesSize -= trades[trades.Count - 1].circleDiameter;
                trades.RemoveAt(trades.Count - 1);
            }
        }

    }
}
