/*
 * Table row backed by a live Position. The constructor attaches handlers to the position's
 * updates, its symbol's quotes and the core's order-added event, and every handler ends in
 * OnUpdate; Dispose detaches the same three. The overrides feed the base greeks calculation with
 * the position's symbol, its quantity signed by side and its open price. GetCellValue turns the
 * position's fields into raw values and localized or currency-formatted text, with a shared
 * fallback for columns that produce no text.
 */
using OptionAnalyticsPanel.Business;
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Options;

namespace OptionAnalyticsPanel.InnerRenderers
{
    class RealPositionTableItem : TestAndRealPositionColumnDefinition
    {
        /// <summary>
        /// Column 34 value shared by every real-position row, so they all group under one key.
        /// </summary>
        public const string REAL_POSITION_SORTED_NAME = "#88888888 Real positions";
        /// <summary>
        /// Reads position directly, so it requires a non-null position.
        /// </summary>
        public string PositionId => position.Id;
        protected readonly Position position;
        /// <summary>
        /// Account and symbol always reflect the wrapped position; the setters discard assignments,
        /// so the row cannot be retargeted.
        /// </summary>
        public override Account CurrentAccount { get => position?.Account; 
            set { } }
        public override Symbol CurrentSymbol { get => position?.Symbol; set { } }
        protected override Symbol GetSymbolForGreeksCalculation => position.Symbol;
        /// <summary>
        /// Greeks use a signed quantity: a buy of 3 gives 3 and a sell of 3 gives -3.
        /// </summary>
        protected override double GetQuontityForGreeksCalculation => position.Side == Side.Buy ? position.Quantity : -position.Quantity;
        protected override double GetPriceForGreeksCalculation => position.OpenPrice;
        /// <summary>
        /// Rows start selected; column 31 reports this flag.
        /// </summary>
        public bool IsSelected { get; internal set; } = true;

        
        /// <summary>
        /// The constructor dereferences position and position.Symbol, so both must be non-null.
        /// </summary>
        public RealPositionTableItem(Position position)
        {
            this.position = position;
            DataObject = position;
            IsSelected = true;
            // subscribe to events


            position.Updated += Position_Updated;
            // These handlers are attached here and detached in Dispose, when the table drops the
            // row.
            position.Symbol.NewQuote += Symbol_NewQuote;

            // OrderAdded fires for every order in the core, so each row filters inside its
            // handler. The event source holds a reference to this row until Dispose removes the
            // handler.
            Core.Instance.OrderAdded += Instance_OrderAdded;
        }

        /// <summary>
        /// Detaches from position.Symbol as it is now, which must be the same symbol the
        /// constructor subscribed to for NewQuote to be removed.
        /// </summary>
        public override void Dispose()
        {
            position.Updated -= Position_Updated;
            position.Symbol.NewQuote -= Symbol_NewQuote;
            Core.Instance.OrderAdded -= Instance_OrderAdded;
            base.Dispose();
        }

        private void Instance_OrderAdded(Order obj)
        {
            // Refreshes only for orders on this position: both the connection id and the position
            // id must match, so an order for another position or connection is ignored.
            if (position.ConnectionId == obj.ConnectionId && position.Id == obj.PositionId)
                OnUpdate();
        }

        private void Symbol_NewQuote(Symbol symbol, Quote quote)
        {
            OnUpdate();
        }

        private void Position_Updated(Position obj)
        {
            OnUpdate();
        }

        /// <summary>
        /// A null position returns (null, null). Most cases below dereference position.Symbol
        /// without checking it; only column 30 tests it.
        /// </summary>
        public override (object value, string formatted) GetCellValue(int columnIndex, bool RequireFormattedValue = true, bool showUnit = true)
        {
            string textValue = null;
            object rawValue = null;

            if (position == null)
                return (rawValue, textValue);
            switch (columnIndex)
            {
                case 0:
                    rawValue = position.Account.Name;
                    break;
                case 1:
                    rawValue = position.Symbol.Name;
                    break;
                case 2:
                    rawValue = position.Symbol.Description;
                    break;
                case 3:
                    rawValue = position.Symbol.SymbolType;
                    break;
                case 4:
                    // Text uses the expiration converted to the selected time zone, while the raw
                    // value keeps the unconverted date part. A default expiration gives empty
                    // text.
                    if (position.Symbol.ExpirationDate == default(DateTime))
                        textValue = string.Empty;
                    else 
                        textValue = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(position.Symbol.ExpirationDate).ToShortDateString();
                    rawValue = position.Symbol.ExpirationDate.Date;
                        break;
                case 5:
                    // A zero strike is shown blank but keeps its raw 0.
                    if (position.Symbol.StrikePrice == 0)
                        textValue = string.Empty;
                    rawValue = position.Symbol.StrikePrice;
                    break;
                case 6:
                    // Side is shown as localized Long or Short, and the raw value keeps the Side
                    // enum.
                    textValue = position.Side == Side.Buy ? loc._("Long") : loc._("Short");
                    rawValue = position.Side;
                    break;
                case 7:
                    // Same signed quantity as the greeks input, formatted with the symbol's
                    // quantity rules.
                    double quantity = position.Side == Side.Buy ? position.Quantity : -position.Quantity;
                    rawValue = quantity;
                    textValue = position.Symbol.FormatQuantity(quantity);
                    break;
                case 8:
                    rawValue = position.OpenPrice;
                    // Open price uses maximum precision, while current price in column 9 uses the
                    // symbol's normal price format.
                    textValue = position.Symbol.FormatPriceWithMaxPrecision(position.OpenPrice);
                    break;
                case 9:
                    var currentPrice = position.CurrentPrice;
                    rawValue = currentPrice;
                    textValue = position.Symbol.FormatPrice(currentPrice);
                    break;
                case 10:
                    // Columns 10, 11, 12 and 16 read money values that may be null; in that case
                    // the text is empty and the raw value comes from the base class's per-column
                    // default.
                    if (position.GrossPnL == null)
                    {
                        textValue = string.Empty;
                        rawValue = GetDefaultValueForColumn(columnIndex);
                        break;
                    }
                    textValue = position.GrossPnL.Format();
                    rawValue = position.GrossPnL.Value;
                    break;
                case 11:
                    if (position.Fee == null)
                    {
                        textValue = string.Empty;
                        rawValue = GetDefaultValueForColumn(columnIndex);
                        break;

                    }
                    textValue = position.Fee.Format();
                    rawValue = position.Fee.Value;
                    break;
                case 12:
                    if (position.NetPnL == null)
                    {
                        textValue = string.Empty;
                        rawValue = GetDefaultValueForColumn(columnIndex);
                        break;
                    }
                    textValue = position.NetPnL.Format();
                    rawValue = position.NetPnL.Value;
                    break;
                case 13:
                    if (position.GrossPnL == null)
                    {
                        textValue = string.Empty;
                        rawValue = GetDefaultValueForColumn(columnIndex);
                        break;
                    }
                    // Tick P&L is gated on GrossPnL being present, not on the tick value itself.
                    var pnLticks = position.GrossPnLTicks;
                    rawValue = pnLticks;
                    textValue = position.Symbol.FormatOffset(pnLticks, "ticks");
                    break;
                case 14:
                    // Columns 14 and 15 show the attached stop-loss trigger price and the
                    // take-profit price, or blank text over the column default when no such order
                    // exists.
                    var stopLoss = position.StopLoss;
                    if (stopLoss != null)
                    {
                        rawValue = stopLoss.TriggerPrice;
                        textValue = position.Symbol.FormatPrice(stopLoss.TriggerPrice);
                        break;
                    }
                    textValue = string.Empty;
                    rawValue = GetDefaultValueForColumn(columnIndex);
                    break;
                case 15:
                    var takeProfit = position.TakeProfit;
                    if ( takeProfit != null)
                    {
                        rawValue = takeProfit.Price;
                        textValue = position.Symbol.FormatPrice(takeProfit.Price);
                        break;
                    }
                    textValue = string.Empty;
                    rawValue = GetDefaultValueForColumn(columnIndex);
                    break;
                case 16:
                    if (position.Swaps == null)
                    {
                        textValue = string.Empty;
                        rawValue = GetDefaultValueForColumn(columnIndex);
                        break;
                    }
                    textValue = position.Swaps.Format();
                    rawValue = position.Swaps.Value;
                    break;
                case 17:
                    // Column 17 is the position value at the open price and column 18 the value at
                    // the current price. Both format through QuotingCurrency without a null check.
                    var valueTst = position.Symbol.CalculateValue(position.Side, position.OpenPrice, position.Quantity);
                    textValue = position.Symbol.QuotingCurrency.FormatPriceWithCurrency(valueTst);
                    rawValue = valueTst;
                    break;
                case 18:
                    var value = position.Symbol.CalculateValue(position.Side, position.CurrentPrice, position.Quantity);
                    textValue = position.Symbol.QuotingCurrency.FormatPriceWithCurrency(value);
                    rawValue = value;
                    break;
                case 19:
                    // The raw value is the open time in the selected time zone, and the text stays
                    // null, so the fallback formats it with ToString.
                    if (position.OpenTime == default(DateTime))
                    {
                        textValue = string.Empty;
                        rawValue = GetDefaultValueForColumn(columnIndex);
                        break;

                    }
                    rawValue = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(position.OpenTime);
                    
                    break;
                case 20:
                    // Column 20 shows the position id; columns 21 to 23 and 33 have no case and
                    // return nulls.
                    rawValue = position.Id;
                    break;
                case 24:
                    rawValue = IV;
                    if (!double.IsNaN(IV))
                        textValue = (100 * IV).Format(2) + "%";
                    break;
                case 25:
                    rawValue = Delta;
                    if (!double.IsNaN(Delta))
                        textValue = OptionAnalyticsUtils.FormatGreek(Delta);
                    break;

                case 26:
                    rawValue = Gamma;
                    if (!double.IsNaN(Gamma))
                        textValue = OptionAnalyticsUtils.FormatGreek(Gamma);
                    break;
                case 27:
                    rawValue = Theta;
                    if (!double.IsNaN(Theta))
                        textValue = OptionAnalyticsUtils.FormatGreek(Theta);
                    break;
                case 28:
                    rawValue = Vega;
                    if (!double.IsNaN(Vega))
                        textValue = OptionAnalyticsUtils.FormatGreek(Vega);
                    break;
                // Days to expiry when an expiration exists; otherwise the int 0 with empty text.
                case 30:
                    if (position.Symbol != null && position.Symbol.ExpirationDate != default(DateTime))
                    {
                        rawValue = OptionMath.CalculateDaysToExpire(position.Symbol.ExpirationDate);
                    }
                    else
                    {
                        rawValue = 0;
                        textValue = string.Empty;
                    }
                    break;
                case 29:
                    rawValue = Rho;
                    if (!double.IsNaN(Rho))
                        textValue = OptionAnalyticsUtils.FormatGreek(Rho);
                    break;
                case 31:
                    rawValue = IsSelected;
                    break;
                case 32:
                    // Uppercase localized caption for the row's close action.
                    rawValue = loc._("Close").ToUpper();
                    break;
                case 34:
                    rawValue = REAL_POSITION_SORTED_NAME;
                    break;
            }


            // Fallback runs only when no case set text: a double that passes IsNanOrDefault
            // becomes empty text, and anything else uses ToString.
            if (RequireFormattedValue && textValue == null && rawValue != null)
            {
                if ( rawValue is double && ((double)rawValue).IsNanOrDefault())
                {
                    textValue = string.Empty;
                }
                else
                    textValue = rawValue.ToString();
            }

            return (rawValue, textValue);
        }
    }
}
