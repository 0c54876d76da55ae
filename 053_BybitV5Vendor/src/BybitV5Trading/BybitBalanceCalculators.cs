/*
 * Calculates order sizes, order costs and balance links for the order entry form, and adds
 * exchange-specific order settings. BybitCalculatorBase tracks the request's symbol and account
 * and resubscribes to their update events when they change. On each update it refreshes the total
 * link and recalculates. Subclasses choose which assets the balance and total are counted in. The
 * margin calculators turn balance and leverage into a maximum order size using their contract's
 * cost formula, and the percent slider maps onto that maximum; the spot calculator maps the slider
 * onto the raw balance. The static CalculateOrderCost methods split an order into margin and fees
 * inside BybitOrderCostInfo.
 */
namespace BybitV5Trading
{
    using System;
    using BybitV5API.API;
    using BybitV5API.API.Models;
    using TradingPlatform.BusinessLayer;
    using BybitV5Vendor;

    /// <summary>
    /// Sizes inverse contracts: quantity is counted in quote units and converted to the product
    /// asset by dividing by price, so margin, fees and balance are all in the product asset.
    /// </summary>
    internal class BybitInverseMarginCalculator : BybitMarginCalculatorBase
    {
        public BybitInverseMarginCalculator(ISymbolLookup vendor) : base(vendor)
        {
        }

        /// <summary>
        /// Converts through decimal so the quotient avoids binary rounding; for example, quantity
        /// 1000 at fill price 50000 gives 0.02. A zero fill price throws on decimal division, and a
        /// NaN or infinite double throws on the decimal cast.
        /// </summary>
        protected override double CalculateTotal(double quantity, double fillPrice)
        {
            return (double)((decimal)quantity / (decimal)fillPrice);
        }

        /// <summary>
        /// Inverse of CalculateTotal: total 0.02 at fill price 50000 gives quantity 1000.
        /// </summary>
        protected override double CalculateQuantity(double total, double fillPrice)
        {
            return (double)((decimal)total * (decimal)fillPrice);
        }

        /// <summary>
        /// Divides the balance by the cost of one contract, using the same three terms as
        /// CalculateOrderCost. With price 50000, leverage 10 and fee 0.00075, that cost is 0.000002
        /// + 0.000000015 + 0.0000000165 = 0.0000020315, so a balance of 0.01 gives about 4922
        /// contracts.
        /// </summary>
        protected override double CalculateMaxOrderSize(BybitSymbol symbol, ref double balance, ref double leverage, ref double price)
        {
            // DefaultTakerFeeRate stands in when the symbol carries no taker fee rate of its own.
            double feeRate = symbol.TakerFeeRate.GetValueOrDefault(DefaultTakerFeeRate);
            return balance / (1.0 / (price * leverage) + 1.0 / price * feeRate + 1.0 / (price * leverage / (leverage + 1.0)) * feeRate);
        }

        protected override void UpdateAssets()
        {
            // Inverse margin is held in the product asset whatever the side, so balance and total
            // share one asset and the margin base's percent and link paths stay active.
            BalanceAsset = GetBalanceAsset(RequestParameters);

            TotalAsset = BalanceAsset;
        }

        internal static Asset GetBalanceAsset(OrderRequestParameters parameters) => parameters.Symbol.Product;

        /// <summary>
        /// Worked example: quantity 1000, price 50000, leverage 10, fee 0.00075 gives initMargin
        /// 0.002, feeToOpen 0.000015, bankruptcy price about 45454.55, feeToClose 0.0000165,
        /// orderCost 0.0020315 and orderValue 0.02.
        /// </summary>
        internal static BybitOrderCostInfo CalculateOrderCost(OrderRequestParameters parameters, BybitSymbol symbol)
        {
            double price = BybitMarginCalculatorBase.GetOrderPrice(parameters);
            // A missing leverage becomes 0 here rather than stopping the calculation.
            double leverage = BybitMarginCalculatorBase.GetLeverage(symbol, parameters.Side).GetValueOrDefault();
            double feeRate = symbol.TakerFeeRate.GetValueOrDefault(DefaultTakerFeeRate);
            double initMargin = parameters.Quantity / (price * leverage);
            double feeToOpen = parameters.Quantity / price * feeRate;
            // The bankruptcy price for an inverse contract is price·L/(L+1); at 10x this is 10/11
            // of the entry price.
            double bankruptcyPrice = price * leverage / (leverage + 1.0);
            // The closing fee is charged on the value at the bankruptcy price, so it slightly
            // exceeds the opening fee.
            double feeToClose = parameters.Quantity / bankruptcyPrice * feeRate;
            double orderCost = initMargin + feeToOpen + feeToClose;
            double orderValue = parameters.Quantity / price;

            // The arguments follow the constructor's order, which puts the bankruptcy price before
            // feeToClose, unlike the field order.
            return new BybitOrderCostInfo(
              initMargin,
              feeToOpen,
              bankruptcyPrice,
              feeToClose,
              leverage,
              orderCost,
              orderValue);
        }
    }

    /// <summary>
    /// Sizes linear contracts: quantity is in the product asset and value is quantity times price,
    /// so margin and balance are in the quoting currency.
    /// </summary>
    internal class BybitLinearMarginCalculator : BybitMarginCalculatorBase
    {
        public BybitLinearMarginCalculator(ISymbolLookup vendor) : base(vendor)
        {
        }

        /// <summary>
        /// For example, quantity 2 at fill price 100 gives total 200; the decimal round-trip keeps
        /// the product exact for such inputs.
        /// </summary>
        protected override double CalculateTotal(double quantity, double fillPrice)
        {
            return (double)((decimal)quantity * (decimal)fillPrice);
        }

        protected override double CalculateQuantity(double total, double fillPrice)
        {
            return (double)((decimal)total / (decimal)fillPrice);
        }

        /// <summary>
        /// Cost per unit combines margin, the opening fee and the closing fee at the bankruptcy
        /// price. With price 100, leverage 10 and fee 0.00075 it is 10 + 0.075 + 0.0675 = 10.1425,
        /// so a balance of 1000 gives about 98.59 units, matching CalculateOrderCost divided by
        /// quantity.
        /// </summary>
        protected override double CalculateMaxOrderSize(BybitSymbol symbol, ref double balance, ref double leverage, ref double price)
        {
            double feeRate = symbol.TakerFeeRate.GetValueOrDefault(DefaultTakerFeeRate);

            double costPerUnit = price / leverage + price * feeRate + price * (1.0 - 1.0 / leverage) * feeRate;
            return balance / costPerUnit;
        }

        protected override void UpdateAssets()
        {
            // Linear margin uses the quoting currency on both sides, so balance and total are the
            // same asset.
            BalanceAsset = GetBalanceAsset(RequestParameters);

            TotalAsset = BalanceAsset;
        }

        internal static Asset GetBalanceAsset(OrderRequestParameters parameters) => parameters.Symbol.QuotingCurrency;

        /// <summary>
        /// Worked example: quantity 2, price 100, leverage 10, fee 0.00075 gives initMargin 20,
        /// feeToOpen 0.15, bankruptcy price 90, feeToClose 0.135, orderCost 20.285 and orderValue
        /// 200.
        /// </summary>
        internal static BybitOrderCostInfo CalculateOrderCost(OrderRequestParameters parameters, BybitSymbol symbol)
        {
            double price = BybitMarginCalculatorBase.GetOrderPrice(parameters);
            double leverage = BybitMarginCalculatorBase.GetLeverage(symbol, parameters.Side).GetValueOrDefault();
            double feeRate = symbol.TakerFeeRate.GetValueOrDefault(DefaultTakerFeeRate);
            double initMargin = parameters.Quantity * price / leverage;
            double feeToOpen = parameters.Quantity * price * feeRate;
            // The linear bankruptcy price is price·(1 − 1/L), so at 10x it sits 10% below the
            // entry price.
            double bankruptcyPrice = price * (1.0 - 1.0 / leverage);
            double feeToClose = parameters.Quantity * bankruptcyPrice * feeRate;
            double orderCost = initMargin + feeToOpen + feeToClose;
            double orderValue = parameters.Quantity * price;

            return new BybitOrderCostInfo(
              initMargin,
              feeToOpen,
              bankruptcyPrice,
              feeToClose,
              leverage,
              orderCost,
              orderValue);
        }
    }

    /// <summary>
    /// Spot sizing without leverage: the spendable asset depends on the side, while the total is
    /// kept in the quoting currency.
    /// </summary>
    internal class BybitSpotCalculator : BybitCalculatorBase
    {
        public BybitSpotCalculator(ISymbolLookup vendor) : base(vendor)
        {
        }

        /// <summary>
        /// Falls back to the base conversion until both the symbol and the total asset are known.
        /// Otherwise it divides by price for a quote-valued total, so total 500 at price 25000
        /// gives quantity 0.02.
        /// </summary>
        protected override double CalculateQuantity(double total, double fillPrice)
        {
            if (TotalAsset == null ||
                CurrentSymbol == null)
            {
                return base.CalculateQuantity(
                  total,
                  fillPrice);
            }

            if (TotalAsset == CurrentSymbol.Product)
            {
                return total * fillPrice;
            }
            return total / fillPrice;
        }

        /// <summary>
        /// Mirrors CalculateQuantity: quantity 0.02 at price 25000 gives total 500 when the total
        /// is quote-valued.
        /// </summary>
        protected override double CalculateTotal(double quantity, double fillPrice)
        {
            if (TotalAsset == null ||
                CurrentSymbol == null)
            {
                return base.CalculateTotal(
                  quantity,
                  fillPrice);
            }

            if (TotalAsset == CurrentSymbol.Product)
            {
                return quantity / fillPrice;
            }
            return quantity * fillPrice;
        }

        /// <summary>
        /// Returns null when no balance asset is chosen yet or the vendor has no value for it, and
        /// callers treat null as nothing to show.
        /// </summary>
        protected override double? GetAvailableBalance()
        {
            if (BalanceAsset == null)
            {
                return null;
            }

            if (vendor.TryGetAssetValue(CurrentSymbol, BalanceAsset, out double balance))
            {
                return balance;
            }

            return null;
        }

        /// <summary>
        /// On a buy the balance and total are both quote, so the whole balance fills the total. On
        /// a sell the balance is in the product, so it fills the quantity instead.
        /// </summary>
        protected override void OnLinkAction(object obj)
        {
            if (GetAvailableBalance() is double balance)
            {
            }
            else
            {
                return;
            }

            if (TotalAsset == BalanceAsset)
            {
                UpdateTotal(balance, SettingItemValueChangingReason.Manually);
                return;
            }

            UpdateQuantity(balance, SettingItemValueChangingReason.Manually);
        }

        /// <summary>
        /// Takes the slider percent of the available balance and writes it into one field. Each
        /// later field is read back through the getters instead of reusing the local value, so it
        /// is derived from what the previous update stored.
        /// </summary>
        protected override void OnPercentChanged()
        {
            if (GetAvailableBalance() is double balance &&
                GetSliderPercent() is double percent)
            {
            }
            else
            {
                return;
            }

            if (TotalAsset == BalanceAsset)
            {
                double quantity = balance * percent / 100.0;

                UpdateQuantity(quantity);

                UpdateTotal(GetQuantity());
                UpdateRisk(GetQuantity());
                UpdateRiskPercent(GetRisk());
                return;
            }

            double total = balance * percent / 100.0;

            UpdateTotal(total);
            UpdateQuantity(GetTotal());
            UpdateRisk(GetQuantity());
            UpdateRiskPercent(GetRisk());
        }

        /// <summary>
        /// Converts the current value into the slider position in hundredths of a percent: a total
        /// of 250 against a balance of 1000 gives 250·10000/1000 = 2500, which is 25.00%. A zero
        /// balance is replaced by 1 to avoid dividing by zero, and the ulong cast truncates any
        /// fraction.
        /// </summary>
        protected override ulong CalculateSliderStep()
        {
            if (GetAvailableBalance() is double balance)
            {
            }
            else
            {
                return base.CalculateSliderStep();
            }

            if (balance == 0.0)
            {
                balance = 1.0;
            }

            if (TotalAsset == BalanceAsset)
            {
                double? totalStep = GetTotal() * 100.0 * 100.0 / balance;
                return (ulong)totalStep.Value;
            }

            double? quantityStep = GetQuantity() * 100.0 * 100.0 / balance;
            return (ulong)quantityStep.Value;
        }

        /// <summary>
        /// Changing side swaps the spendable asset between quote and product, so the assets must be
        /// chosen again, not just recalculated.
        /// </summary>
        protected override void OnSideChanged()
        {
            UpdateAssets();
        }

        protected override string GetTotalLinkText()
        {
            if (GetAvailableBalance() is double balance)
            {
            }
            else
            {
                return base.GetTotalLinkText();
            }

            // The link shows the balance in the balance asset, so on a sell it is expressed in the
            // product.
            return BalanceAsset?.FormatPriceWithCurrency(
              balance,
              true);
        }

        /// <summary>
        /// Runs from the CurrentSymbol setter, including when the symbol is cleared, so the null
        /// guard lets disposal pass without touching RequestParameters.
        /// </summary>
        protected override void UpdateAssets()
        {
            if (CurrentSymbol == null)
            {
                return;
            }

            if (RequestParameters.Side == Side.Buy)
            {
                BalanceAsset = CurrentSymbol.QuotingCurrency;
            }
            else
            {
                BalanceAsset = CurrentSymbol.Product;
            }

            TotalAsset = CurrentSymbol.QuotingCurrency;

            // The link and the recalculation run after both assets are set, because
            // GetTotalLinkText and the conversions read them.
            UpdateTotalLink();

            Recalculate();
        }
    }

    /// <summary>
    /// Shared state for all Bybit calculators: the current symbol, its resolved BybitSymbol, the
    /// account, and the balance and total assets that subclasses fill in.
    /// </summary>
    internal abstract class BybitCalculatorBase : CryptoBalanceCalculator
    {
        protected readonly ISymbolLookup vendor;
        private Symbol currentSymbol;
        private CryptoAccount currentAccount;
        private BybitSymbol bybitSymbol;
        private Asset balanceAsset;
        private Asset totalAsset;

        protected abstract double? GetAvailableBalance();

        protected abstract void UpdateAssets();

        protected Symbol CurrentSymbol
        {
            get => currentSymbol;
            // The equality check stops a second subscription to the same symbol. The old handler
            // is removed before the field changes, so no stale symbol keeps calling back.
            private set
            {
                if (currentSymbol == value)
                {
                    return;
                }

                if (currentSymbol != null)
                {
                    currentSymbol.Updated -= OnSymbolUpdated;
                }

                currentSymbol = value;

                if (currentSymbol != null)
                {
                    currentSymbol.Updated += OnSymbolUpdated;
                    // BybitSymbol is resolved before UpdateAssets runs, so anything it triggers
                    // sees the matching exchange data. An unknown symbol leaves it null.
                    if (vendor.TryGetBybitSymbol(CurrentSymbol, out BybitSymbol symbol))
                    {
                        BybitSymbol = symbol;
                    }
                    else
                    {
                        BybitSymbol = null;
                    }

                }

                // This also runs when the symbol is set to null, so every UpdateAssets override
                // must tolerate a missing symbol.
                UpdateAssets();
            }
        }

        protected CryptoAccount CurrentAccount
        {
            get => currentAccount;
            // Same resubscription pattern as CurrentSymbol, so balance updates from a replaced
            // account stop arriving.
            private set
            {
                if (currentAccount == value)
                {
                    return;
                }

                if (currentAccount != null)
                {
                    currentAccount.BalanceUpdated -= OnAccountBalanceUpdated;
                }

                currentAccount = value;

                if (currentAccount != null)
                {
                    currentAccount.BalanceUpdated += OnAccountBalanceUpdated;
                }
            }
        }

        protected BybitSymbol BybitSymbol
        {
            get => bybitSymbol;
            private set => bybitSymbol = value;
        }

        protected Asset BalanceAsset
        {
            get => balanceAsset; set => balanceAsset = value;
        }

        protected Asset TotalAsset
        {
            get => totalAsset; set => totalAsset = value;
        }

        public BybitCalculatorBase(
          ISymbolLookup vendor)
        {
            this.vendor = vendor;
        }

        /// <summary>
        /// The base populate runs first so that RequestParameters and the settings exist before the
        /// symbol setter triggers UpdateAssets.
        /// </summary>
        protected override void PopulateAction(
          SettingItem[] orderSettings,
          OrderRequestParameters requestParameters)
        {
            base.PopulateAction(
              orderSettings,
              requestParameters);

            CurrentSymbol = requestParameters.Symbol;
            // An account that is not a CryptoAccount becomes null here, so no balance updates are
            // subscribed for it.
            CurrentAccount = requestParameters.Account as CryptoAccount;

            PopulateTotal();
            UpdateTotalLink();
            Recalculate();
        }

        protected override Asset GetTotalAsset()
        {
            return TotalAsset;
        }

        /// <summary>
        /// Clearing the account and symbol unhooks both event handlers, so a disposed calculator is
        /// no longer kept alive or called back by those events.
        /// </summary>
        protected override void DisposeAction()
        {
            base.DisposeAction();
            CurrentAccount = null;
            CurrentSymbol = null;
        }

        private void OnSymbolUpdated(Symbol symbol)
        {
            UpdateTotalLink();
            Recalculate();
        }

        private void OnAccountBalanceUpdated(object sender, CryptoAccountEventArgs e)
        {
            UpdateTotalLink();
            Recalculate();
        }
    }

    /// <summary>
    /// Adds leverage to the sizing: the maximum order size comes from the subclass's cost formula,
    /// and the link shows the balance multiplied by leverage.
    /// </summary>
    internal abstract class BybitMarginCalculatorBase : BybitCalculatorBase
    {
        /// <summary>
        /// A rate of 0.075%, used whenever the symbol has no taker fee rate.
        /// </summary>
        protected const double DefaultTakerFeeRate = 0.00075;

        protected abstract double CalculateMaxOrderSize(BybitSymbol symbol, ref double balance, ref double leverage, ref double price);

        public BybitMarginCalculatorBase(
          ISymbolLookup vendor) : base(vendor)
        {
        }

        /// <summary>
        /// The maximum is in quantity units, so the slider position compares quantity with it.
        /// Quantity 49.3 against a maximum of 98.6 gives 5000, which is 50.00%. A zero maximum
        /// becomes 1 so the division stays finite.
        /// </summary>
        protected override ulong CalculateSliderStep()
        {
            if (CurrentSymbol == null)
            {
                return base.CalculateSliderStep();
            }

            if (GetMaxTotal() is double maxTotal)
            {
            }
            else
            {
                return base.CalculateSliderStep();
            }

            if (maxTotal == 0.0)
            {
                maxTotal = 1.0;
            }

            if (TotalAsset == BalanceAsset)
            {
                double? step = GetQuantity() * 100.0 * 100.0 / maxTotal;
                return (ulong)step.Value;
            }

            return base.CalculateSliderStep();
        }

        /// <summary>
        /// Nothing happens unless balance and total share an asset; the two margin subclasses here
        /// set them equal in UpdateAssets.
        /// </summary>
        protected override void OnPercentChanged()
        {
            if (GetMaxTotal() is double maxTotal &&
                GetSliderPercent() is double percent)
            {
            }
            else
            {
                return;
            }

            if (TotalAsset == BalanceAsset)
            {
                double total = maxTotal * percent / 100.0;

                UpdateTotal(total);
                UpdateQuantity(GetTotal());
                UpdateRisk(GetQuantity());
                UpdateRiskPercent(GetRisk());
            }
        }

        /// <summary>
        /// Fills the total with the leveraged balance, for example 100 at 10x gives 1000. A null
        /// value is passed through when the balance or leverage is unknown.
        /// </summary>
        protected override void OnLinkAction(object obj)
        {
            if (BalanceAsset == TotalAsset)
            {
                UpdateTotal(GetLeveragedBalance(), SettingItemValueChangingReason.Manually);
            }
        }

        protected override string GetTotalLinkText()
        {
            if (BybitSymbol == null)
            {
                return base.GetTotalLinkText();
            }

            if (GetLeveragedBalance() is double leveragedBalance)
            {
            }
            else
            {
                return base.GetTotalLinkText();
            }

            return BalanceAsset?.FormatPriceWithCurrency(
              leveragedBalance,
              true);
        }

        /// <summary>
        /// Assets do not depend on side here, but leverage can in hedge mode, so only the link and
        /// the figures are refreshed.
        /// </summary>
        protected override void OnSideChanged()
        {
            UpdateTotalLink();
            Recalculate();
        }

        protected override double? GetAvailableBalance()
        {
            if (BalanceAsset == null)
            {
                return null;
            }

            if (vendor.TryGetAssetValue(CurrentSymbol, BalanceAsset, out double balance))
            {
                return balance;
            }

            return null;
        }

        /// <summary>
        /// The price prefers the current fill price and falls back to the request price or the bid
        /// or ask. The ref arguments hand these locals to the subclass formula.
        /// </summary>
        private double? GetMaxTotal()
        {
            if (GetAvailableBalance() is double balance &&
                GetLeverage(BybitSymbol, RequestParameters.Side) is double leverage)
            {
            }
            else
            {
                return null;
            }

            double price = CurrentFillPrice ?? GetOrderPrice(RequestParameters);

            return this.CalculateMaxOrderSize(
              BybitSymbol,
              ref balance,
              ref leverage,
              ref price);
        }

        private double? GetLeveragedBalance()
        {
            if (GetAvailableBalance() is double balance)
            {
            }
            else
            {
                return null;
            }

            if (GetLeverage(BybitSymbol, RequestParameters.Side) is double leverage)
            {
            }
            else
            {
                return null;
            }

            return balance * leverage;
        }

        /// <summary>
        /// Picks isolated or cross leverage from the margin mode. One-way mode has a single common
        /// value; otherwise buys read Long and sells read Short. Returns null when no leverage of
        /// that mode is known.
        /// </summary>
        internal static double? GetLeverage(BybitSymbol symbol, Side side)
        {
            BybitLeverage leverage =
              symbol.MarginMode == BybitMarginMode.Isolated
              ? symbol.IsolatedLeverage
              : symbol.CrossLeverage;

            if (leverage == null)
            {
                return null;
            }

            switch (symbol.PositionMode)
            {
                case BybitPositionMode.OneWay:
                    return leverage.Common;
                default:
                    if (side == Side.Buy)
                    {
                        return leverage.Long;
                    }
                    return leverage.Short;
            }
        }

        /// <summary>
        /// A NaN price marks a request with no price; a buy then uses the ask and a sell uses the
        /// bid, the side that would fill.
        /// </summary>
        internal static double GetOrderPrice(OrderRequestParameters parameters)
        {
            if (double.IsNaN(parameters.Price))
            {
                if (parameters.Side != Side.Buy)
                {
                    return parameters.Symbol.Bid;
                }
                return parameters.Symbol.Ask;
            }
            return parameters.Price;
        }
    }

    /// <summary>
    /// Holds the breakdown from CalculateOrderCost along with the label texts for showing each
    /// part.
    /// </summary>
    internal struct BybitOrderCostInfo
    {
        public const string OrderCostLabel = "Order cost";
        public const string AvailableBalanceLabel = "Available balance";
        public const string InitialMarginLabel = "Initial Margin";
        public const string FeeToOpenLabel = "Fee to open";
        public const string BankruptcyPriceLabel = "Bankruptcy price";
        public const string FeeToCloseLabel = "Fee to close";
        public const string LeverageLabel = "Leverage";

        private const char LeveragePrefix = 'x';
        private const char Separator = ' ';

        private double initMargin;
        private double feeToOpen;
        private double feeToClose;
        private double bankruptcyPrice;
        private double orderCost;
        private double leverage;
        private double orderValue;

        public double InitMargin { readonly get => initMargin; private set => initMargin = value; }
        public double FeeToOpen { readonly get => feeToOpen; private set => feeToOpen = value; }
        public double FeeToClose { readonly get => feeToClose; private set => feeToClose = value; }
        public double BankruptcyPrice { readonly get => bankruptcyPrice; private set => bankruptcyPrice = value; }
        public double OrderCost { readonly get => orderCost; private set => orderCost = value; }
        public double Leverage { readonly get => leverage; private set => leverage = value; }
        public double OrderValue { readonly get => orderValue; private set => orderValue = value; }

        public BybitOrderCostInfo(
          double initMargin,
          double feeToOpen,
          double bankruptcyPrice,
          double feeToClose,
          double leverage,
          double orderCost,
          double orderValue)
        {
            InitMargin = initMargin;
            FeeToOpen = feeToOpen;
            BankruptcyPrice = bankruptcyPrice;
            FeeToClose = feeToClose;
            OrderCost = orderCost;
            Leverage = leverage;
            OrderValue = orderValue;
        }

        /// <summary>
        /// The caller's builder is cleared first, so one builder can be reused for each row; the
        /// result is the asset-formatted value, a space, then the asset name.
        /// </summary>
        public static string FormatAmount(
          System.Text.StringBuilder builder,
          double value,
          Asset asset)
        {
            return builder
              .Clear()
              .Append(asset.FormatPrice(value))
              .Append(Separator)
              .Append(asset.Name)
              .ToString();
        }

        /// <summary>
        /// Writes the prefix and then the raw value, so leverage 10 becomes "x10".
        /// </summary>
        public static string FormatLeverage(
          System.Text.StringBuilder builder,
          double value)
        {
            return builder
              .Clear()
              .Append(LeveragePrefix)
              .Append(value)
              .ToString();
        }
    }
    
    internal class BybitLimitOrderType : LimitOrderType
    {
        public override string Id => a.k.낶();

        public BybitLimitOrderType(params TimeInForce[] timeInForces) : base(timeInForces)
        {
            // Stop-loss and take-profit prices are entered as offsets, not absolute prices.
            SLTPPriceMeasurement = PriceMeasurement.Offset;
        }

        public override System.Collections.Generic.IList<SettingItem> GetOrderSettings(
          OrderRequestParameters parameters,
          FormatSettings formatSettings)
        {
            System.Collections.Generic.IList<SettingItem> settings =
              base.GetOrderSettings(parameters, formatSettings);

            // Any request other than a modification is treated as a new order.
            bool isNewOrder = parameters.Type != RequestType.ModifyOrder;

            switch (parameters.Symbol.SymbolType)
            {
                // The spot post-only, margin and comment settings are added on modifications too.
                // The margin option appears only for accounts that IsNotRegularApiKeyAccount
                // reports as such.
                case SymbolType.Crypto:

                    OrderSettingsHelper.AddPostOnly(settings, false);

                    if (BybitV5Extensions.IsNotRegularApiKeyAccount(parameters.Account))
                    {
                        OrderSettingsHelper.AddMarginOrder(settings, false);
                    }

                    OrderSettingsHelper.AddComment(settings, null, 0);
                    break;
                case SymbolType.Futures:
                case SymbolType.Swap:
                    // Derivative stop-loss and take-profit triggers default to the mark price.
                    // Post-only, reduce-only and the comment are offered only on new orders.
                    OrderSettingsHelper.AddSlTriggerPrice(settings, BybitTpSlTriggerType.MarkPrice);
                    OrderSettingsHelper.AddTpTriggerPrice(settings, BybitTpSlTriggerType.MarkPrice);
                    if (isNewOrder)
                    {
                        OrderSettingsHelper.AddPostOnly(settings, false);
                        OrderSettingsHelper.AddReduceOnly(settings, false);
                        OrderSettingsHelper.AddComment(settings, null, 0);
                    }
                    break;
                default:
                    if (isNewOrder)
                    {
                        OrderSettingsHelper.AddComment(settings, null, 0);
                    }
                    break;
            }
            return settings;
        }
    }

    /// <summary>
    /// Market orders follow the same pattern as limit orders but offer no post-only option.
    /// </summary>
    internal class BybitMarketOrderType : MarketOrderType
    {
        public override string Id => a.k.낕();

        public BybitMarketOrderType(params TimeInForce[] timeInForces) : base(timeInForces)
        {
            SLTPPriceMeasurement = PriceMeasurement.Offset;
        }

        public override System.Collections.Generic.IList<SettingItem> GetOrderSettings(
          OrderRequestParameters parameters,
          FormatSettings formatSettings)
        {
            System.Collections.Generic.IList<SettingItem> settings =
              base.GetOrderSettings(parameters, formatSettings);

            bool isNewOrder = parameters.Type != RequestType.ModifyOrder;

            switch (parameters.Symbol.SymbolType)
            {
                case SymbolType.Futures:
                case SymbolType.Swap:
                    OrderSettingsHelper.AddSlTriggerPrice(settings, BybitTpSlTriggerType.MarkPrice);
                    OrderSettingsHelper.AddTpTriggerPrice(settings, BybitTpSlTriggerType.MarkPrice);
                    if (isNewOrder)
                    {
                        OrderSettingsHelper.AddReduceOnly(settings, false);
                    }
                    break;
            }

            // The margin option and the comment are added only for new orders, after the
            // derivative settings, so they come last in the list.
            if (isNewOrder)
            {
                switch (parameters.Symbol.SymbolType)
                {
                    case SymbolType.Crypto:
                        if (BybitV5Extensions.IsNotRegularApiKeyAccount(parameters.Account))
                        {
                            OrderSettingsHelper.AddMarginOrder(settings, false);
                        }
                        break;
                }
                OrderSettingsHelper.AddComment(settings, null, 0);
            }
            return settings;
        }
    }
}
