/*
 * Supplies one row of a market-depth table: a static five-column layout shared by every row, and
 * GetCellValue, which maps a column index to a field of the row's container. Size and imbalance
 * each appear twice, once as a text cell and once as a bar column whose formatted text stays
 * empty. GetCellValue reads both Container and Settings, which only the two-argument constructor
 * fills in.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface;
using TradingPlatform.PresentationLayer.Renderers.Table;
using DoubleEx = TradingPlatform.BusinessLayer.Utils.DoubleExtensions;

namespace ChartPanel.PowerTrades
{
    /// <summary>
    /// Class represent <see cref="TableItem"/> item.
    /// </summary>
    internal class MarketDepthTableItem : TableItem
    {
        /// <summary>
        /// Represents table column definition collection
        /// </summary>
        private static List<TableColumnDefinition> columns = new()
        {
            new TableColumnDefinition(loc.key("Size bar"), TableComparingType.Numeric, 70, true, false)
            {
                Visible = true,
                AllowGrouping = false,
                HeaderToolTip = loc.key("Size bar")
            },
            new TableColumnDefinition(loc.key("Size"), TableComparingType.Numeric, 70, true, false)
            {
                Visible = true,
                AllowGrouping = false,
                HeaderToolTip = loc.key("Size")
            },
            new TableColumnDefinition(loc.key("Price"), TableComparingType.Numeric, 70, true, false)
            {
                Visible = true,
                AllowGrouping = false,
                HeaderToolTip = loc.key("Price")
            },
            new TableColumnDefinition(loc.key("Imbalance"), TableComparingType.Numeric, 70, true, false)
            {
                Visible = true,
                AllowGrouping = false,
                HeaderToolTip = loc.key("Imbalance")
            },
             new TableColumnDefinition(loc.key("Imb. bar"), TableComparingType.Numeric, 70, true, false)
            {
                Visible = true,
                AllowGrouping = false,
                HeaderToolTip = loc.key("Imbalance bar")
            },
        };

        /// <summary>
        /// Positions of the two bar columns in the static list, matching cases 0 and 4 of
        /// GetCellValue; moving a column means updating these too.
        /// </summary>
        public const int VISUAL_SIZE_COLUMN_INDEX = 0;
        public const int VISUAL_IMBALANCE_COLUMN_INDEX = 4;

        /// <summary>
        /// Represents <see cref="MarketDepthDataContainer"/>
        /// </summary>
        public MarketDepthDataContainer Container { get; private set; }

        /// <summary>
        /// Common settings for table.
        /// </summary>
        public CommonMDSetting Settings { get; private set; }

        /// <summary>
        /// Every row returns the same static list, so changing a definition, such as its Visible
        /// flag, changes it for all rows.
        /// </summary>
        public override List<TableColumnDefinition> ColumnsDefinition => columns;

        /// <summary>
        /// Initializes new instance of the <see cref="MarketDepthTableItem"/> class
        /// </summary>
        public MarketDepthTableItem()
        {
            
        }

        /// <summary>
        /// Initializes new instance of the <see cref="MarketDepthTableItem"/> class
        /// </summary>
        /// <param name="container"> <see cref="MarketDepthDataContainer"/> </param>
        /// <param name="settings"> common settings </param>
        public MarketDepthTableItem(MarketDepthDataContainer container, CommonMDSetting settings)
        {
            Container = container;
            Settings = settings;
        }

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
            // An index outside 0 to 4 matches no case and returns a null value with an empty
            // string.
            object value = null;
            string formattedValue = string.Empty;

            switch (columnIndex)
            {
                case 0:
                    value = Container.Size;
                    // The bar's maximum is set to the shared MaxAskBidSize each time the cell is
                    // read, so all rows scale against one limit; QuickTableRow must already be
                    // attached, while editing info on its first cell may be absent.
                    if (QuickTableRow.cells[0].QuickTableEditingInfo != null)
                    {
                       QuickTableRow.cells[0].QuickTableEditingInfo.TableHistogramItemInfo.MaxValue = Settings.MaxAskBidSize;
                    }
                    break;
                case 1:
                    value = Container.Size;
                    // The whole call, arguments included, is skipped when no formatter is set,
                    // leaving the text null; otherwise the application decides from the symbol
                    // type whether quantity is shown in lots.
                    formattedValue = Settings.FormattedValueProvider?.FormatQuantity(
                        Container.Size,
                        Settings.Symbol,
                        Application.Instance.NeedDisplayQuantityInLots(Settings.Symbol.SymbolType));
                    break;
                case 2:
                    value = Container.Price;
                    // Symbol is read here without a null check, so price cells need
                    // Settings.Symbol set.
                    formattedValue = Settings.Symbol.FormatPrice(Container.Price);
                    break;
                case 3:
                    value = Container.Imbalance;
                    // Fixed two decimals in the current culture, e.g. an imbalance of 1.5 reads
                    // 1.50 where the decimal separator is a dot.
                    formattedValue = Container.Imbalance.ToString("F2");
                    break;
                case 4:
                    value = Container.Imbalance;
                    break;
            }
            return (value, formattedValue);
        }
    }
}
