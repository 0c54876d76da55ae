/*
 * Table row backed by a paper order request instead of a live position. The overrides hand the
 * request's symbol, quantity and a behavior-dependent price to the base class's greeks
 * calculation. GetCellValue maps each column index to a raw value and display text, with a shared
 * fallback at the end for columns that produce no text. Subscribe attaches one handler to the
 * symbol's last, quote and day-bar events, and that handler calls OnUpdate; ChangeSymbol and
 * Dispose detach it. Subscribe is never called from the constructor, so the owner must call it to
 * get live refreshes.
 */
using OptionAnalyticsPanel.Business;
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Options;

namespace OptionAnalyticsPanel.InnerRenderers
{
    class PaperPositionTableItem : TestAndRealPositionColumnDefinition
    {
        /// <summary>
        /// Column 34 value for paper rows that do not belong to a strategy, so all such rows share
        /// one grouping key.
        /// </summary>
        public const string PAPER_POSITION_SORTED_NAME = "#99999999 Paper positions";
        public PaperModifyRequest Request { get; private set; }
        /// <summary>
        /// Set by Subscribe and checked by Unsubscribe, so handlers are detached only after they
        /// have been attached.
        /// </summary>
        private bool isSubscribed = false;
        protected override Symbol GetSymbolForGreeksCalculation => Request?.Symbol;
        public override Symbol CurrentSymbol { get => Request?.Symbol; set { } }
        /// <summary>
        /// Unlike the symbol and price overrides, this reads Request without a null check, so it
        /// requires a request to be set.
        /// </summary>
        protected override double GetQuontityForGreeksCalculation => Request.Quantity;
        /// <summary>
        /// Decides column 34: strategy rows use their StrategyId, all others use the shared paper
        /// constant.
        /// </summary>
        public bool IsStrategyItem => Request.StrategyId != null;
        /// <summary>
        /// Price used for greeks depends on the order behavior: Market uses the live side quote,
        /// Stop uses the trigger price, Limit and StopLimit use the limit price, and OTO or any
        /// other behavior gives NaN. A missing request or order type also gives NaN.
        /// </summary>
        protected override double GetPriceForGreeksCalculation
        {
            get
            {
                if (Request == null)
                    return double.NaN;

                if (Request.OrderType == null)
                    return double.NaN;

                switch (Request.OrderType.Behavior)
                {
                    case OrderTypeBehavior.Market:
                        return CurrentPrice;
                    case OrderTypeBehavior.Stop:
                        return Request.TriggerPrice;
                    case OrderTypeBehavior.Limit:
                    case OrderTypeBehavior.StopLimit:
                        return Request.Price;
                    case OrderTypeBehavior.OTO:
                    default:
                        return double.NaN;
                }
            }
        }

        /// <summary>
        /// CurrentPrice uses the bid for buys and the ask otherwise, while PaperOpenPrice does the
        /// reverse. With bid 1.10 and ask 1.12, a buy gets CurrentPrice 1.10 and PaperOpenPrice
        /// 1.12. A missing symbol or quote falls back to NaN.
        /// </summary>
        private double CurrentPrice => (Request.Side == Side.Buy ? Request.Symbol?.Bid : Request.Symbol?.Ask) ?? double.NaN;
        private double PaperOpenPrice => (Request.Side == Side.Sell ? Request.Symbol?.Bid : Request.Symbol?.Ask) ?? double.NaN;


        public PaperPositionTableItem(PaperModifyRequest request)
        {
            Request = request;
        }

        /// <summary>
        /// Columns without a case, such as 0, 16, 18 to 20 and 23, return a null raw value and null
        /// text. A null request returns (null, null) before any column is examined.
        /// </summary>
        public override (object value, string formatted) GetCellValue(int columnIndex, bool RequireFormattedValue = true, bool showUnit = true)
        {
            string textValue = null;
            object rawValue = null;

            if (Request == null)
                return (rawValue, textValue);
            switch (columnIndex)
            {
                case 1:
                    if (Request.Symbol != null)
                        rawValue = Request.Symbol.Name;

                    break;
                case 2:
                    if (Request.Symbol != null)
                        rawValue = Request.Symbol.Description;

                    break;
                case 3:
                    if (Request.Symbol != null)
                        rawValue = Request.Symbol.SymbolType;


                    break;
                case 4:
                    // When there is no symbol or no expiration, the value is NaN so that the
                    // fallback below renders it as empty text.
                    if (Request.Symbol != null && Request.Symbol.ExpirationDate != default(DateTime))
                    {
                        rawValue = Request.Symbol.ExpirationDate.ToShortDateString();
                    }
                    else
                    {
                        rawValue = double.NaN;
                    }

                    break;
                case 5:
                    if (Request.Symbol != null)
                        rawValue = Request.Symbol.StrikePrice;
                    break;
                case 6:
                    rawValue = Request.Side;
                    break;

                case 7:
                    rawValue = Request.Quantity;
                    break;
                case 8:
                    // Market orders have no meaningful limit price, so the open price from the
                    // opposite side of the quote is shown instead.
                    double price = Request.Price;
                    if (Request.OrderType != null && Request.OrderType.Behavior == OrderTypeBehavior.Market)
                        price = PaperOpenPrice;
                    rawValue = price;
                    textValue = Request.Symbol?.FormatPrice(price) ?? string.Empty;
                    break;
                case 9:
                    // Column 9 and the P&L-style columns 10 to 15 have no meaning for an unplaced
                    // order, so they show blank text over a zero raw value.
                    rawValue = 0d;
                    textValue = string.Empty;
                    break;
                case 10:
                case 11:
                case 12:
                case 13:
                case 14:
                case 15:
                    rawValue = 0d;
                    textValue = string.Empty;
                    break;
                case 17:
                    // Text is built only when the value is not NaN, which also means Symbol is
                    // non-null at that point. A NaN value leaves the text null for the fallback.
                    var value = Request.Symbol?.CalculateValue(Request.Side, GetPriceForGreeksCalculation, Request.Quantity) ?? double.NaN;
                    rawValue = value;
                    if (!double.IsNaN(value))
                        textValue = Request.Symbol.QuotingCurrency?.FormatPriceWithCurrency(value);
                    break;
                case 21:
                    rawValue = Request.OrderTypeId;
                    // Raw value is the order type id; the text comes from OrderType.Format using
                    // the request's connection and position ids.
                    textValue = OrderType.Format(Request.OrderTypeId, Request.ConnectionId, Request.PositionId, null);
                    break;
                case 22:
                    rawValue = Request.TriggerPrice;
                    textValue = Request.Symbol?.FormatPrice(Request.TriggerPrice) ?? string.Empty;
                    break;
                case 24:
                    // Implied volatility is stored as a fraction and shown as a percentage: 0.25
                    // is multiplied to 25, formatted with two decimals and given a % suffix.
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
                case 29:
                    rawValue = Rho;
                    if (!double.IsNaN(Rho))
                        textValue = OptionAnalyticsUtils.FormatGreek(Rho);
                    break;
                case 30:
                    if (Request.Symbol != null && Request.Symbol.ExpirationDate != default(DateTime))
                    {
                        // Days to expiry when an expiration exists; otherwise the raw value is the
                        // int 0 with empty text, so the fallback is skipped.
                        rawValue = OptionMath.CalculateDaysToExpire(Request.Symbol.ExpirationDate);
                    }
                    else
                    {
                        rawValue = 0;
                        textValue = string.Empty;
                    }
                    break;
                case 31:
                    rawValue = Request.IsSelected;
                    break;
                case 32:
                    // Columns 32 and 33 carry uppercase localized captions for the row's place and
                    // remove actions.
                    rawValue = loc._("Place").ToUpper();
                    break;
                case 33:
                    rawValue = loc._("Remove").ToUpper();
                    break;
                case 34:
                    // Grouping key: the strategy id for strategy items, the shared paper constant
                    // otherwise.
                    rawValue = IsStrategyItem ? Request.StrategyId : PAPER_POSITION_SORTED_NAME;
                    break;
            }


            // Fallback applies only when no case set text. A double that passes IsNanOrDefault
            // becomes empty text, and any other value uses ToString, so column 7 with quantity 5
            // shows "5".
            if (RequireFormattedValue && textValue == null && rawValue != null)
            {
                if (rawValue is double && ((double)rawValue).IsNanOrDefault())
                {
                    textValue = string.Empty;
                }
                else
                {
                    textValue = rawValue.ToString();
                }
            }

            return (rawValue, textValue);
        }

        /// <summary>
        /// Replaces only the request reference; event subscriptions on the symbol are left
        /// unchanged.
        /// </summary>
        internal void UpdateData(PaperModifyRequest obj)
        {
            Request = obj;
        }

        /// <summary>
        /// Does nothing without a symbol. Calling it twice attaches the handler twice to each
        /// event, because C# events allow duplicate handlers.
        /// </summary>
        public virtual void Subscribe()
        {
            if (Request == null || Request.Symbol == null)
                return;

            Request.Symbol.NewLast += NewQuoteOnSymbol;
            Request.Symbol.NewQuote += NewQuoteOnSymbol;
            Request.Symbol.NewDayBar += NewQuoteOnSymbol;

            isSubscribed = true;
        }

        /// <summary>
        /// Detaches from whatever symbol the request holds now, so it must run before that symbol
        /// is replaced.
        /// </summary>
        public virtual void Unsubscribe() 
        {
            if (Request != null && Request.Symbol != null && isSubscribed)
            {
                Request.Symbol.NewLast -= NewQuoteOnSymbol;
                Request.Symbol.NewQuote -= NewQuoteOnSymbol;
                Request.Symbol.NewDayBar -= NewQuoteOnSymbol;
            }
        }

        /// <summary>
        /// The order matters: unsubscribing first removes the handlers from the old symbol, and
        /// subscribing afterwards attaches them to the new one. Request must not be null.
        /// </summary>
        public void ChangeSymbol(Symbol symbol)
        {
            Unsubscribe();
            Request.Symbol = symbol;
            Subscribe();
        }

        /// <summary>
        /// One handler serves all three symbol events; it ignores its arguments and just asks the
        /// row to refresh.
        /// </summary>
        private void NewQuoteOnSymbol(Symbol symbol, MessageQuote quote)
        {
            OnUpdate();
        }


        /// <summary>
        /// Detaches the symbol handlers before the base class disposes.
        /// </summary>
        public override void Dispose()
        {
            Unsubscribe();
            base.Dispose();
        }
    }
}
