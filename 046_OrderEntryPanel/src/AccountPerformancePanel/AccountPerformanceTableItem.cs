/*
 * Turns one account-performance metric into a row of a six-column table. Each row keeps a
 * reference to a shared TradesSummary and an AccountPerformanceItemType. GetCellValue picks the
 * current, maximum or average figure for that type from the summary and formats it for display.
 * The columns for name and group go through loc._ and appear as text, while the hidden SortIndex
 * column orders the rows. A type that has no figure for a column yields NaN, which shows as "N/A".
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace AccountPerformancePanel
{

    internal class AccountPerformanceTableItem : TableItem
    {
        /// <summary>
        /// The column list is static, so every row shares it; GetCellValue's column indices follow
        /// the order of this list. Group and SortIndex are not shown but stay in the list for
        /// grouping and sorting, and SortIndex sorts as an integer.
        /// </summary>
        private static readonly List<TableColumnDefinition> columns = new()
        {
            new TableColumnDefinition("Parameter",TableComparingType.Auto,70.0f),
            new TableColumnDefinition("Current",TableComparingType.Double,70.0f),
            new TableColumnDefinition("Max",TableComparingType.Double,70.0f),
            new TableColumnDefinition("Average",TableComparingType.Double,70.0f),
            new TableColumnDefinition("Group",TableComparingType.Auto,70.0f){Visible = false,Hidden = true},    
            new TableColumnDefinition("SortIndex",TableComparingType.Int,70.0f){Visible = false,Hidden = true}
        };

        private readonly TradesSummary tradesSummary;
        private readonly AccountPerformanceItemType type;

        public int SortIndex { get; private set; }
        public string Name { get; private set; }
        public string Group { get; private set; }
        public override List<TableColumnDefinition> ColumnsDefinition => columns;
        /// <summary>
        /// Leaves the summary reference null and the type at its default value.
        /// </summary>
        public AccountPerformanceTableItem() { }
        /// <summary>
        /// Only the reference to the summary is stored, so each GetCellValue call reads the
        /// summary's values at that moment and the row follows later ProcessTrade calls without
        /// being rebuilt.
        /// </summary>
        public AccountPerformanceTableItem( TradesSummary tradesSummary, AccountPerformanceItemType type, string name, string group, int sortIndex)
        {
            SortIndex = sortIndex;
            Name = name;
            Group = group;
            this.type = type;
            this.tradesSummary = tradesSummary;
        }

        /// <summary>
        /// Returns the raw value, used for comparing cells, together with the display text. Columns
        /// 1–3 produce a double and formatted text; columns 0, 4 and 5 leave the text to the
        /// fallback below.
        /// </summary>
        public override (object value, string formatted) GetCellValue(int columnIndex, bool RequireFormattedValue = true, bool showUnit = true)
        {
            string text = null;
            object value = null;
            switch (columnIndex)
            {
                case 0:
                    value =loc._(Name); break;
                case 1:
                    double current = GetValue();
                    value = current;
                    text = Format(current);     
                    break;
                case 2:
                    double max = GetMax();
                    value = max;
                    text = Format(max); 
                    break;
                case 3:
                    double avg = GetAvg();
                    value = avg;
                    text = Format(avg);  
                    break;
                case 4: value = loc._(Group); break;
                case 5: value = SortIndex;break;           
            }
            // Text falls back to ToString of the value; a column index outside 0–5 returns (null,
            // null).
            if (text is null && value is not null)
                text = value.ToString();
            return (value, text);
        }

        /// <summary>
        /// The int counts and streaks widen to double here. Any type not listed returns NaN, so its
        /// Current cell shows "N/A".
        /// </summary>
        private double GetValue()
        {

            return type switch
            {
                AccountPerformanceItemType.ProfitFactor => tradesSummary.ProfitFactor,
                AccountPerformanceItemType.RecoveryFactor => tradesSummary.RecoveryFactor,
                AccountPerformanceItemType.WinLossRatio => tradesSummary.WinLossRatio,
                AccountPerformanceItemType.Drawdown => tradesSummary.Drawdown.Value,
                AccountPerformanceItemType.TotalTradesCount => tradesSummary.Total.TradesCount,
                AccountPerformanceItemType.TotalProfitLoss => tradesSummary.Total.SumImpact.Value,
                AccountPerformanceItemType.Fee => tradesSummary.Commission,
                AccountPerformanceItemType.WinTradesCount => tradesSummary.Win.TradesCount,
                AccountPerformanceItemType.Profit => tradesSummary.Win.SumImpact.Value,
                AccountPerformanceItemType.WinStreak => tradesSummary.Win.Streak.Value,
                AccountPerformanceItemType.LossTradesCount => tradesSummary.Loss.TradesCount,
                AccountPerformanceItemType.Loss => tradesSummary.Loss.SumImpact.Value,
                AccountPerformanceItemType.LossStreak => tradesSummary.Loss.Streak.Value,
                _ => double.NaN,
            };
        }

        /// <summary>
        /// Only six types have a maximum. For Drawdown and Loss the summary keeps the most negative
        /// value here, so a larger loss gives a smaller "Max".
        /// </summary>
        private double GetMax()
        {

            return type switch
            {
           
                AccountPerformanceItemType.Drawdown => tradesSummary.Drawdown.Max,
                AccountPerformanceItemType.TotalProfitLoss => tradesSummary.Total.SumImpact.Max,
                AccountPerformanceItemType.Profit => tradesSummary.Win.SumImpact.Max,
                AccountPerformanceItemType.WinStreak => tradesSummary.Win.Streak.Max,
                AccountPerformanceItemType.Loss => tradesSummary.Loss.SumImpact.Max,
                AccountPerformanceItemType.LossStreak => tradesSummary.Loss.Streak.Max,
                _ => double.NaN,
            };
        }

        /// <summary>
        /// Only the three profit/loss sums carry an average; every other type returns NaN.
        /// </summary>
        private double GetAvg()
        {
            return type switch
            {
                AccountPerformanceItemType.TotalProfitLoss => tradesSummary.Total.SumImpact.Avg,
                AccountPerformanceItemType.Profit => tradesSummary.Win.SumImpact.Avg,
                AccountPerformanceItemType.Loss => tradesSummary.Loss.SumImpact.Avg,
                _ => double.NaN,
            };
        }

        /// <summary>
        /// NaN always becomes "N/A". Money types use the summary's Asset to format with its
        /// currency, or Format(0) when Asset is null. Counts and streaks use Format(0), and ratios
        /// such as ProfitFactor use Format(2).
        /// </summary>
        private string Format(double value)
        {
            if (double.IsNaN(value))
                return "N/A";

            return type switch
            {
                AccountPerformanceItemType.Drawdown or
                AccountPerformanceItemType.TotalProfitLoss or
                AccountPerformanceItemType.Fee or
                AccountPerformanceItemType.Profit or
                AccountPerformanceItemType.Loss => tradesSummary.Asset?.FormatPriceWithCurrency(value, true)  ?? value.Format(0),

                AccountPerformanceItemType.TotalTradesCount or
                AccountPerformanceItemType.WinTradesCount or
                AccountPerformanceItemType.WinStreak or
                AccountPerformanceItemType.LossTradesCount or
                AccountPerformanceItemType.LossStreak => value.Format(0),
                _ => value.Format(2),
            };
        }
    }
}
