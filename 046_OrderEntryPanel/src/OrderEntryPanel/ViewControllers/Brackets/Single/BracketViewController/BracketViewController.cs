/*
 * Drives one stop-loss or take-profit input of the order entry panel, bound to an HTML element
 * through a BracketView, with an IBracketBehavior supplying side-specific rules, directions and
 * holder creation. Changes to symbol, account, order type, side, price or quantity pass through
 * setters that re-check rule permission (which sets Visible), reload the spinner format and value
 * from the current SlTpHolder, and flag a recalculation. The flagged work runs on the next
 * OnTimerTick while visible, turning Value into a ticks-or-price label and a net PnL estimate.
 * Call Initialize before Populate, and Dispose to drop the quote subscription.
 */
using System;
using System.Linq;
using System.Windows.Input;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Commands;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using OrderEntryPanel.ViewControllers.Brackets.Single.Behaviors;

namespace OrderEntryPanel.ViewControllers.Brackets.Single.BracketViewController
{
    public class BracketViewController : BindableEntity, IBracketViewController
    {
        private Symbol symbol;
        private Account account;
        private OrderType orderType;
        private Side side;
        private double quantity;
        private double price;
        private double triggerPrice;
        private double value;
        private bool isTrailing;
        private bool isTrailingAllowed;
        private SlTpHolder bracket;
        private bool visible;
        private bool show;
        private decimal maximum;
        private decimal minimum;
        private decimal increment;
        private int decimalPlaces;
        private PnLItem pnl;
        private string ticksText;

        [Bindable("symbol")]
        public Symbol Symbol
        {
            get => this.symbol;
            set
            {
                // Captured before SetValue so the quote handler can move from the old symbol to
                // the new one; SetValue returns false when nothing changed, ending the setter.
                var oldSymbol = this.Symbol;
                if (!this.SetValue(ref this.symbol, value, propertyName: nameof (Symbol)))
                    return;
                if (oldSymbol != null)
                    oldSymbol.NewQuote -= new QuoteHandler(this.SymbolOnNewQuote);
                if (this.Symbol != null)
                    this.Symbol.NewQuote += new QuoteHandler(this.SymbolOnNewQuote);
                // Permission comes first because it sets Visible, and PopulateBracket does nothing
                // while hidden.
                this.CheckIsAllowed();
                this.PopulateBracket(this.Bracket);
                this.CallRecalculate();
            }
        }

        [Bindable("account")]
        public Account Account
        {
            get => this.account;
            set
            {
                if (!this.SetValue(ref this.account, value, propertyName: nameof (Account)))
                    return;
                // No explicit recalculation flag: PopulateBracket sets it when it runs.
                this.CheckIsAllowed();
                this.PopulateBracket(this.Bracket);
            }
        }

        [Bindable("orderType")]
        public OrderType OrderType
        {
            get => this.orderType;
            set
            {
                if (!this.SetValue(ref this.orderType, value, propertyName: nameof (OrderType)))
                    return;
                this.CheckIsAllowed();
                this.PopulateBracket(this.Bracket);
            }
        }

        [Bindable("side")]
        public Side Side
        {
            get => this.side;
            set
            {
                if (!this.SetValue(ref this.side, value, propertyName: nameof (Side)))
                    return;
                // Side only changes the direction and reference quote, so the stored Value stays
                // and just the labels are refreshed.
                this.CallRecalculate();
            }
        }

        [Bindable("quantity")]
        public double Quantity
        {
            get => this.quantity;
            set
            {
                if (!this.SetValue(ref this.quantity, value, propertyName: nameof (Quantity)))
                    return;
                this.CallRecalculate();
            }
        }

        [Bindable("price")]
        public double Price
        {
            get => this.price;
            set
            {
                if (!this.SetValue(ref this.price, value, propertyName: nameof (Price)))
                    return;
                this.CallRecalculate();
            }
        }

        [Bindable("triggerPrice")]
        public double TriggerPrice
        {
            get => this.triggerPrice;
            set
            {
                if (!this.SetValue(ref this.triggerPrice, value, propertyName: nameof (TriggerPrice)))
                    return;
                this.CallRecalculate();
            }
        }

        [Bindable("value")]
        public double Value
        {
            get => this.value;
            set
            {
                if (!this.SetValue(ref this.value, value, propertyName: nameof (Value)))
                    return;
                // Skipped while PopulateBracket copies a holder into Value, since otherwise the
                // copy would build another holder and start another populate pass; with no holder,
                // Value is just the pending default.
                if (this.Bracket == null || this.isBracketPopulatingNow)
                    return;
                // Holders are rebuilt, not edited: the new value keeps the current measurement and
                // trailing flag.
                this.Bracket = behavior.CreateBracket(this.Value, this.Bracket.PriceMeasurement, this.Bracket.IsTrailing);
                this.CallRecalculate();
            }
        }
        
        /// <summary>
        /// True only inside PopulateBracket's try block; it makes the Value and IsTrailing setters
        /// leave the holder alone.
        /// </summary>
        private bool isBracketPopulatingNow;

        [Bindable("isTrailing")]
        public bool IsTrailing
        {
            get => this.isTrailing;
            set
            {
                if (!this.SetValue(ref this.isTrailing, value, propertyName: nameof (IsTrailing)))
                    return;
                if (this.Bracket == null || this.isBracketPopulatingNow)
                    return;
                // Trailing on forces Offset; trailing off falls back to position mode, the order
                // type or the connection default. A null result means no single measurement
                // applies, and the holder is kept.
                PriceMeasurement? priceMeasurement = BracketViewController.FindPriceMeasurement(this.Symbol, this.Account, this.OrderType, this.CalculateForPosition, this.IsTrailing);
                if (!priceMeasurement.HasValue)
                    return;
                // The old value is dropped because it may be in the other unit; the default is 1
                // tick for Offset, or a price one tick step away otherwise.
                this.Bracket = behavior.CreateBracket(this.CalculateDefaultValue(), priceMeasurement.Value, this.IsTrailing);
            }
        }

        [Bindable("isTrailingAllowed")]
        public bool IsTrailingAllowed
        {
            get => this.isTrailingAllowed;
            set => this.SetValue(ref this.isTrailingAllowed, value, propertyName: nameof (IsTrailingAllowed));
        }

        [Bindable("bracket")]
        public SlTpHolder Bracket
        {
            get => this.bracket;
            set
            {
                if (!this.SetValue(ref this.bracket, value, propertyName: nameof (Bracket)))
                    return;
                // Assigning a holder, null included, reformats the spinner and reloads Value from
                // it.
                this.PopulateBracket(this.Bracket);
            }
        }

        [Bindable("visible")]
        public bool Visible
        {
            get => this.visible;
            set
            {
                if (!this.SetValue(ref this.visible, value, propertyName: nameof (Visible)))
                    return;
                // Pushes the new visibility straight into the HTML element.
                this.UpdateVisibility();
            }
        }

        [Bindable("show")]
        public bool Show
        {
            get => this.show;
            set
            {
                if (!this.SetValue(ref this.show, value, propertyName: nameof (Show)))
                    return;
                this.CheckIsAllowed();
            }
        }

        [Bindable("maximum")]
        public decimal Maximum
        {
            get => this.maximum;
            set => this.SetValue(ref this.maximum, value, propertyName: nameof (Maximum));
        }

        [Bindable("minimum")]
        public decimal Minimum
        {
            get => this.minimum;
            set => this.SetValue(ref this.minimum, value, propertyName: nameof (Minimum));
        }

        [Bindable("increment")]
        public decimal Increment
        {
            get => this.increment;
            set => this.SetValue(ref this.increment, value, propertyName: nameof (Increment));
        }

        [Bindable("decimalPlaces")]
        public int DecimalPlaces
        {
            get => this.decimalPlaces;
            set => this.SetValue(ref this.decimalPlaces, value, propertyName: nameof (DecimalPlaces));
        }

        [Bindable("netPnl")]
        public PnLItem Pnl
        {
            get => this.pnl;
            set => this.SetValue(ref this.pnl, value, propertyName: nameof (Pnl));
        }

        [Bindable("ticks")]
        public string TicksText
        {
            get => this.ticksText;
            set => this.SetValue(ref this.ticksText, value, propertyName: nameof (TicksText));
        }

        /// <summary>
        /// Bound to the view's checkbox; its parameter is the CheckBoxViewController that changed.
        /// </summary>
        [Bindable("command")]
        private ICommand CheckedChangedCommand { get; }

        /// <summary>
        /// When set, the bracket is measured in absolute prices and priced from the current bid or
        /// ask instead of the order's price.
        /// </summary>
        public bool CalculateForPosition { get; set; }

        public BracketViewController(IHtmlBindable browser, string elementId, IBracketBehavior behavior)
        {
            CheckedChangedCommand = new BindingCommand((Action<object>) this.OnCheckedChanged);
            view = new BracketView(browser, behavior, elementId);
            this.browser = browser;
            this.elementId = elementId;
            this.behavior = behavior;
            // Setting Show runs CheckIsAllowed; with no symbol yet, Visible stays false.
            this.Show = true;
        }

        private readonly BracketView view;
        private readonly IHtmlBindable browser;
        private readonly string elementId;
        private readonly IBracketBehavior behavior;

        public void Initialize()
        {
            // The view is initialized before it receives this controller as binding context.
            this.view.Initialize();
            this.view.BindingContext = (IBindableEntity) this;
        }

        public void Populate()
        {
            // Order matters: permission sets Visible, visibility reaches the HTML, and only a
            // visible controller populates.
            this.CheckIsAllowed();
            this.UpdateVisibility();
            this.PopulateBracket(this.Bracket);
        }

        public void Localize()
        {
            this.view.Localize();
        }

        public void Dispose()
        {
            // Only the current symbol holds the handler, because the Symbol setter moves it on
            // each change.
            var symbol = this.Symbol;
            if (symbol != null)
                symbol.NewQuote -= new QuoteHandler(this.SymbolOnNewQuote);
            this.view?.Dispose();
        }

        /// <summary>
        /// Set by CallRecalculate, so many property changes within one tick collapse into a single
        /// Recalculate.
        /// </summary>
        private bool needRecalculate;

        public void OnTimerTick()
        {
            // The flag survives while hidden, so a pending recalculation runs once the controller
            // becomes visible.
            if (!this.Visible)
                return;
            if (this.needRecalculate)
            {
                this.needRecalculate = false;
                this.Recalculate();
            }
        }

        private void PopulateBracket(SlTpHolder bracket)
        {
            // Hidden controllers and missing or deleted symbols are skipped; Populate or a later
            // property change repeats the work.
            if (!this.Visible || this.Symbol == null || this.Symbol.State == BusinessObjectState.Deleted)
                return;
            if (bracket != null)
            {
                try
                {
                    this.isBracketPopulatingNow = true;
                    // Offset values are whole ticks; absolute values use the tick size found at
                    // the holder's price.
                    if (bracket.PriceMeasurement == PriceMeasurement.Offset)
                        this.FormatForTicks();
                    else
                        this.FormatForAbsolute(bracket.Price);
                    this.Value = bracket.Price;
                    this.IsTrailing = bracket.IsTrailing;
                }
                finally
                {
                    this.isBracketPopulatingNow = false;
                }
            }
            else
            {
                // With no holder the spinner still shows the default, so checking the box creates
                // the holder from it. A null measurement takes the absolute branch.
                var defaultValue = this.CalculateDefaultValue();
                if (FindPriceMeasurement(Symbol, Account, OrderType, CalculateForPosition, IsTrailing) == PriceMeasurement.Offset)
                {
                    FormatForTicks();
                    this.Value = defaultValue;
                }
                else
                {
                    FormatForAbsolute(defaultValue);
                    this.Value = defaultValue;
                }
            }
            this.CallRecalculate();
        }

        private double CalculateDefaultValue()
        {
            // Example: an absolute buy stop loss takes the reference price (NaN counted as 0) and
            // passes it with direction -1 to CalculatePrice, one tick below; take profit passes
            // +1. Offset mode simply defaults to 1 tick.
            PriceMeasurement? measurement = FindPriceMeasurement(Symbol, Account, OrderType, CalculateForPosition, IsTrailing);
            if (measurement == PriceMeasurement.Offset)
                return 1.0;
            var priceForRisks = this.GetOrderPriceForRisks();
            var ticksDirection = this.behavior.GetTicksDirection(this.Side);
            priceForRisks = this.Symbol.CalculatePrice(CoreMath.ProcessNaN(priceForRisks, 0d), ticksDirection);
            return priceForRisks;
        }

        private void Recalculate()
        {
            if (!this.Visible || this.Bracket == null || this.Symbol == null || this.OrderType == null)
                return;
            var priceForRisks = this.GetOrderPriceForRisks();
            // Trailing counts as Offset here: Value is a tick count, signed by the side's
            // direction and turned into a price from the reference price, and TicksText then shows
            // that price.
            if (this.Bracket.PriceMeasurement == PriceMeasurement.Offset || this.IsTrailing)
            {
                var num = this.behavior.GetTicksDirection(this.Side) * this.Value;
                var price = this.Symbol.CalculatePrice(CoreMath.ProcessNaN(priceForRisks, 0d), num);
                this.TicksText = this.Symbol.FormatPrice(price);
                this.RecalculatePnl(price);
            }
            else
            {
                // Absolute mode: Value is a price, and the label shows its tick distance from the
                // reference price, or N/A when that distance is NaN.
                var num = this.behavior.CalculateTicks(this.Side, this.Symbol, this.Value, priceForRisks);
                if (double.IsNaN(num))
                    this.TicksText = "N/A";
                else
                    this.TicksText = this.Symbol.FormatOffset(num, "ticks");
                this.RecalculatePnl(this.Value);
            }
        }

        private void RecalculatePnl(double closePrice)
        {
            double parameterPrice;
            // Open price for PnL: market orders use the ask for buys and the bid for sells, stop
            // orders the trigger price, all others the limit price. A null PnL result leaves Pnl
            // null.
            switch (this.OrderType.Behavior)
            {
                case OrderTypeBehavior.Market:
                    parameterPrice = this.Side == Side.Buy ? this.Symbol.Ask : this.Symbol.Bid;
                    break;
                case OrderTypeBehavior.Stop:
                    parameterPrice = this.TriggerPrice;
                    break;
                default:
                    parameterPrice = this.Price;
                    break;
            }
            double openPrice = parameterPrice;
            this.Pnl = Core.Instance.CalculatePnL(new PnLRequestParameters()
            {
                Account = this.Account,
                Symbol = this.Symbol,
                OpenPrice = openPrice,
                ClosePrice = closePrice,
                Quantity = this.Quantity,
                Side = this.Side
            })?.NetPnL;
        }

        private void OnCheckedChanged(object obj)
        {
            // Ignored unless the sender is a checkbox controller; a null measurement also ignores
            // unchecking.
            if (!(obj is CheckBoxViewController checkBoxViewController))
                return;
            PriceMeasurement? priceMeasurement = BracketViewController.FindPriceMeasurement(this.Symbol, this.Account, this.OrderType, this.CalculateForPosition, this.IsTrailing);
            if (!priceMeasurement.HasValue)
                return;
            if (checkBoxViewController.Checked)
            {
                // An existing holder is kept, so a repeated check event doesn't reset the entered
                // value.
                if (this.Bracket != null)
                    return;
                this.Bracket = this.behavior.CreateBracket(this.Value, priceMeasurement.Value, this.IsTrailing);
            }
            else
                this.Bracket = (SlTpHolder) null;
        }

        private void SymbolOnNewQuote(Symbol symbol, Quote quote)
        {
            // Only market and stop-limit order types re-flag recalculation on each quote; a null
            // order type does nothing.
            var orderBehavior = this.OrderType?.Behavior;
            if (orderBehavior == OrderTypeBehavior.Market || orderBehavior == OrderTypeBehavior.StopLimit)
                this.CallRecalculate();
        }

        private void CheckIsAllowed()
        {
            // Starts true, so an exception before any assignment leaves it true; the catch
            // swallows the exception and finally still sets Visible.
            var isAllowed1 = true;
            try
            {
                // Symbol, account and, if present, order type must share one connection.
                if (this.Symbol == null || this.Account == null || this.Symbol.ConnectionId != this.Account.ConnectionId || this.OrderType != null && this.Symbol.ConnectionId != this.OrderType.ConnectionId)
                {
                    isAllowed1 = false;
                }
                else
                {
                    this.IsTrailingAllowed = this.behavior.IsTrailingAllowed(this.Symbol, this.Account, this.OrderType);
                    // Dropping trailing through the setter rebuilds the holder in a non-trailing
                    // measurement.
                    if (!this.IsTrailingAllowed && this.IsTrailing)
                        this.IsTrailing = false;
                    // While trailing, only the trailing rule decides; otherwise the plain allow
                    // rule does.
                    isAllowed1 = this.IsTrailing 
                        ? this.IsTrailingAllowed 
                        : this.behavior.IsAllowed(this.Symbol, this.Account, this.OrderType);
                }
            }
            catch
            {
            }
            finally
            {
                // Visible needs both the Show request and permission; its setter updates the HTML.
                this.Visible = this.Show && isAllowed1;
            }
        }

        private double GetOrderPriceForRisks()
        {
            // Position mode: buys reference the bid, sells the ask; a missing symbol gives NaN.
            if (this.CalculateForPosition)
                return (this.Side == Side.Buy ? this.Symbol?.Bid : this.Symbol?.Ask) ?? double.NaN;
            // Holds the ask for sells despite its name. A zero trigger or limit price counts as
            // not entered and falls back to this quote.
            double bid = this.Side == Side.Buy ? this.Symbol.Bid : this.Symbol.Ask;
            switch (this.OrderType?.Behavior)
            {
                case OrderTypeBehavior.Market:
                    return bid;
                case OrderTypeBehavior.Stop:
                    return this.TriggerPrice == 0.0 ? bid : this.TriggerPrice;
                default:
                    return this.Price == 0.0 ? bid : this.Price;
            }
        }

        private void CallRecalculate() => this.needRecalculate = true;

        private void FormatForTicks()
        {
            // Offset spinner: whole ticks from 1 up to int.MaxValue.
            this.Minimum = 1M;
            this.Maximum = (Decimal) int.MaxValue;
            this.Increment = 1M;
            this.DecimalPlaces = 0;
        }

        private void FormatForAbsolute(double price = double.NaN)
        {
            // Tick size can vary by price level, so the step at the given price is used; precision
            // falls back to the symbol's.
            var variableTick = this.Symbol.FindVariableTick(price);
            decimal num = (Decimal) variableTick.TickSize;
            int precision = variableTick.Precision ?? this.Symbol.Precision;
            this.Minimum = num;
            this.Maximum = (Decimal) int.MaxValue;
            this.Increment = num;
            this.DecimalPlaces = precision;
        }

        internal static PriceMeasurement? FindPriceMeasurement(
            Symbol symbol,
            Account account,
            OrderType orderType,
            bool calculateForPosition,
            bool isTrailing)
        {
            // Precedence: trailing always means Offset, position mode always Absolute, then the
            // order type's own setting.
            if (isTrailing)
                return new PriceMeasurement?(PriceMeasurement.Offset);
            if (calculateForPosition)
                return new PriceMeasurement?(PriceMeasurement.Absolute);
            if (orderType != null)
                return new PriceMeasurement?(orderType.SLTPPriceMeasurement);
            // Without an order type, the account's connection (else the symbol's) is asked for its
            // SLTP-capable order types. Example: one Offset and one Absolute type give null, and
            // no such types also give null.
            var idOrSymbol = account?.ConnectionId ?? symbol?.ConnectionId;
            var types = Core.Instance.Connections[idOrSymbol]?.BusinessObjects?.OrderTypes?.Where(type => type.Usage.HasFlag(OrderTypeUsage.SLTP)).ToList();
            var measurement = types?.FirstOrDefault()?.SLTPPriceMeasurement;
            if (measurement.HasValue && types.Any(x => x.SLTPPriceMeasurement != measurement.GetValueOrDefault()))
                return new PriceMeasurement?();
            return measurement;
        }

        /// <summary>
        /// Shows or hides the bound HTML element through the browser, according to Visible.
        /// </summary>
        private void UpdateVisibility() => this.browser.UpdateHtml(this.elementId, this.Visible ? HtmlAction.SetStyle : HtmlAction.Hide, "none");
    }
}
