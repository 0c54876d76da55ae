/*
 * Supplies one row of the power-trades table from a PowerTradesArea: a static ten-column layout
 * shared by all rows and GetCellValue, which maps each column index to a name, time, volume or
 * ratio taken from the area. The DELTA and DELTA_PERCENT constants name positions 6 and 7 of that
 * layout. Rows built with the two-argument constructor get both the area and the shared settings;
 * times are converted into the settings' time zone and volumes formatted with its symbol and
 * formatter.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.PowerTrades;
using TradingPlatform.PresentationLayer.Renderers.Table;
using DoubleEx = TradingPlatform.BusinessLayer.Utils.DoubleExtensions;

namespace ChartPanel.PowerTrades
{
    /// <summary>
    /// Class represent <see cref="TableItem"/> item
    /// </summary>
    internal class PowerTradesTableItem : TableItem
    {
        /// <summary>
        /// Represent table column definition
        /// </summary>
        private static List<TableColumnDefinition> columnsDefinition = new()
        {
            new TableColumnDefinition(loc.key("Name"), TableComparingType.String, 70, true, false)
            {
                // Visible and AllowGrouping here are defaults: only Name, Start time, Total
                // volume, Delta % and Basis ratio start visible, and grouping is allowed from
                // Total volume onward but not on the name or time columns.
                Visible = true,
                AllowGrouping = false,
                HeaderToolTip = loc.key("Name")
            },
            new TableColumnDefinition(loc.key("Start time"), TableComparingType.Time, 70, true, false)
            {
                Visible = true,
                AllowGrouping = false,
                HeaderToolTip = loc.key("Start time")
            },
            new TableColumnDefinition(loc.key("End time"), TableComparingType.Time, 70, true, false)
            {
                Visible = false,
                AllowGrouping = false,
                HeaderToolTip = loc.key("End time")
            },
            new TableColumnDefinition(loc.key("Total volume"), TableComparingType.Numeric, 70, true, false)
            {
                Visible = true,
                AllowGrouping = true ,
                HeaderToolTip = loc.key("Total volume")
            },
            new TableColumnDefinition(loc.key("Buy volume"), TableComparingType.Numeric, 70, true, false)
            {
                Visible = false,
                AllowGrouping = true,
                HeaderToolTip = loc.key("Buy volume")
            },
            new TableColumnDefinition(loc.key("Sell volume"), TableComparingType.Numeric, 70, true, false)
            {
                Visible = false,
                AllowGrouping = true ,
                HeaderToolTip = loc.key("Sell volume")
            },
            new TableColumnDefinition(loc.key("Delta"), TableComparingType.Numeric, 70, true, false)
            {
                Visible = false,
                AllowGrouping = true ,
                HeaderToolTip = loc.key("Delta")
            },
            new TableColumnDefinition(loc.key("Delta, %"), TableComparingType.Numeric, 70, true, false)
            {
                Visible = true,
                AllowGrouping = true,
                HeaderToolTip = loc.key("Delta, %")
            },
            new TableColumnDefinition(loc.key("Basis ratio, %"), TableComparingType.Numeric, 70, true, false)
            {
                Visible = true,
                AllowGrouping = true,
                HeaderToolTip = loc.key("Basis ratio")
            },
            new TableColumnDefinition(loc.key("Level2 ratio, %"), TableComparingType.Numeric, 70, true, false)
            {
                Visible = false,
                AllowGrouping = true ,
                HeaderToolTip = loc.key("Level2 ratio")
            }
        };

        /// <summary>
        /// Index of the delta column
        /// </summary>
        internal const int DELTA = 6;
        /// <summary>
        /// Index of the delta percent column
        /// </summary>
        internal const int DELTA_PERCENT = 7;

        /// <summary>
        /// Assigned only by the two-argument constructor; cases 1 to 5 of GetCellValue dereference
        /// it.
        /// </summary>
        private CommonPTSetting commonSettings;

        /// <summary>
        /// Represent cell values tuple (value, formatted value)
        /// </summary>
        /// <param name="columnIndex"></param>
        /// <param name="RequireFormattedValue"></param>
        /// <param name="showUnit"></param>
        /// <returns></returns>
        public override (object value, string formatted) GetCellValue(int columnIndex,
            bool RequireFormattedValue = true, bool showUnit = true)
        {
            // Both start null, so an unmatched index or a skipped value yields (null, null)
            // instead of an empty string.
            string valueString = null;
            object valueObject = null;

            // Cases follow list positions 0 to 9; each reads Area, so Area must be set before any
            // cell is requested.
            switch (columnIndex)
            {
                // The name serves as both value and text, so sorting and display use the same
                // string.
                case 0:
                    valueObject = Area.NameSet;
                    valueString = Area.NameSet;
                    break;
                case 1:
                    // The cell value stays the raw UTC time while only the text is converted to
                    // the shared time zone, printed day first with milliseconds.
                    var time = Core.Instance.TimeUtils
                        .ConvertFromUTCToTimeZone(Area.Data.LeftTime, commonSettings.TimeZone);
                    valueObject = Area.Data.LeftTime;
                    valueString = $"{time:dd.MM.yyyy HH:mm:ss.fff}";
                    break;
                case 2:
                    // End time follows the same rule; its column starts hidden.
                    var time2 = Core.Instance.TimeUtils
                        .ConvertFromUTCToTimeZone(Area.Data.RightTime, commonSettings.TimeZone);
                    valueObject = Area.Data.RightTime;
                    valueString = $"{time2:dd.MM.yyyy HH:mm:ss.fff}";
                    break;
                case 3:
                    // Without a symbol the volume cells stay empty; with a symbol but no formatter
                    // the value is set while the text stays null, because the null-conditional
                    // skips the call.
                    if (commonSettings.Symbol is not null)
                    {
                        valueObject = Area.Data.CumulativeVolume;
                        valueString = commonSettings.FormattedValueProvider?.FormatQuantity(
                            Area.Data.CumulativeVolume,
                            commonSettings.Symbol,
                            Application.Instance.NeedDisplayQuantityInLots(commonSettings.Symbol.SymbolType)
                        );
                    }
                    break;
                case 4:
                    if (commonSettings.Symbol is not null)
                    {
                        valueObject = Area.Data.CumulativeBuyVolume;
                        valueString = commonSettings.FormattedValueProvider?.FormatQuantity(
                            Area.Data.CumulativeBuyVolume,
                            commonSettings.Symbol,
                            Application.Instance.NeedDisplayQuantityInLots(commonSettings.Symbol.SymbolType)
                        );
                    }
                    break;
                case 5:
                    if (commonSettings.Symbol is not null)
                    {
                        valueObject = Area.Data.CumulativeSellVolume;
                        valueString = commonSettings.FormattedValueProvider?.FormatQuantity(
                            Area.Data.CumulativeSellVolume,
                            commonSettings.Symbol,
                            Application.Instance.NeedDisplayQuantityInLots(commonSettings.Symbol.SymbolType)
                        );
                    }
                    break;
                case 6:
                    // Values that IsNanOrDefault rejects leave the cell empty; accepted ones are
                    // shown with plain ToString, unrounded.
                    if (!Area.Data.Delta.IsNanOrDefault())
                    {
                        valueObject = Area.Data.Delta;
                        valueString = Area.Data.Delta.ToString();
                    }
                    break;
                case 7:
                    if (!Area.Data.DeltaPercent.IsNanOrDefault())
                    {
                        valueObject = Area.Data.DeltaPercent;
                        valueString = Area.Data.DeltaPercent.ToString();
                    }
                    break;
                case 8:
                    if (!Area.Data.BasisRatioPercent.IsNanOrDefault())
                    {
                        valueObject = Area.Data.BasisRatioPercent;
                        valueString = Area.Data.BasisRatioPercent.ToString();
                    }
                    break;
                case 9:
                    // Only NaN is filtered here, not the wider IsNanOrDefault check used for cases
                    // 6 to 8, and the ratio comes from the area itself rather than its Data.
                    if (!double.IsNaN(Area.Leve2RatioPercent))
                    {
                        valueObject = Area.Leve2RatioPercent;
                        valueString = Area.Leve2RatioPercent.ToString();
                    }
                    break;
                case 10:
                    if (!double.IsNaN(Area.AskBidRatioPercent))
                    {
                        valueObject = Area.AskBidRatioPercent;
                        valueString = Area.AskBidRatioPercent.ToString();
                    }
                    break;
            }
            return (valueObject, valueString);
        }

        /// <summary>
        /// Represent current power trades area data
        /// </summary>
        public PowerTradesArea Area { get; set; }

        /// <summary>
        /// Represent column definitions
        /// </summary>
        public override List<TableColumnDefinition> ColumnsDefinition => columnsDefinition;

        /// <summary>
        /// Leaves Area and settings null, so GetCellValue can only run once Area is assigned, and
        /// cases 1 to 5 read settings this constructor leaves unset.
        /// </summary>
        internal PowerTradesTableItem()
        {
        }

        /// <summary>
        /// The settings object is shared by reference, so later changes to its time zone or
        /// formatter reach this row on the next GetCellValue.
        /// </summary>
        internal PowerTradesTableItem(PowerTradesArea area, CommonPTSetting settings)
        {
            // Area can also be replaced later through its public setter, changing what every
            // column reports.
            Area = area;
            commonSettings = settings;
        }
    }
}
