/*
 * Represents one saved order as a row of the saved-orders table, defining sixteen columns and
 * turning each column id into a raw value plus display text. The column id constants, the column
 * definition list and the switch in GetCellValue share one index order, so adding or moving a
 * column means changing all three together. Cell contents come from the SavedOrder passed at
 * construction, which also supplies the symbol and account. Selection and modify flags are set
 * from elsewhere in the assembly. Text that no case formats falls back to the value's ToString
 * when formatted text is required.
 */
using OrderEntryPanel.Converters;
using OrderEntryPanel.Models.SavedOrders;
using System;
using System.Collections.Generic;
using System.Globalization;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.PresentationLayer.Plugins.OrderEntry;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace OrderEntryPanel.Models.SavedOrders
{
    class SavedOrderTableItem : TableItem
    {
        internal static readonly string DEFAULT_GROUP = "portfolio";
        /// <summary>
        /// Each id is both an index into the Columns list and a columnIndex that GetCellValue
        /// switches on, so the ids must follow the list order; e.g. index 5 is Quantity.
        /// </summary>
        internal const int ACCOUNT_COLUMN_ID = 0;
        internal const int SYMBOL_COLUMN_ID = 1;
        internal const int DESCRIPTION_COLUMN_ID = 2;
        internal const int SIDE_COLUMN_ID = 3;
        internal const int ORDER_TYPE_COLUMN_ID = 4;
        internal const int QUANTITY_COLUMN_ID = 5;
        internal const int PRICE_COLUMN_ID = 6;
        internal const int TRIGGER_PRICE_COLUMN_ID = 7;
        internal const int TIF_COLUMN_ID = 8;
        internal const int STOP_LOSS_COLUMN_ID = 9;
        internal const int TAKE_PROFIT_COLUMN_ID = 10;
        internal const int CONNECTION_NAME_COLUMN_ID = 11;
        internal const int SELECT_COLUMN_ID = 12;
        internal const int MODIFY_COLUMN_ID = 13;
        internal const int REMOVE_COLUMN_ID = 14;
        internal const int GROUP_COLUMN_ID = 15;

        /// <summary>
        /// Builds a fresh list with new definition objects on every get, so the width changes below
        /// never build up across calls.
        /// </summary>
        private static List<TableColumnDefinition> Columns
        {
            get
            {
                var columns = new List<TableColumnDefinition>
                {
                    new TableColumnDefinition(loc.key("Account"), TableComparingType.String, 70, true, false)
                    {
                        MenuIndex = 100,
                        HeaderToolTip = loc.key("Account name")
                    },
                    new TableColumnDefinition(loc.key("Symbol"), TableComparingType.String, 70, true, false)
                    {
                        MenuIndex = 200,
                        HeaderToolTip = loc.key("Symbol name")
                    },
                    new TableColumnDefinition(loc.key("Description"), TableComparingType.String, 70, true, false)
                    {
                        Visible = false,
                        MenuIndex = 300,
                        HeaderToolTip = loc.key("The description of the symbol")
                    },
                    new TableColumnDefinition(loc.key("Side"), TableComparingType.String, 70, true, false)
                    {
                        MenuIndex = 400,
                        HeaderToolTip = loc.key("The order side")
                    },
                    new TableColumnDefinition(loc.key("Order type"), TableComparingType.String, 70, true, false)
                    {
                        MenuIndex = 500,
                        HeaderToolTip = loc.key("The order type")
                    },
                    new TableColumnDefinition(loc.key("Quantity"), TableComparingType.Double, 70, true, false)
                    {
                        MenuIndex = 600,
                        HeaderToolTip = loc.key("Quantity")
                    },
                    new TableColumnDefinition(loc.key("Price"), TableComparingType.Double, 70, true, false)
                    {
                        MenuIndex = 700,
                        HeaderToolTip = loc.key("Price")
                    },
                    new TableColumnDefinition(loc.key("Trigger price"), TableComparingType.Double, 70, true, false)
                    {
                        MenuIndex = 800,
                        HeaderToolTip = loc.key("Trigger price")
                    },
                    new TableColumnDefinition(loc.key("TIF"), TableComparingType.String, 70, true, false)
                    {
                        MenuIndex = 900,
                        HeaderToolTip = loc.key("TIF")
                    },
                    new TableColumnDefinition(loc.key("SL"), TableComparingType.String, 70, true, false)
                    {
                        MenuIndex = 1000,
                        HeaderToolTip = loc.key("Stop loss")
                    },
                    new TableColumnDefinition(loc.key("TP"), TableComparingType.String, 70, true, false)
                    {
                        MenuIndex = 1100,
                        HeaderToolTip = loc.key("Take profit")
                    },
                    new TableColumnDefinition(loc.key("Connection name"), TableComparingType.String, 70, true, false)
                    {
                        Visible = false,
                        MenuIndex = 1200,
                        HeaderToolTip = loc.key("Connection name")
                    },
                    new TableColumnDefinition(loc.key("Select"), TableComparingType.String, 70, true, false)
                    {
                        MenuIndex = 1250,
                        HeaderToolTip = loc.key("")
                    },
                    new TableColumnDefinition(loc.key("Modify"), TableComparingType.String, 70, true, false)
                    {
                        MenuIndex = 1300,
                        HeaderToolTip = loc.key("Modify")
                    },
                    new TableColumnDefinition(loc.key("Remove"), TableComparingType.String, 70, true, false)
                    {
                        MenuIndex = 1400,
                        HeaderToolTip = loc.key("Remove")
                    },
                    new TableColumnDefinition(loc.key("Group"), TableComparingType.String, 70, true, false)
                    {
                        Visible = false,
                        MenuIndex = 1500,
                        HeaderToolTip = loc.key("Actions"),
                        Hidden = true
                    },
                };
                // Account and Symbol start at 140, twice the 70 width shared by every column;
                // indexing by the column ids relies on the list order above.
                columns[ACCOUNT_COLUMN_ID].Width *= 2;
                columns[SYMBOL_COLUMN_ID].Width *= 2;

                return columns;
            }
        }

        public override List<TableColumnDefinition> ColumnsDefinition => Columns;
        /// <summary>
        /// Both return null when the item was built without a saved order.
        /// </summary>
        public override Symbol CurrentSymbol => SavedOrder?.Symbol;
        public override Account CurrentAccount => SavedOrder?.Account;
        /// <summary>
        /// Both flags are set by code within the assembly and are only read here, to fill the
        /// Select and Modify cells.
        /// </summary>
        public bool IsSelected { get; internal set; }
        public bool IsModified { get; internal set; }
        public SavedOrder SavedOrder { get; }

        /// <summary>
        /// Leaves SavedOrder and DataObject unset, so CurrentSymbol and CurrentAccount are null.
        /// </summary>
        public SavedOrderTableItem()
        {
        }

        public SavedOrderTableItem(SavedOrder savedOrder)
        {
            SavedOrder = savedOrder;
            // The saved order is also stored as the table item's DataObject.
            DataObject = savedOrder;
        }

        /// <summary>
        /// Returns the raw value and the display string for one column. Columns that have no case
        /// here, such as Remove, give a null value and null text.
        /// </summary>
        public override (object value, string formatted) GetCellValue(int columnIndex, bool requireFormattedValue = true, bool showUnit = true)
        {
            string formattedValue = null;
            object value = null;

            switch (columnIndex)
            {
                case ACCOUNT_COLUMN_ID:
                    value = CurrentAccount;
                    // Account text comes from GetCurrentName rather than from the ToString
                    // fallback below.
                    formattedValue = CurrentAccount.GetCurrentName();
                    break;
                case SYMBOL_COLUMN_ID:
                    value = CurrentSymbol;
                    break;
                case DESCRIPTION_COLUMN_ID:
                    value = SavedOrder?.Symbol?.Description;
                    break;
                case SIDE_COLUMN_ID:
                    value = SavedOrder?.Side;
                    break;
                case ORDER_TYPE_COLUMN_ID:
                    value = SavedOrder?.OrderType?.Name;
                    break;
                case QUANTITY_COLUMN_ID:
                    // NaN marks a quantity that is not set, which leaves the cell empty.
                    if (!double.IsNaN(SavedOrder.Quantity))
                    {
                        var quantity = SavedOrder.Quantity;

                        // Sell orders show a negative quantity: a sell of 5 becomes -5 in both the
                        // value and the text.
                        if (SavedOrder.Side == Side.Sell)
                        {
                            quantity *= -1;
                        }

                        value = quantity;
                        formattedValue = CurrentSymbol?.FormatQuantity(quantity, true, false);
                    }
                    break;
                case PRICE_COLUMN_ID:
                    // Price and trigger price follow the same NaN rule and use the symbol's price
                    // formatting.
                    if (!double.IsNaN(SavedOrder.Price))
                    {
                        value = SavedOrder.Price;
                        formattedValue = CurrentSymbol?.FormatPrice(SavedOrder.Price);
                    }
                    break;
                case TRIGGER_PRICE_COLUMN_ID:
                    if (!double.IsNaN(SavedOrder.TriggerPrice))
                    {
                        value = SavedOrder.TriggerPrice;
                        formattedValue = CurrentSymbol?.FormatPrice(SavedOrder.TriggerPrice);
                    }
                    break;
                case TIF_COLUMN_ID:
                    value = SavedOrder?.TimeInForce;
                    break;
                case STOP_LOSS_COLUMN_ID:
                    // With more than one stop-loss item the cell shows the localized word
                    // Multiple; with exactly one it shows that level's price.
                    if (SavedOrder.StopLossItems != null && SavedOrder.StopLossItems.Count > 0)
                    {
                        if (SavedOrder.StopLossItems.Count > 1)
                        {
                            value = loc._("Multiple");
                        }
                        else
                        {
                            value = SavedOrder.StopLoss.Price;
                            // Absolute prices use the symbol's price format, while any other
                            // measurement is printed as a plain invariant-culture number, e.g. 15
                            // shows as "15".
                            if (SavedOrder.StopLoss.PriceMeasurement == PriceMeasurement.Absolute)
                            {
                                formattedValue = CurrentSymbol?.FormatPrice(SavedOrder.StopLoss.Price);
                            }
                            else
                            {
                                formattedValue = SavedOrder.StopLoss.Price.ToString(CultureInfo.InvariantCulture);
                            }
                        }
                    }
                    break;
                case TAKE_PROFIT_COLUMN_ID:
                    // Take profit follows the same single-or-multiple and formatting rules as stop
                    // loss.
                    if (SavedOrder.TakeProfit != null && SavedOrder.TakeProfitItems.Count > 0)
                    {
                        if (SavedOrder.TakeProfitItems.Count > 1)
                        {
                            value = loc._("Multiple");
                        }
                        else
                        {
                            value = SavedOrder.TakeProfit.Price;
                            if (SavedOrder.TakeProfit.PriceMeasurement == PriceMeasurement.Absolute)
                            {
                                formattedValue = CurrentSymbol?.FormatPrice(SavedOrder.TakeProfit.Price);
                            }
                            else
                            {
                                formattedValue = SavedOrder.TakeProfit.Price.ToString(CultureInfo.InvariantCulture);
                            }
                        }

                    }
                    break;
                case CONNECTION_NAME_COLUMN_ID:
                    value = CurrentSymbol?.Connection?.Name;
                    break;
                case SELECT_COLUMN_ID:
                    value = IsSelected;
                    break;
                case MODIFY_COLUMN_ID:
                    // Shows CANCEL while the item is being modified and MODIFY otherwise,
                    // upper-cased after localization.
                    value = (IsModified ? loc._("Cancel") : loc._("Modify")).ToUpper();
                    break;
                case GROUP_COLUMN_ID:
                    // The Group column's definition is both invisible and hidden, but its value is
                    // still filled with the saved group id.
                    value = SavedOrder?.SavedGroupId;
                    break;
            }

            // Cases that set only a value, such as Side or TIF, get their text from ToString here.
            // When requireFormattedValue is false, only text set explicitly by a case is returned.
            if (requireFormattedValue && formattedValue is null && value is not null)
            {
                formattedValue = value.ToString();
            }

            return (value, formattedValue);
        }
    }
}
