/*
 * Converts between an order's money total and its contract count for KuCoin futures, using the
 * instrument's contract multiplier, and caps sizing at available balance times leverage.
 * PopulateAction binds the request's symbol, account and leverage setting; each property setter
 * moves its change-event subscription to the new object, and every event refreshes the total link
 * and recalculates. Both the total and the balance are counted in the product for inverse
 * contracts and in the quoting currency for linear ones. DisposeAction sets the bound properties
 * back to null, which detaches the handlers.
 */
namespace nsKuCoin
{
    using System;

    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.DataBinding;

    class CryptoFuturesMarginCalculator : CryptoBalanceCalculator
    {
        /// <summary>
        /// Supplies the instrument lookup by symbol id and the account's available balance per
        /// asset.
        /// </summary>
        private readonly KuCoinFuturesHelper _helper;
        private Symbol _symbol;
        /// <summary>
        /// Assigned only when the helper resolves the symbol id to a CryptoFutures instance; the
        /// inverse/linear choice and the contract size come from it.
        /// </summary>
        private CryptoFutures _currentCryptoFutures;
        private Account _account;
        private Asset _totalAsset;
        private Asset _balanceAsset;
        private SettingItemInteger _tifSetting;

        /// <summary>
        /// The equality check keeps the handler from being attached twice. Detaching from the old
        /// symbol first means its updates no longer trigger recalculation.
        /// </summary>
        private protected Symbol CurrentSymbol
        {
            get => this._symbol;
            set
            {
                if (this._symbol == value)
                {
                    return;
                }

                if (this._symbol != null)
                {
                    this._symbol.Updated -= OnSymbolUpdated;
                }

                this._symbol = value;

                if (this._symbol != null)
                {
                    this._symbol.Updated += OnSymbolUpdated;

                    if (this._helper.TryGetInstrument(value.Id, out var instrument) && instrument is CryptoFutures cryptoFutures)
                    {
                        this._currentCryptoFutures = cryptoFutures;
                    }
                }

                // Runs on every real symbol change, so the total and balance assets always follow
                // the current instrument type.
                this.PopulateCalculationAssets();
            }
        }

        /// <summary>
        /// Returns the contract size (multiplier) of the current instrument.
        /// For inverse contracts, the absolute value is returned.
        /// </summary>
        private double? ContractSize
        {
            get
            {
                // Null when no futures instrument is resolved or it has no multiplier.
                if (this._currentCryptoFutures?.Multiplier is not double multiplier)
                {
                    return null;
                }

                // An inverse multiplier of -100 yields 100; a linear one is returned unchanged.
                return this._currentCryptoFutures.SymbolType == CryptoFuturesType.Inverse
                    ? Math.Abs(multiplier)
                    : multiplier;
            }
        }

        private Account CurrentAccount
        {
            get => this._account;
            set
            {
                if (this._account == value)
                {
                    return;
                }

                if (this._account != null)
                {
                    this._account.Updated -= OnAccountUpdated;
                }

                this._account = value;

                if (this._account != null)
                {
                    this._account.Updated += OnAccountUpdated;
                }
            }
        }

        protected Asset TotalAsset
        {
            get => this._totalAsset;
            private set => this._totalAsset = value;
        }

        protected Asset BalanceAsset
        {
            get => this._balanceAsset;
            private set => this._balanceAsset = value;
        }

        public SettingItemInteger LeverageSI
        {
            get => this._tifSetting;
            private set
            {
                if (this._tifSetting != null)
                {
                    this._tifSetting.PropertyChanged -= OnComponentPropertyChanged;
                }

                this._tifSetting = value;

                if (this._tifSetting != null)
                {
                    this._tifSetting.PropertyChanged += OnComponentPropertyChanged;
                }
            }
        }

        public CryptoFuturesMarginCalculator(KuCoinFuturesHelper helper)
        {
            this._helper = helper;
        }

        /// <summary>
        /// The symbol setter returns early when the symbol is unchanged, so
        /// PopulateCalculationAssets is called again here to refresh the assets on every populate.
        /// Total, link and recalculation run last, after symbol, account, leverage and assets are
        /// in place.
        /// </summary>
        protected override void PopulateAction(SettingItem[] orderSettings, OrderRequestParameters requestParameters)
        {
            base.PopulateAction(orderSettings, requestParameters);

            this.CurrentSymbol = requestParameters.Symbol;
            this.CurrentAccount = requestParameters.Account;

            // When no integer leverage item exists, LeverageSI keeps whatever it held before;
            // GetAvailableBalance falls back to the instrument's CurrentLeverage only while
            // LeverageSI is null.
            if (orderSettings.TryGetItemByName(KuCoinModel.Leverage, out var leverageItem) && leverageItem is SettingItemInteger leverageSetting)
            {
                this.LeverageSI = leverageSetting;
            }

            this.PopulateCalculationAssets();

            base.PopulateTotal();
            base.UpdateTotalLink();
            base.Recalculate();
        }

        /// <summary>
        /// Assigning null through each setter unsubscribes the symbol, account and leverage
        /// handlers.
        /// </summary>
        protected override void DisposeAction()
        {
            base.DisposeAction();

            this.LeverageSI = null;
            this.CurrentAccount = null;
            this.CurrentSymbol = null;
        }

        protected override Asset GetTotalAsset() => this.TotalAsset;

        /// <summary>
        /// Shows the leveraged available balance in the balance asset; when no balance can be
        /// computed, the base text is used.
        /// </summary>
        protected override string GetTotalLinkText()
        {
            if (this.GetAvailableBalance() is not double balance)
            {
                return base.GetTotalLinkText();
            }

            return this.BalanceAsset?.FormatPriceWithCurrency(balance, true);
        }

        /// <summary>
        /// Clicking the link sets the total to the whole leveraged balance.
        /// </summary>
        protected override void OnLinkAction(object obj)
        {
            if (this.GetAvailableBalance() is double balance)
            {
                this.UpdateTotal(balance, SettingItemValueChangingReason.User);
            }
        }

        /// <summary>
        /// Inverse: 0.01 BTC total × 50000 price / contract size 1 = 500 contracts. Linear: 100
        /// USDT / 50000 / multiplier 0.001 = 2 contracts. CalculateTotal applies the reverse
        /// formulas.
        /// </summary>
        protected override double CalculateQuantity(double total, double fillPrice)
        {
            if (this.CurrentSymbol != null && this._currentCryptoFutures != null)
            {
                if (this._currentCryptoFutures.IsInverse)
                {
                    return total * fillPrice / this.ContractSize.Value;
                }

                return total / fillPrice / this.ContractSize.Value;
            }

            return base.CalculateQuantity(total, fillPrice);
        }

        /// <summary>
        /// Inverse: 500 × 1 / 50000 = 0.01 BTC. Linear: 2 × 0.001 × 50000 = 100 USDT, which returns
        /// the totals of the CalculateQuantity example.
        /// </summary>
        protected override double CalculateTotal(double quantity, double fillPrice)
        {
            if (this.CurrentSymbol != null && this._currentCryptoFutures != null)
            {
                if (this._currentCryptoFutures.IsInverse)
                {
                    return quantity * this.ContractSize.Value / fillPrice;
                }

                return quantity * this.ContractSize.Value * fillPrice;
            }

            return base.CalculateTotal(quantity, fillPrice);
        }

        /// <summary>
        /// The slider step is the total as a fraction of the balance, scaled by 10000: a total of
        /// 250 on a balance of 1000 gives 2500, i.e. 25.00%. A zero balance is replaced by 1 to
        /// avoid dividing by zero.
        /// </summary>
        protected override ulong CalculateSliderStep()
        {
            if (this.GetAvailableBalance() is not double balance)
            {
                return base.CalculateSliderStep();
            }

            if (balance == 0)
            {
                balance = 1;
            }

            return (ulong)(this.GetTotal() * 100 * 100 / balance);
        }

        /// <summary>
        /// With a leveraged balance of 1000 and a slider at 25, 250 is passed to UpdateQuantity.
        /// Total, risk and risk percent are then updated in that order, each reading the value set
        /// by the step before it.
        /// </summary>
        protected override void OnPercentChanged()
        {
            if (this.GetAvailableBalance() is not double balance)
            {
                return;
            }

            if (this.GetSliderPercent() is not double percent)
            {
                return;
            }

            var totalPart = balance * percent / 100;

            this.UpdateQuantity(totalPart);
            this.UpdateTotal(this.GetQuantity());
            this.UpdateRisk(this.GetQuantity());
            this.UpdateRiskPercent(this.GetRisk());
        }

        private void OnSymbolUpdated(Symbol symbol)
        {
            this.UpdateTotalLink();
            this.Recalculate();
        }

        private void OnAccountUpdated(Account account)
        {
            this.UpdateTotalLink();
            this.Recalculate();
        }

        private void OnComponentPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            this.UpdateTotalLink();
            this.Recalculate();
        }

        /// <summary>
        /// Available balance from the helper multiplied by leverage: 200 USDT at leverage 5 gives
        /// 1000. The leverage setting overrides the instrument's current leverage.
        /// </summary>
        private double? GetAvailableBalance()
        {
            if (this.BalanceAsset == null || this._currentCryptoFutures == null)
            {
                return null;
            }

            var balance = this._helper.GetAccountAvailableAssetBalance(this._currentCryptoFutures, this.BalanceAsset.Id, this.RequestParameters);
            var leverage = this.LeverageSI != null ? (int)this.LeverageSI.Value : this._currentCryptoFutures.CurrentLeverage;

            return balance * leverage;
        }

        /// <summary>
        /// When either the instrument or the symbol is missing, both assets are cleared, so the
        /// link text and the slider fall back to base behaviour.
        /// </summary>
        private void PopulateCalculationAssets()
        {
            if (this._currentCryptoFutures == null || this.CurrentSymbol == null)
            {
                this.BalanceAsset = null;
                this.TotalAsset = null;

                return;
            }

            if (this._currentCryptoFutures.IsInverse)
            {
                // Inverse futures: settled in base currency (e.g. BTC for BTC/USD)
                this.TotalAsset = this.CurrentSymbol.Product;
                this.BalanceAsset = this.CurrentSymbol.Product;
            }
            else
            {
                // Linear futures: settled in quoting currency (e.g. USDT)
                this.TotalAsset = this.CurrentSymbol.QuotingCurrency;
                this.BalanceAsset = this.CurrentSymbol.QuotingCurrency;
            }
        }
    }
}
