/*
 * Converts between order quantity and total, and drives the balance link and percent slider from
 * the account's available balance. PopulateAction stores the trade-mode setting, symbol and
 * account. Setting the symbol resolves the derivative and balance provider from the vendor and
 * then calls PopulateQuantity. PopulateQuantity chooses which asset the total and the balance are
 * measured in, then refreshes the link and recalculates. Balance-provider changes and side changes
 * rerun that refresh. The available amount is the BalanceAsset balance times the leverage for
 * derivatives, or times 1 otherwise.
 */
using a;
using 냶;
using System.Collections.Generic;
using System.Net.Http;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Xml.Serialization;
using TradingPlatform.BusinessLayer;
using WebSocket4Net;
using SuperSocket.ClientEngine;
using ErrorEventArgs = SuperSocket.ClientEngine.ErrorEventArgs;

namespace 냶
{
    internal sealed class CryptoComBalanceCalculator : CryptoBalanceCalculator
    {
        private readonly IExchangeVendor exchangeVendor;
        private IBalancesProvider balanceProvider;
        private SettingItemSelectorLocalized tradeMode;
        private ITradingInstrument? derivative;
        private Symbol? symbol;
        
        /// <summary>
        /// The setter re-resolves the derivative and the provider on every assignment and clears
        /// both when the symbol is null. PopulateQuantity runs either way but returns early when
        /// the symbol is null.
        /// </summary>
        public Symbol CurrentSymbol
        {
            get => this.symbol;
            private set
            {
                this.symbol = value;
                if (this.symbol != null)
                {
                    this.derivative = this.exchangeVendor.GetDerivativeBySymbolId(value.Id);
                    this.BalanceProvider = this.exchangeVendor.GetBalancesProviderByDerivative(this.derivative);
                    // True only when the instrument the vendor returns is a DerivativeSymbol.
                    this.IsDerivativeSymbol = this.derivative is DerivativeSymbol;
                }
                else
                {
                    this.BalanceProvider = null;
                    this.derivative = null;
                    this.IsDerivativeSymbol = false;
                }

                this.PopulateQuantity();
            }
        }
        public bool IsDerivativeSymbol { get; private set; }

	    public Account? CurrentAccount { get; private set; }
        public Asset? TotalAsset { get; set; }
        public Asset? BalanceAsset { get; set; }

        /// <summary>
        /// Swapping providers moves the Changed subscription, so only the current provider triggers
        /// refreshes and the old one drops its handler on this calculator.
        /// </summary>
        private IBalancesProvider BalanceProvider
        {
            get => this.balanceProvider;
            set
            {
                if (this.balanceProvider != null)
                    this.balanceProvider.Changed -= this.BalanceProviderChanged;

                this.balanceProvider = value;

                if (this.balanceProvider != null)
                    this.balanceProvider.Changed += this.BalanceProviderChanged;
            }
        }
        /// <summary>
        /// The PropertyChanged subscription follows the current selector in the same way as the
        /// balance provider.
        /// </summary>
        private SettingItemSelectorLocalized TradeMode
        {
            get => this.tradeMode;
            set
            {
                if (this.tradeMode != null)
                    this.tradeMode.PropertyChanged -= this.TradeModePropertyChanged;

                this.tradeMode = value;

                if (this.tradeMode != null)
                    this.tradeMode.PropertyChanged += this.TradeModePropertyChanged;
            }
        }
        
        public CryptoComBalanceCalculator(IExchangeVendor exchangeVendor) => this.exchangeVendor = exchangeVendor;

        /// <summary>
        /// The base runs first. The symbol is assigned before PopulateTotal, the link update and
        /// Recalculate, so those steps see the assets that PopulateQuantity has just chosen.
        /// </summary>
        protected override void PopulateAction(SettingItem[]? orderSettings, OrderRequestParameters requestParameters)
        {
            base.PopulateAction(orderSettings, requestParameters);

            // Null settings, a missing item or an item of another type leave TradeMode null, which
            // also unsubscribes the previous selector.
            this.TradeMode = orderSettings?.GetItemByName(o.냍()) as SettingItemSelectorLocalized;

            this.CurrentSymbol = requestParameters.Symbol;
            this.CurrentAccount = requestParameters.Account;

            this.PopulateTotal();
            this.UpdateTotalLink();
            this.Recalculate();
        }
        /// <summary>
        /// For derivatives, or when the total is kept in the product, the total is quantity divided
        /// by price; otherwise it is quantity times price. For example, quantity 2 at price 50
        /// gives 0.04 or 100.
        /// </summary>
        protected override double CalculateTotal(double quantity, double fillPrice)
        {
            if(this.CurrentSymbol is null)
                return base.CalculateTotal(quantity, fillPrice);

            if (this.IsDerivativeSymbol)
            {
                return quantity / fillPrice;
            }
            else if(this.TotalAsset == this.CurrentSymbol.Product)
            {
                return quantity / fillPrice;
            }

            return quantity * fillPrice;
        }
        /// <summary>
        /// This is the inverse of CalculateTotal: in the multiply case, total 100 at price 50 gives
        /// quantity 2, and derivatives multiply instead.
        /// </summary>
        protected override double CalculateQuantity(double total, double fillPrice)
        {
            if(this.CurrentSymbol is null)
                return base.CalculateQuantity(total, fillPrice);

            if (this.IsDerivativeSymbol)
            {
                return total * fillPrice;
            }
            else if(this.TotalAsset == this.CurrentSymbol.Product)
            {
                return total * fillPrice;
            }

            return total / fillPrice;
        }
        /// <summary>
        /// Expresses the current amount as a share of the available balance in hundredths of a
        /// percent. It uses the total when the total asset is the balance asset and the quantity
        /// otherwise. For example, 25 against a balance of 100 gives 2500; a zero balance divides
        /// by 1.
        /// </summary>
        protected override ulong CalculateSliderStep()
        {
            if(this.GetBalanceAmount() is double balanceAmount)
            {
                return (ulong)(((this.TotalAsset == this.BalanceAsset ? this.GetTotal() : this.GetQuantity())! * 100 * 100) / (balanceAmount == 0 ? 1f : balanceAmount));
            }

            return base.CalculateSliderStep();
        }
        protected override void OnPercentChanged()
        {
            // Both values must exist, otherwise the change is ignored.
            if(this.GetBalanceAmount() is double balanceAmount && this.GetSliderPercent() is double percent)
            {
                if(this.TotalAsset == this.BalanceAsset)
                {
                    // The share is balance times percent over 100, so a balance of 200 at 25
                    // percent gives 50.
                    var quantity = (balanceAmount * percent) / 100;
                    this.UpdateQuantity(quantity);
                    this.UpdateTotal(this.GetQuantity());
                    this.UpdateRisk(this.GetQuantity());
                    this.UpdateRiskPercent(this.GetRisk());
                }
                else
                {
                    var total = (balanceAmount * percent) / 100;
                    this.UpdateTotal(total);
                    this.UpdateQuantity(this.GetTotal());
                    this.UpdateRisk(this.GetQuantity());
                    this.UpdateRiskPercent(this.GetRisk());
                }
            }
        }
        /// <summary>
        /// On spot symbols the side decides which asset is spent, so the assets are reassigned.
        /// </summary>
        protected override void OnSideChanged() => this.PopulateQuantity();
        protected override string GetTotalLinkText()
        {
            if(this.GetBalanceAmount() is double balanceAmount)
            {
                // Shows the available amount in the balance asset; the base text is used when
                // there is no provider or the balance lookup fails.
                return this.BalanceAsset.FormatPriceWithCurrency(balanceAmount, true);
            }

            return base.GetTotalLinkText();
        }
        protected override void OnLinkAction(object? obj)
        {
            // Fills the whole available amount into quantity or total; derivatives are left
            // unchanged.
            if (this.GetBalanceAmount() is double balanceAmount)
            {
                if(!this.IsDerivativeSymbol)
                {
                    if(this.TotalAsset == this.BalanceAsset)
                    {
                        this.UpdateQuantity(balanceAmount);
                    }
                    else
                    {
                        this.UpdateTotal(balanceAmount);
                    }
                }
            }
        }
        private void TradeModePropertyChanged(object? sender, System.ComponentModel.PropertyChangedEventArgs e)
        {

        }
        /// <summary>
        /// Any balance update refreshes the link text and recomputes the fields.
        /// </summary>
        private void BalanceProviderChanged()
        {
            this.UpdateTotalLink();
            this.Recalculate();
        }
	    /// <summary>
	    /// Returns null if either part is missing. For example, a balance of 100 at leverage 10
	    /// gives 1000.
	    /// </summary>
	    private double? GetBalanceAmount()
	    {
	        double? mul = this.GetBalanceMultiplyFactor();
	        double? balance = this.GetBalance();

	        if (!mul.HasValue || !balance.HasValue)
	            return null;

	        return mul.GetValueOrDefault() * balance.GetValueOrDefault();
	    }
        /// <summary>
        /// The derivative is non-null whenever IsDerivativeSymbol is true, because the
        /// CurrentSymbol setter assigns both together.
        /// </summary>
        private double? GetBalanceMultiplyFactor() => this.IsDerivativeSymbol
            ? this.derivative!.Leverage
            : 1d;
        /// <summary>
        /// Null when there is no provider or when TryGetBalance reports no balance for the asset.
        /// </summary>
        private double? GetBalance() => this.BalanceProvider?.TryGetBalance(this.BalanceAsset.Id, out var balance) == true
            ? balance
            : null;
        private void PopulateQuantity()
        {
            if (this.CurrentSymbol is null)
                return;
            
            // Derivatives keep the total in the product and the balance in the quoting currency.
            if (this.IsDerivativeSymbol)
            {
                this.TotalAsset = this.CurrentSymbol.Product;
                this.BalanceAsset = this.symbol!.QuotingCurrency;
            }
            else
            {
                // On spot, buying spends the quoting currency and selling spends the product,
                // while the total always stays in the quoting currency.
                if (this.RequestParameters.Side == Side.Buy)
                {
                    this.TotalAsset = this.CurrentSymbol.QuotingCurrency;
                    this.BalanceAsset = this.symbol!.QuotingCurrency;
                }
                else
                {
                    this.TotalAsset = this.CurrentSymbol.QuotingCurrency;
                    this.BalanceAsset = this.symbol!.Product;
                }
            }

            this.UpdateTotalLink();
            this.Recalculate();
        }
    }
}
