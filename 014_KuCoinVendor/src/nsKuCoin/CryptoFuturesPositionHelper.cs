/*
 * Sizes orders from an available balance that depends on order side and the selected margin type,
 * without scaling by leverage. On a buy, both the total and the balance are counted in the quoting
 * currency. On a sell, the balance is counted in the product while the total stays in the quoting
 * currency. The slider, link and percent logic therefore branch on whether the two assets match.
 * PopulateAction binds the symbol, account, quantity setting and margin selector, and a side
 * change re-derives the assets. After each asset change, the quantity setting's dimension label is
 * updated to match.
 */
namespace nsKuCoin
{
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;

    class CryptoFuturesPositionHelper : CryptoBalanceCalculator
    {
        private readonly KuCoinHelper _helper;
        private SettingItemDouble _qtySetting;
        private Symbol _symbol;
        /// <summary>
        /// Set from any instrument the helper resolves for the symbol id; GetAvailableBalance needs
        /// it.
        /// </summary>
        private KuCoinInstrument _currentInstrument;
        private Account _account;
        private Asset _totalAsset;
        private Asset _balanceAsset;
        /// <summary>
        /// Margin type selector; its changes trigger a recalculation through
        /// OnComponentPropertyChanged.
        /// </summary>
        private SettingItemSelectorLocalized _marginSetting;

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

                    if (this._helper.TryGetInstrument(value.Id, out var instrument))
                    {
                        this._currentInstrument = instrument;
                    }
                }

                this.PopulateCalculationAsset();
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

        /// <summary>
        /// The selector's int value is cast to the enum. Without a selector this is null, and
        /// GetAvailableBalance returns null.
        /// </summary>
        protected CryptoFuturesMarginType? MarginType => this.MarginTypeSI != null ? (CryptoFuturesMarginType)this.MarginTypeSI.GetValue<int>() : null;

        /// <summary>
        /// Represent a margin type for crypto futures instruments.
        /// </summary>
        public SettingItemSelectorLocalized MarginTypeSI
        {
            get => this._marginSetting;
            private set
            {
                if (this._marginSetting != null)
                {
                    this._marginSetting.PropertyChanged -= OnComponentPropertyChanged;
                }

                this._marginSetting = value;

                if (this._marginSetting != null)
                {
                    this._marginSetting.PropertyChanged += OnComponentPropertyChanged;
                }
            }
        }

        public CryptoFuturesPositionHelper(KuCoinHelper helper)
        {
            this._helper = helper;
        }

        protected override void PopulateAction(SettingItem[] orderSettings, OrderRequestParameters requestParameters)
        {
            base.PopulateAction(orderSettings, requestParameters);

            this.CurrentSymbol = requestParameters.Symbol;
            this.CurrentAccount = requestParameters.Account;

            // The quantity setting is captured after the symbol setter has already run, so its
            // dimension label is set by the next call.
            this._qtySetting = orderSettings?.GetItemByName(KuCoinModel.qty) as SettingItemDouble;

            this.UpdatePositionSizeSettingItem();

            // Unlike the leverage item in the margin calculator, a missing or mistyped item sets
            // MarginTypeSI to null rather than keeping the previous one.
            this.MarginTypeSI = orderSettings.GetItemByName(KuCoinModel.crossMargin) as SettingItemSelectorLocalized;

            this.PopulateCalculationAsset();

            base.PopulateTotal();
            base.UpdateTotalLink();
            base.Recalculate();
        }

        protected override void DisposeAction()
        {
            base.DisposeAction();

            this.CurrentAccount = null;
            this.CurrentSymbol = null;
            this._qtySetting = null;
        }

        /// <summary>
        /// Both branches of PopulateCalculationAsset set the total to the quoting currency, so the
        /// usual path divides: 100 USDT at 50000 gives a quantity of 0.002. The product branch
        /// multiplies instead.
        /// </summary>
        protected override double CalculateQuantity(double total, double fillPrice)
        {
            if (this.TotalAsset == null || this.CurrentSymbol == null)
            {
                return base.CalculateQuantity(total, fillPrice);
            }

            if (this.TotalAsset == this.CurrentSymbol.Product)
            {
                return total * fillPrice;
            }

            return total / fillPrice;
        }

        /// <summary>
        /// Reverse of CalculateQuantity: 0.002 × 50000 gives back 100 USDT on the quoting path.
        /// </summary>
        protected override double CalculateTotal(double quantity, double fillPrice)
        {
            if (this.TotalAsset == null || this.CurrentSymbol == null)
            {
                return base.CalculateTotal(quantity, fillPrice);
            }

            if (this.TotalAsset == this.CurrentSymbol.Product)
            {
                return quantity / fillPrice;
            }

            return quantity * fillPrice;
        }

        /// <summary>
        /// On a buy the total is compared with the quoting balance. On a sell the quantity is
        /// compared with the product balance: 0.0025 of a 0.01 balance gives 0.0025 × 10000 / 0.01
        /// = 2500, i.e. 25.00%. A zero balance becomes 1 to avoid dividing by zero.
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

            return this.TotalAsset == this.BalanceAsset
                ? (ulong)(this.GetTotal() * 100 * 100 / balance)
                : (ulong)(this.GetQuantity() * 100 * 100 / balance);
        }

        /// <summary>
        /// The slider part is balance × percent / 100, e.g. 1000 × 25 / 100 = 250. On a buy it goes
        /// to UpdateQuantity, then the total is updated. Otherwise it goes to UpdateTotal, then the
        /// quantity is updated from the resulting total. Risk and risk percent follow in both
        /// cases.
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

            if (this.TotalAsset == this.BalanceAsset)
            {
                var totalPart = balance * percent / 100;

                this.UpdateQuantity(totalPart);
                this.UpdateTotal(this.GetQuantity());
                this.UpdateRisk(this.GetQuantity());
                this.UpdateRiskPercent(this.GetRisk());
            }
            else
            {
                var quantityPart = balance * percent / 100;

                this.UpdateTotal(quantityPart);
                this.UpdateQuantity(this.GetTotal());
                this.UpdateRisk(this.GetQuantity());
                this.UpdateRiskPercent(this.GetRisk());
            }
        }

        /// <summary>
        /// Switching side swaps the balance asset, so the assets are re-derived before the link
        /// text and the values are refreshed.
        /// </summary>
        protected override void OnSideChanged()
        {
            this.PopulateCalculationAsset();

            this.UpdateTotalLink();
            this.Recalculate();
        }

        protected override Asset GetTotalAsset() => this.TotalAsset;

        protected override string GetTotalLinkText()
        {
            if (this.GetAvailableBalance() is not double balance)
            {
                return base.GetTotalLinkText();
            }

            return this.BalanceAsset?.FormatPriceWithCurrency(balance, true);
        }

        /// <summary>
        /// On a buy the full balance becomes the total. On a sell it is in product units, so it
        /// becomes the quantity.
        /// </summary>
        protected override void OnLinkAction(object obj)
        {
            if (this.GetAvailableBalance() is not double balance)
            {
                return;
            }

            if (this.TotalAsset == this.BalanceAsset)
            {
                this.UpdateTotal(balance, SettingItemValueChangingReason.User);
            }
            else
            {
                this.UpdateQuantity(balance, SettingItemValueChangingReason.User);
            }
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
        /// Null unless a balance asset, an instrument and a margin type are all present. The
        /// selected margin type is passed to the helper, so switching between cross and isolated
        /// changes the figure.
        /// </summary>
        private double? GetAvailableBalance()
        {
            if (this.BalanceAsset == null || this._currentInstrument == null || this.MarginType is not { } m)
            {
                return null;
            }

            return this._helper.GetAccountAvailableAssetBalance(this._currentInstrument, this.BalanceAsset.Id, this.MarginType.Value, this.RequestParameters);
        }

        /// <summary>
        /// For BTC/USDT, a buy uses USDT for both assets; a sell uses BTC for the balance and USDT
        /// for the total. A null symbol is checked first, so clearing the symbol never reads the
        /// request side.
        /// </summary>
        private void PopulateCalculationAsset()
        {
            if (this.CurrentSymbol == null)
            {
                this.BalanceAsset = null;
                this.TotalAsset = null;
            }
            else if (this.RequestParameters.Side == Side.Buy)
            {
                this.BalanceAsset = this.CurrentSymbol.QuotingCurrency;
                this.TotalAsset = this.CurrentSymbol.QuotingCurrency;
            }
            else
            {
                this.BalanceAsset = this.CurrentSymbol.Product;
                this.TotalAsset = this.CurrentSymbol.QuotingCurrency;
            }

            this.UpdatePositionSizeSettingItem();
        }

        /// <summary>
        /// The label is the counterpart of the total asset: with a USDT total on BTC/USDT, the
        /// quantity field is labelled with the product name BTC.
        /// </summary>
        private void UpdatePositionSizeSettingItem()
        {
            if (this._qtySetting == null || this.CurrentSymbol == null)
            {
                return;
            }

            if (this.TotalAsset == this.CurrentSymbol.Product)
            {
                this._qtySetting.Dimension = this.CurrentSymbol.QuotingCurrency?.Name;
            }
            else
            {
                this._qtySetting.Dimension = this.CurrentSymbol.Product?.Name;
            }
        }
    }
}
