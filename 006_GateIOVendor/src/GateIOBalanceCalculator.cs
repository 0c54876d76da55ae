/*
 * Works out the balance-based figures of an order entry panel for one symbol and account: the
 * available-balance link text, the percent slider position, and the quantity and total set by a
 * slider percent or a link click. Crypto symbols read one asset balance of a CryptoAccount: the
 * quoting currency when buying, the product when selling. Other symbols use the account's plain
 * balance, formatted with the connection asset matching the quoting currency. PopulateAction sets
 * symbol, account and balance and subscribes to their update events, which then refresh the link
 * and recalculate. DisposeAction nulls each property, which removes those handlers.
 */
using System.Linq;
using TradingPlatform.BusinessLayer;

namespace GateIOVendor
{
    internal class GateIOBalanceCalculator : CryptoBalanceCalculator
    {
        private readonly GateIO_Private_API_Vendor vendor;
        /// <summary>
        /// Set in PopulateAction when the symbol type is Crypto; it selects the CryptoAccount
        /// branches in each calculation below.
        /// </summary>
        private bool isCrypto;
        private CryptoAssetBalances currentBalance;
        private CryptoAccount currentCryptoAccount;
        private Symbol currentSymbol;
        private Account currentAccount;
        private Asset totalAsset;

        /// <summary>
        /// Assigning the same reference is ignored; any other value refreshes the link text and
        /// recalculates at once.
        /// </summary>
        protected CryptoAssetBalances CurrentBalance
        {
            get => currentBalance;
            set
            {
                if (currentBalance == value)
                    return;
                currentBalance = value;
                UpdateTotalLink();
                Recalculate();
            }
        }

        /// <summary>
        /// Reassigning the same non-null account keeps its one subscription but re-reads the
        /// balance, so a repeated PopulateAction still picks up a changed side. Assigning null only
        /// unsubscribes and leaves CurrentBalance unchanged.
        /// </summary>
        private CryptoAccount CurrentCryptoAccount
        {
            get => currentCryptoAccount;
            set
            {
                if (value != null && currentCryptoAccount == value)
                {
                    RefreshBalance();
                    return;
                }

                if (currentCryptoAccount != null)
                    currentCryptoAccount.BalanceUpdated -= OnCryptoBalanceUpdated;
                currentCryptoAccount = value;
                if (currentCryptoAccount != null)
                    currentCryptoAccount.BalanceUpdated += OnCryptoBalanceUpdated;

                if (value != null)
                    RefreshBalance();
            }
        }

        /// <summary>
        /// Swaps the Updated subscription and resolves totalAsset as the first connection asset
        /// whose Id equals the new quoting currency Id; it stays null with no symbol, connection or
        /// match.
        /// </summary>
        protected Symbol CurrentSymbol
        {
            get => currentSymbol;
            set
            {
                if (currentSymbol == value)
                    return;
                totalAsset = null;
                if (currentSymbol != null)
                    currentSymbol.Updated -= OnSymbolUpdated;
                currentSymbol = value;
                if (currentSymbol != null)
                {
                    currentSymbol.Updated += OnSymbolUpdated;
                    totalAsset = CurrentSymbol.Connection?.BusinessObjects.Assets?.FirstOrDefault(IsBalanceCurrency);
                }
            }
        }

        /// <summary>
        /// Moves the Updated subscription from the previous account to the new one.
        /// </summary>
        protected Account CurrentAccount
        {
            get => currentAccount;
            set
            {
                if (currentAccount == value)
                    return;
                if (currentAccount != null)
                    currentAccount.Updated -= OnAccountUpdated;
                currentAccount = value;
                if (currentAccount != null)
                    currentAccount.Updated += OnAccountUpdated;
            }
        }

        protected string BalanceCurrency => CurrentSymbol?.QuotingCurrency?.Id;

        public GateIOBalanceCalculator(GateIO_Private_API_Vendor s)
        {
            vendor = s;
        }

        /// <summary>
        /// RequestParameters must be stored first, because the CurrentCryptoAccount setter calls
        /// FindCurrentBalance, which reads the side and symbol from it. The symbol is set next so
        /// that totalAsset and BalanceCurrency are ready before any recalculation.
        /// </summary>
        protected override void PopulateAction(SettingItem[] orderSettings, OrderRequestParameters requestParameters)
        {
            RequestParameters = requestParameters;
            CurrentSymbol = requestParameters.Symbol;
            if (requestParameters.Symbol.SymbolType == SymbolType.Crypto)
            {
                isCrypto = true;
                CurrentCryptoAccount = requestParameters.Account as CryptoAccount;
            }
            CurrentAccount = requestParameters.Account;
            base.PopulateAction(orderSettings, requestParameters);
            PopulateTotal();
            UpdateTotalLink();
            Recalculate();
        }

        /// <summary>
        /// Nulling each property in turn unsubscribes every handler that PopulateAction attached.
        /// </summary>
        protected override void DisposeAction()
        {
            base.DisposeAction();
            CurrentCryptoAccount = null;
            CurrentBalance = null;
            CurrentAccount = null;
            CurrentSymbol = null;
        }

        /// <summary>
        /// Crypto text uses the balance's own asset and falls back to the base text when no balance
        /// was found; non-crypto text is null when totalAsset was not resolved.
        /// </summary>
        protected override string GetTotalLinkText()
        {
            double s = GetAvailableBalance().GetValueOrDefault();
            if (isCrypto)
            {
                if (CurrentBalance == null)
                    return base.GetTotalLinkText();
                return CurrentBalance.Asset.FormatPriceWithCurrency(GetAvailableBalance().GetValueOrDefault(), true);
            }
            return totalAsset?.FormatPriceWithCurrency(s, true);
        }

        /// <summary>
        /// The step is the share of the available balance already used, scaled by 100 twice: buying
        /// compares the total, selling the quantity. A total of 200 against 500 available gives 200
        /// * 10000 / 500 = 4000. A missing or zero balance is replaced by 1 to avoid dividing by
        /// zero.
        /// </summary>
        protected override ulong CalculateSliderStep()
        {
            double? s;
            double? available;
            if (isCrypto)
            {
                if (RequestParameters == null || CurrentBalance == null)
                    return base.CalculateSliderStep();
                if (RequestParameters.Side == Side.Buy)
                {
                    s = GetTotal();
                }
                else
                {
                    s = GetQuantity();
                }
                if (!s.HasValue)
                    return base.CalculateSliderStep();
                available = GetAvailableBalance();
                if (!available.HasValue || available.Value == 0.0)
                    available = 1.0;
                return (ulong)(s.Value * 100.0 * 100.0 / available.Value);
            }
            // Non-crypto orders compare the total on either side; a missing balance defers to the
            // base step, and a zero balance becomes 1.
            s = GetTotal();
            if (!s.HasValue)
                return base.CalculateSliderStep();
            available = GetAvailableBalance();
            if (!available.HasValue)
                return base.CalculateSliderStep();
            if (available.Value == 0.0)
                available = 1.0;
            return (ulong)(s.Value * 100.0 * 100.0 / available.Value);
        }

        /// <summary>
        /// For crypto a missing balance counts as 0 rather than null; otherwise the account balance
        /// is multiplied by GetBalanceMultiplier, which returns 1.
        /// </summary>
        protected override double? GetAvailableBalance()
        {
            if (isCrypto)
                return new double?(CurrentBalance?.AvailableBalance ?? 0.0);
            double? balance = GetAccountBalance();
            if (!balance.HasValue)
                return null;
            int? multiplier = GetBalanceMultiplier();
            if (!multiplier.HasValue)
                return null;
            return new double?(balance.Value * multiplier.Value);
        }

        /// <summary>
        /// The side decides which currency's balance applies, so the balance is looked up again
        /// before the slider moves.
        /// </summary>
        protected override void OnSideChanged()
        {
            RefreshBalance();
            UpdateSlider();
        }

        /// <summary>
        /// A link click puts the whole available balance into the total when buying, or into the
        /// quantity when selling; non-crypto orders always fill the total.
        /// </summary>
        protected override void OnLinkAction(object obj)
        {
            double s = GetAvailableBalance().GetValueOrDefault();
            if (isCrypto)
            {
                if (CurrentBalance == null || RequestParameters == null)
                    return;
                if (RequestParameters.Side == Side.Buy)
                {
                    UpdateTotal(new double?(s), SettingItemValueChangingReason.User);
                    return;
                }
                UpdateQuantity(new double?(s), SettingItemValueChangingReason.User);
                return;
            }
            UpdateTotal(new double?(s), SettingItemValueChangingReason.User);
        }

        /// <summary>
        /// Nothing changes without a slider percent or request parameters; the percent is applied
        /// to the available balance of the branch's currency.
        /// </summary>
        protected override void OnPercentChanged()
        {
            double? s = GetSliderPercent();
            double ai = GetAvailableBalance().GetValueOrDefault();
            if (!s.HasValue || RequestParameters == null)
                return;
            double aj;
            if (isCrypto)
            {
                if (CurrentBalance == null)
                    return;
                if (RequestParameters.Side == Side.Buy)
                {
                    // When buying, the slider share of the quote balance is the total the
                    // quantity buys; 40 percent of 500 gives 200.
                    aj = ai * s.Value / 100.0;
                    UpdateQuantity(new double?(aj));
                    // The total is then copied from the quantity just written and marked as a
                    // slider change; risk and risk percent follow from that quantity.
                    UpdateTotal(GetQuantity(), SettingItemValueChangingReason.Slider);
                    UpdateRisk(GetQuantity());
                    UpdateRiskPercent(GetRisk());
                    return;
                }
                else
                {
                    // When selling, the slider share of the product balance is the quantity.
                    double ak = ai * s.Value / 100.0;
                    // The order is reversed here: the total is written first and the quantity
                    // copied from it.
                    UpdateTotal(new double?(ak));
                    UpdateQuantity(GetTotal(), SettingItemValueChangingReason.Slider);
                    UpdateRisk(GetQuantity());
                    UpdateRiskPercent(GetRisk());
                    return;
                }
            }
            // Non-crypto orders set the quantity to the percent share and copy it into the total;
            // 25 percent of 1000 gives 250 for both.
            aj = ai * s.Value / 100.0;
            UpdateQuantity(new double?(aj));
            UpdateTotal(GetQuantity());
            UpdateRisk(GetQuantity());
            UpdateRiskPercent(GetRisk());
        }

        /// <summary>
        /// Updates for any asset other than the one behind CurrentBalance are ignored.
        /// </summary>
        private void OnCryptoBalanceUpdated(object s, CryptoAccountEventArgs ai)
        {
            if (CurrentBalance == null || ai.Balances.AssetId != CurrentBalance.AssetId)
                return;
            UpdateTotalLink();
            Recalculate();
        }

        private void OnSymbolUpdated(Symbol s)
        {
            // SkipChanges is held true only while the link and calculations refresh, and the
            // finally block clears it even if Recalculate throws.
            try
            {
                SkipChanges = true;
                UpdateTotalLink();
                Recalculate();
            }
            finally
            {
                SkipChanges = false;
            }
        }

        private void OnAccountUpdated(Account s)
        {
            // Same guarded refresh as for symbol updates, run when the account changes.
            try
            {
                SkipChanges = true;
                UpdateTotalLink();
                Recalculate();
            }
            finally
            {
                SkipChanges = false;
            }
        }

        private void RefreshBalance()
        {
            // The finally block refreshes the link and recalculates even if the lookup throws;
            // when the balance does change, the CurrentBalance setter has already recalculated
            // once.
            try
            {
                CurrentBalance = FindCurrentBalance();
            }
            finally
            {
                UpdateTotalLink();
                Recalculate();
            }
        }

        protected override Asset GetTotalAsset()
        {
            return totalAsset;
        }

        protected double? GetAccountBalance()
        {
            // Reads CurrentAccount with no null check, so it relies on PopulateAction having set
            // an account.
            return new double?(CurrentAccount.Balance);
        }

        protected int? GetBalanceMultiplier()
        {
            return new int?(1);
        }

        private bool IsBalanceCurrency(Asset s)
        {
            return s.Id == BalanceCurrency;
        }

        /// <summary>
        /// Returns null when there is no crypto account, its state is not Fine, the side's currency
        /// Id is empty, or the account holds no balance for that Id. Buying reads the quoting
        /// currency balance; selling reads the product balance.
        /// </summary>
        private CryptoAssetBalances FindCurrentBalance()
        {
            CryptoAccount s = CurrentCryptoAccount;
            string b;
            CryptoAssetBalances i;
            if (s == null || s.State != BusinessObjectState.Fine)
                return null;
            b = RequestParameters.Side == Side.Buy ?
                RequestParameters.Symbol?.QuotingCurrency?.Id :
                RequestParameters.Symbol?.Product?.Id;
            if (string.IsNullOrEmpty(b))
                return null;
            if (!CurrentCryptoAccount.TryGetAssetBalances(b, out i))
                return null;
            return i;
        }
    }
}
