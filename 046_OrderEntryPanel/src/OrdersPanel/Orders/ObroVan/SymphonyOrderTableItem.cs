/*
 * Extends the base order row with seven extra columns whose values come from the order's
 * AdditionalInfo items, looked up by the same strings used as the column keys. ColumnsDefinition
 * places the static column list after the base columns and hides one base column. GetCellValue
 * serves indices 31 to 37 from AdditionalInfo and hands every other index to the base class. Each
 * extra cell returns a (value, display) pair, falling back to "N/A" and 0 when the order has no
 * AdditionalInfo or lacks the key.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace OrdersPanel.Orders.ObroVan
{
    internal class SymphonyOrderTableItem : OrderTableItem
    {
        /// <summary>
        /// Each constant does double duty: it is the localization key of a column header and the
        /// key looked up in the order's AdditionalInfo, so renaming one changes both the header
        /// text and which item is read.
        /// </summary>
        private const string PRODUCT_CODE_NAME = "Product code";

        private const string DISCLOSED_QTY_NAME = "Disclosed qty";

        private const string Trailing = "Trailing";

        private const string ExchOrderID = "ExchOrderID";

        private const string AtMarket = "AtMarket";

        private const string IsTriggered = "IsTriggered";

        private const string LimitOrderType = "LimitOrderType";

        private const string OrderStatus = "Order status";


        /// <summary>
        /// The order of this list fixes which switch case reads which key: the first entry pairs
        /// with case 31, the second with 32, and so on up to case 37.
        /// </summary>
        private static readonly List<TableColumnDefinition> columnsDefinition = new()
        {
            new TableColumnDefinition(loc.key(PRODUCT_CODE_NAME), TableComparingType.String, 70)
            {
                AllowGrouping = true,
                HeaderToolTip = loc.key("Identify the category of the order: MIS – for trading in intraday, NRML – for trading for overnight position")
            },
            new TableColumnDefinition(loc.key(DISCLOSED_QTY_NAME), TableComparingType.Numeric, 70)
            {
                AllowGrouping = true,
                HeaderToolTip = loc.key("Disclosed quantity")
            },
            new TableColumnDefinition(loc.key(Trailing), TableComparingType.Numeric, 70)
            {
                AllowGrouping = true,
                HeaderToolTip = loc.key("Trailing SL")
            },
            new TableColumnDefinition(loc.key(ExchOrderID), TableComparingType.String, 70)
            {
                AllowGrouping = true,
                HeaderToolTip = loc.key("Exchange Order ID")
            },
            new TableColumnDefinition(loc.key(AtMarket), TableComparingType.String, 70)
            {
                AllowGrouping = true,
                HeaderToolTip = loc.key("At Market")
            },
            new TableColumnDefinition(loc.key(IsTriggered), TableComparingType.String, 70)
            {
                AllowGrouping = true,
                HeaderToolTip = loc.key("Is Triggered")
            },
            new TableColumnDefinition(loc.key(OrderStatus), TableComparingType.String, 70)
            {
                AllowGrouping = true,
                HeaderToolTip = loc.key("Order Status")
            },
        };


        /// <summary>
        /// A new list is built on every read. The base columns come first so that their indices are
        /// unchanged, and the extra columns follow.
        /// </summary>
        public override List<TableColumnDefinition> ColumnsDefinition
        {
            get
            {
                var columns = new List<TableColumnDefinition>();
                columns.AddRange(base.ColumnsDefinition);
                // The base list must hold at least 24 entries, or this indexer throws
                // ArgumentOutOfRangeException.
                columns[23].Hidden = true;
                columns.AddRange(columnsDefinition);

                return columns;
            }
        }

        /// <summary>
        /// The parameterless constructor creates a row with no order attached; GetCellValue casts
        /// DataObject to IOrder, so it needs a row built from an order.
        /// </summary>
        public SymphonyOrderTableItem() { }

        public SymphonyOrderTableItem(IOrder order, string timeFormat) : base(order, timeFormat) { }

        /// <summary>
        /// Indices outside 31 to 37 return straight from the base call, so the null-display
        /// fallback at the end applies only to the extra columns.
        /// </summary>
        public override (object, string) GetCellValue(int columnIndex, bool RequireFormattedValue = true, bool showUnit = true)
        {
            var order = (IOrder)DataObject;
            object val;
            string display;
            switch (columnIndex)
            {
                case 31:
                {
                    if (order.AdditionalInfo != null && order.AdditionalInfo.TryGetItem(PRODUCT_CODE_NAME, out var additionalInfoItem))
                    {
                        val = additionalInfoItem.Value;

                        display = additionalInfoItem.Value.ToString();
                    }
                    else
                    {
                        // A missing key gives the boxed integer 0 as the sort value, even for the
                        // numeric columns whose found values are doubles.
                        display = "N/A";
                        val = 0;
                    }
                    break;
                }
                    
                case 32:
                {
                    if (order.AdditionalInfo != null && order.AdditionalInfo.TryGetItem(DISCLOSED_QTY_NAME, out var additionalInfoItem))
                    {
                        // The stored item must be a boxed double, or this cast throws
                        // InvalidCastException; the same holds in the trailing case.
                        var quantity = (double)additionalInfoItem.Value;
                        val = quantity;

                        // Whether the quantity is shown in lots depends on the application's
                        // setting for this symbol type, not on the stored value.
                        display = order.Symbol.FormatQuantity(quantity, Application.Instance.NeedDisplayQuantityInLots(order.Symbol.SymbolType));
                    }
                    else
                    {
                        display = "N/A";
                        val = 0;
                    }
                    break;
                }

                case 33:
                {
                    if (order.AdditionalInfo != null && order.AdditionalInfo.TryGetItem(Trailing, out var additionalInfoItem))
                    {
                        var trailingValue = (double)additionalInfoItem.Value;

                        // When IsNanOrDefault reports true, the cell text is empty but the raw
                        // number is still returned as the value below, so sorting still uses it.
                        if (trailingValue.IsNanOrDefault()) display = string.Empty;
                        else
                        {
                            display = order.Symbol.FormatPrice(trailingValue);
                        }

                        val = trailingValue;
                    }
                    else
                    {
                        display = "N/A";
                        val = 0;
                    }
                    break;
                }

                case 34:
                {
                    if (order.AdditionalInfo != null && order.AdditionalInfo.TryGetItem(ExchOrderID, out var additionalInfoItem))
                    {
                        val = additionalInfoItem.Value;

                        // For the string columns, val keeps the stored object and display is its
                        // ToString result, so a null stored Value would throw here.
                        display = additionalInfoItem.Value.ToString();
                    }
                    else
                    {
                        display = "N/A";
                        val = 0;
                    }
                    break;
                }

                case 35:
                {
                    if (order.AdditionalInfo != null && order.AdditionalInfo.TryGetItem(AtMarket, out var additionalInfoItem))
                    {
                        val = additionalInfoItem.Value;

                        display = additionalInfoItem.Value.ToString();
                    }
                    else
                    {
                        display = "N/A";
                        val = 0;
                    }
                    break;
                }

                case 36:
                {
                    if (order.AdditionalInfo != null && order.AdditionalInfo.TryGetItem(IsTriggered, out var additionalInfoItem))
                    {
                        val = additionalInfoItem.Value;

                        display = additionalInfoItem.Value.ToString();
                    }
                    else
                    {
                        display = "N/A";
                        val = 0;
                    }
                    break;
                }

                // This case reads the Order status key, matching the column defined at this
                // position.
                case 37:
                {
                    if (order.AdditionalInfo != null && order.AdditionalInfo.TryGetItem(OrderStatus, out var additionalInfoItem))
                    {
                        val = additionalInfoItem.Value;

                        display = additionalInfoItem.Value.ToString();
                    }
                    else
                    {
                        display = "N/A";
                        val = 0;
                    }
                    break;
                }

                default:
                {
                    return base.GetCellValue(columnIndex, RequireFormattedValue, showUnit);
                }
            }

            // Display can only be null here if a stored value's ToString returned null; the
            // value's text then stands in when a formatted value is required.
            if (RequireFormattedValue && display == null && val != null)
            {
                display = val.ToString();
            }

            // The first element is used for comparing and the second is the text shown, matching
            // the pair shape of the base GetCellValue.
            return (val, display);
        }
    }
}
