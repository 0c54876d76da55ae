/*
 * Derives per-token available balances and order-entry maximums for the trading platform.
 * AccountInfoBalanceCalculator and MarginRatioBalanceCalculator read token info, positions, open
 * orders and account collateral from an IBalanceCalculationContext and write AvailableBalance back
 * onto each balance in the collection they are given. The two order-entry calculators turn a
 * provider's balance and multiplier into the maximum amount behind the order form's link and
 * slider, and refresh the link when the provider reports a balance change. The remaining types
 * hold connection endpoints and keys, compute HMAC-SHA256 signatures and name WebSocket topics.
 */
namespace WooXVendor.Core 
{
	using IBalanceCalculator = global::TradingPlatform.BusinessLayer.IBalanceCalculator;
	using BalanceCollection = global::WooXVendor.Models.WooXBalances;
	using TokenBalance = global::WooXConnector.Models.WooXBalanceItem;
	using TokenInfo = global::Unbroken.WooXVendor.ClientGetCoinMarginRatioData;
	using PositionInfo = global::WooXVendor.Models.Private.WooXPositionInfo;

	/// <summary>
	/// Sets AvailableBalance for each token from account-level total and free collateral, and
	/// handles the settlement asset apart from other tokens.
	/// </summary>
	internal class AccountInfoBalanceCalculator : IBalanceCalculator, System.IDisposable
	{
		private const string SettlementAsset = "USDT";

		private readonly Common.IBalanceCalculationContext context;

		public AccountInfoBalanceCalculator(Common.IBalanceCalculationContext context)
		{
			this.context = context;
		}

		/// <summary>
		/// Updates each balance object in place, in the collection's enumeration order.
		/// </summary>
		public void Calculate(BalanceCollection balances)
		{
			foreach (System.Collections.Generic.KeyValuePair<string, TokenBalance> pair in balances.Balances)
			{
				TokenBalance balance = pair.Value;
				TokenInfo tokenInfo;
				if (!this.context.TryGetTokenInfo(pair.Key, out tokenInfo))
				{
					// Positions without token info are skipped; later positions in the
					// collection still get a freshly computed AvailableBalance.
					continue;
				}
				// The absolute value means a negative outstanding holding reduces the balance the
				// same way a positive one does.
				double outstanding = System.Math.Abs(pair.Value.OutstandingHolding.Value);
				// Account info is fetched again for each token. If it is null the method returns
				// at once, so tokens already handled keep their new values and the rest keep their
				// old ones.
				global::Unbroken.WooXVendor.ClientPositionsData<PositionInfo[]> accountInfo = this.context.GetAccountInfo();
				if (accountInfo == null)
				{
					return;
				}
				if (pair.Key == ProtectedStrings.SettlementAssetName())
				{
				    // Sums (mark − settle) × holding over the token's positions, so mark 110,
				    // settle 100 and holding 2 give 20.
				    double? exposureNotionalsum = System.Linq.Enumerable.Sum<PositionInfo>(this.context.GetPositions(tokenInfo), delegate(PositionInfo position) { return (position.MarkPrice - position.SettlePrice) * position.Holding; });
                    // Used collateral is total minus free, less the exposure sum only when that
                    // sum is not negative. For example, total 1000, free 700 and exposure 20 give
                    // 280. If either collateral value is null the result is null and the balance
                    // is left unchanged.
                    double? methodamount = (exposureNotionalsum < 0d) ? (accountInfo.TotalCollateral - accountInfo.FreeCollateral) : (accountInfo.TotalCollateral - accountInfo.FreeCollateral - exposureNotionalsum);
					if (exposureNotionalsum != null && methodamount != null)
					{
						// When used collateral is non-zero, the balance is holding − used + any
						// negative exposure − outstanding + interest, floored at 0, so holding
						// 500, used 280, exposure 20, outstanding 10 and interest 0 give 210. When
						// it is zero, the balance is holding − frozen − outstanding + interest,
						// with no floor.
						if (methodamount.Value != 0.0)
						{
							balance.AvailableBalance = new System.Nullable<double>(System.Math.Max(0.0, balance.Holding.Value - methodamount.Value + System.Math.Min(exposureNotionalsum.Value, 0.0) - outstanding + balance.Interest.Value));
						}
						else
						{
							balance.AvailableBalance = new System.Nullable<double>(balance.Holding.Value - balance.Frozen.Value - outstanding + balance.Interest.Value);
						}
					}
				}
				else
				{
					// Collateral tokens are capped by the units the free collateral covers, free ÷
					// mark ÷ collateral ratio. For example, holding 3, outstanding 1, free 700,
					// mark 100 and ratio 0.7 give min(2, 10) = 2. The continue skips the fallback
					// below.
					if (tokenInfo.CanCollateral)
					{
						if (accountInfo.FreeCollateral != null)
						{
							balance.AvailableBalance = new System.Nullable<double>(System.Math.Max(0.0, System.Math.Min(balance.Holding.Value - outstanding, accountInfo.FreeCollateral.Value / balance.MarkPrice.Value / tokenInfo.CollateralRatio.Value)));
							continue;
						}
					}
					// Fallback for non-collateral tokens, or for collateral tokens with no free
					// collateral value: holding − outstanding + interest, floored at 0.
					balance.AvailableBalance = new System.Nullable<double>(System.Math.Max(0.0, balance.Holding.Value - outstanding + balance.Interest.Value));
				}
			}
		}

		public void Dispose()
		{
		}
	}

	/// <summary>
	/// Works in two passes over the same collection. The first sums collateral, order-implied debt
	/// and long exposure across all tokens. The second uses the resulting margin ratio to set each
	/// token's AvailableBalance, so it relies on the first having seen every token.
	/// </summary>
	internal class MarginRatioBalanceCalculator : IBalanceCalculator, System.IDisposable
	{
		private readonly Common.IBalanceCalculationContext context;

		public MarginRatioBalanceCalculator(Common.IBalanceCalculationContext context)
		{
			this.context = context;
		}

		public void Calculate(BalanceCollection balances)
		{
			double borrowCollateral = 0.0;
			double borrowDebt = 0.0;
			double longPosition = 0.0;

			foreach (System.Collections.Generic.KeyValuePair<string, TokenBalance> pair in balances.Balances)
			{
				string symbol = pair.Key;
				TokenBalance balance = pair.Value;

				TokenInfo info;
				if (!this.context.TryGetTokenInfo(symbol, out info))
				{
					continue;
				}

				if (info.CanCollateral)
				{
					double buy = 0.0;
					double sell = 0.0;
					double sellCost = 0.0;
					double buyCost = 0.0;

					foreach (TradingPlatform.BusinessLayer.Integration.MessageOpenOrder order in this.context.GetOpenOrders(info))
					{
						if (order.Side == TradingPlatform.BusinessLayer.Side.Buy)
						{
							buyCost += order.TotalQuantity * order.Price;
							buy += order.TotalQuantity;
						}
						else
						{
							sellCost += order.TotalQuantity * order.Price;
							sell += order.TotalQuantity;
						}
					}
					// Collateral value net of interest, both at mark price, so holding 2, mark
					// 100, ratio 0.8 and interest 0.1 give 160 − 10 = 150.
					borrowCollateral += balance.Holding.Value * balance.MarkPrice.Value * info.CollateralRatio.Value - balance.Interest.Value * balance.MarkPrice.Value;

					if (!info.Stable)
					{
						// For a non-negative holding this equals the buy quantity. For a negative
						// holding h it is max(h + buy, 0), so holding −1 with 3 bought gives 2.
						double totalActiveBuy = System.Math.Max(balance.Holding.Value + buy - System.Math.Max(balance.Holding.Value, 0.0), 0.0);

						// The guard avoids dividing by zero. The uncovered share of the average
						// buy price is charged per unit, so 3 units costing 300 at ratio 0.8 add 3
						// × 100 × 0.2 = 60.
						if (buy > 0)
						{
							borrowDebt += totalActiveBuy * (buyCost / buy * (1.0 - info.CollateralRatio.Value));
						}

						// Holding and interest are both valued at mark, plus pending
						// exposure.
						longPosition += System.Math.Abs(balance.Holding.Value) * balance.MarkPrice.Value + System.Math.Abs(balance.Interest.Value) * balance.MarkPrice.Value + balance.PendingExposure.Value;
					}
				}
				else
				{
					// Tokens that cannot be collateral count the full notional of their buy orders
					// as debt, and their holdings add nothing to collateral.
					double buyCost = System.Linq.Enumerable.Sum<TradingPlatform.BusinessLayer.Integration.MessageOpenOrder>(
						System.Linq.Enumerable.Where<TradingPlatform.BusinessLayer.Integration.MessageOpenOrder>(
							this.context.GetOpenOrders(info),
							delegate(TradingPlatform.BusinessLayer.Integration.MessageOpenOrder x) { return x.Side == TradingPlatform.BusinessLayer.Side.Buy; }),
						delegate(TradingPlatform.BusinessLayer.Integration.MessageOpenOrder x) { return x.TotalQuantity * x.Price; }
					);
					borrowDebt += buyCost;
				}
			}

			double totalCollateral = borrowCollateral - borrowDebt;

			foreach (System.Collections.Generic.KeyValuePair<string, TokenBalance> pair2 in balances.Balances)
			{
				string symbol2 = pair2.Key;
				TokenBalance balance2 = pair2.Value;

				TokenInfo info2;
				if (!this.context.TryGetTokenInfo(symbol2, out info2))
				{
					continue;
				}

				// The ratio depends only on the first-pass totals, so it is the same for each
				// token, and it is 1000 when there is no long position. For example, 150 net
				// collateral over 300 long gives 0.5.
				double marginRatio = (longPosition != 0.0) ? (totalCollateral / longPosition) : 1000.0;
				double marginFactor = info2.MarginFactor.Value;

				// Quantity already committed: outstanding holding plus interest, both as absolute
				// values.
				double consumeLongPosition = System.Math.Abs(balance2.OutstandingHolding.Value);
				double consumeLongInterest = System.Math.Abs(balance2.Interest.Value) + consumeLongPosition;

				if (!info2.Stable && info2.CanCollateral)
				{
					double sellItemWorstCost = 0;
					double buyItemWorstCost = 0;

					// Only the larger of the buy and sell order notionals is added to exposure
					// below.
					foreach (TradingPlatform.BusinessLayer.Integration.MessageOpenOrder order in this.context.GetOpenOrders(info2))
					{
						if (order.Side == TradingPlatform.BusinessLayer.Side.Buy)
						{
							buyItemWorstCost += order.TotalQuantity * order.Price;
						}
						else
						{
							sellItemWorstCost += order.TotalQuantity * order.Price;
						}
					}

					// Units that can be freed without breaching the margin factor. The collateral
					// left after margin on long exposure (less this token's pending exposure, plus
					// its larger order side) is divided by mark and by ratio − factor, capped by
					// holding − committed and floored at 0. For example, collateral 150, factor
					// 0.1, long 300, pending 0, larger side 200, mark 100 and ratio 0.8 give 100 ÷
					// 100 ÷ 0.7 ≈ 1.43, below 2 − 0.1 = 1.9.
					double availableCollateral = System.Math.Max(0.0, System.Math.Min(
						balance2.Holding.Value - consumeLongInterest,
						System.Math.Max(0.0, totalCollateral - marginFactor * (longPosition - balance2.PendingExposure.Value + System.Math.Max(buyItemWorstCost, sellItemWorstCost))) / balance2.MarkPrice.Value / (info2.CollateralRatio.Value - marginFactor)));

					// There are three bands. At or below the margin factor, and at or above the
					// collateral ratio, the balance is holding − committed floored at 0, which
					// both inner branches give. Between them it is availableCollateral.
					if (marginRatio <= marginFactor)
					{
						if (balance2.Holding.Value - consumeLongInterest >= 0)
						{
							balance2.AvailableBalance = new System.Nullable<double>(System.Math.Max(0.0, balance2.Holding.Value - consumeLongInterest));
						}
						else
						{
							balance2.AvailableBalance = new System.Nullable<double>(0.0);
						}
					}
					else if (marginRatio < info2.CollateralRatio.Value)
					{
						balance2.AvailableBalance = new System.Nullable<double>(availableCollateral);
					}
					else
					{
						balance2.AvailableBalance = new System.Nullable<double>(System.Math.Max(0.0, balance2.Holding.Value - consumeLongInterest));
					}
				}
				else if (info2.Stable)
				{
					// Stable tokens are capped by net collateral minus margin on all long
					// exposure, and this cap applies only when the ratio is above the margin
					// factor.
					double availableStable = System.Math.Max(0.0, System.Math.Min(
						balance2.Holding.Value - consumeLongInterest,
						totalCollateral - marginFactor * longPosition));

					if (marginRatio <= marginFactor)
					{
						if (balance2.Holding.Value - consumeLongInterest >= 0)
						{
							balance2.AvailableBalance = new System.Nullable<double>(System.Math.Max(0.0, balance2.Holding.Value - consumeLongInterest));
						}
						else
						{
							balance2.AvailableBalance = new System.Nullable<double>(0.0);
						}
					}
					else
					{
						balance2.AvailableBalance = new System.Nullable<double>(availableStable);
					}
				}
				else if (!info2.CanCollateral)
				{
					double availableToken = System.Math.Max(0.0, balance2.Holding.Value - consumeLongInterest);

					if (marginRatio <= marginFactor)
					{
						if (balance2.Holding.Value - consumeLongInterest >= 0)
						{
							balance2.AvailableBalance = new System.Nullable<double>(System.Math.Max(0.0, balance2.Holding.Value - consumeLongInterest));
						}
						else
						{
							balance2.AvailableBalance = new System.Nullable<double>(0.0);
						}
					}
					else
					{
						balance2.AvailableBalance = new System.Nullable<double>(availableToken);
					}
				}
			}
		}

		public void Dispose()
		{
		}
	}
}

namespace WooXVendor.Common 
{
    /// <summary>
    /// Order-form helper whose maximum amount is the provider's balance in the symbol's quoting
    /// currency times the provider's multiplier. That maximum drives the total link text, the link
    /// click, the slider step and the percent-driven quantity.
    /// </summary>
    internal class CryptoOrderBalanceCalculator : TradingPlatform.BusinessLayer.CryptoBalanceCalculator
    {
        private readonly IOrderBalanceProvider balanceProvider;

        protected TradingPlatform.BusinessLayer.Asset TotalAsset
        {
            get
            {
                TradingPlatform.BusinessLayer.Symbol symbol = this.RequestParameters.Symbol;
                return (symbol != null) ? symbol.QuotingCurrency : null;
            }
        }

        protected TradingPlatform.BusinessLayer.Asset BalanceAsset
        {
            get
            {
                TradingPlatform.BusinessLayer.Symbol symbol = this.RequestParameters.Symbol;
                return (symbol != null) ? symbol.QuotingCurrency : null;
            }
        }

        public CryptoOrderBalanceCalculator(IOrderBalanceProvider balanceProvider)
        {
            this.balanceProvider = balanceProvider;
            // Subscribing here and unsubscribing in DisposeAction keeps the link text refreshed on
            // each balance update.
            this.balanceProvider.SubscribeBalanceUpdated(new System.Action(this.OnBalanceUpdated));
        }

        protected override void PopulateAction(TradingPlatform.BusinessLayer.SettingItem[] orderSettings, TradingPlatform.BusinessLayer.OrderRequestParameters requestParameters)
        {
            base.PopulateAction(orderSettings, requestParameters);
            base.UpdateTotalLink();
        }

        protected override void DisposeAction()
        {
            base.DisposeAction();
            if (this.balanceProvider != null)
            {
                // A new delegate for the same method and instance compares equal to the one
                // subscribed.
                this.balanceProvider.UnsubscribeBalanceUpdated(new System.Action(this.OnBalanceUpdated));
            }
        }

        protected override TradingPlatform.BusinessLayer.Asset GetTotalAsset()
        {
            return this.TotalAsset;
        }

        /// <summary>
        /// Falls back to the base text when no maximum is known. A known maximum implies
        /// BalanceAsset was non-null when it was computed.
        /// </summary>
        protected override string GetTotalLinkText()
        {
            double? amount = this.GetMaxAvailableAmount();
            if (amount == null)
            {
                return base.GetTotalLinkText();
            }
            double value = amount.GetValueOrDefault();
            return this.BalanceAsset?.FormatPriceWithCurrency(value, true);
        }

        protected override void OnLinkAction(object obj)
        {
            double? amount = this.GetMaxAvailableAmount();
            if (amount == null)
            {
                return;
            }
            double value = amount.GetValueOrDefault();
            // TotalAsset and BalanceAsset both read the symbol's QuotingCurrency, so this compares
            // two reads of the same property. When they match, the maximum fills the total;
            // otherwise it fills the quantity.
            if (ReferenceEquals(this.TotalAsset, this.BalanceAsset))
            {
                base.UpdateTotal(new System.Nullable<double>(value), TradingPlatform.BusinessLayer.SettingItemValueChangingReason.UserInput);
            }
            else
            {
                base.UpdateQuantity(new System.Nullable<double>(value), TradingPlatform.BusinessLayer.SettingItemValueChangingReason.UserInput);
            }
        }

        /// <summary>
        /// The step is the current total as a percentage of the maximum, in hundredths of a percent
        /// and truncated, so total 25 with maximum 200 gives 25 × 100 × 100 ÷ 200 = 1250. A zero
        /// maximum is treated as 1 to avoid dividing by zero.
        /// </summary>
        protected override ulong CalculateSliderStep()
        {
            double? amount = this.GetMaxAvailableAmount();
            if (amount != null)
            {
                double divisor = amount.GetValueOrDefault();
                if (divisor == 0.0)
                {
                    divisor = 1.0;
                }
                double? total = base.GetTotal();
                double percentFactor = 100.0;
                double? totalPercent = total * percentFactor;
                double precisionFactor = 100.0;
                double? scaled = totalPercent * precisionFactor;
                double? step = scaled / divisor;
                // When GetTotal is null the base step is used.
                return step.HasValue ? (ulong)step.Value : base.CalculateSliderStep();
            }
            return base.CalculateSliderStep();
        }

        protected override void OnPercentChanged()
        {
            double? amount = this.GetMaxAvailableAmount();
            if (amount != null)
            {
                double maxAmount = amount.GetValueOrDefault();
                double? sliderPercent = base.GetSliderPercent();
                if (sliderPercent != null)
                {
                    double percent = sliderPercent.GetValueOrDefault();
                    // Quantity is the slider percent of the maximum, so 25 percent of 200 gives
                    // 50. Total, risk and risk percent are then derived in that order, each from
                    // the value set before it.
                    double quantity = maxAmount * percent / 100.0;
                    base.UpdateQuantity(new System.Nullable<double>(quantity));
                    base.UpdateTotal(base.GetQuantity());
                    base.UpdateRisk(base.GetQuantity());
                    base.UpdateRiskPercent(base.GetRisk());
                }
            }
        }

        private void OnBalanceUpdated()
        {
            base.UpdateTotalLink();
        }

        /// <summary>
        /// Returns null when there is no symbol or either provider value is missing; otherwise
        /// balance times multiplier, for example 150 × 2 = 300.
        /// </summary>
        private double? GetMaxAvailableAmount()
        {
            double? result;
            if (this.BalanceAsset == null)
            {
                result = null;
            }
            else
            {
                double? balance = this.balanceProvider.GetBalance(this.BalanceAsset, this.RequestParameters);
                double? multiplier = this.balanceProvider.GetBalanceMultiplier(this.RequestParameters.Symbol, this.RequestParameters.Account);
                if (balance == null || multiplier == null)
                {
                    result = null;
                }
                else
                {
                    result = new double?(balance.GetValueOrDefault() * multiplier.GetValueOrDefault());
                }
            }
            return result;
        }
    }

    /// <summary>
    /// Multi-asset variant that takes the base's current balance entry rather than the provider's
    /// balance, scales it by the provider's multiplier, and reports NaN instead of null when a
    /// value is missing.
    /// </summary>
    internal class MultiAssetOrderBalanceCalculator : TradingPlatform.BusinessLayer.MultiAssetBalanceCalculator
    {
        private readonly IOrderBalanceProvider balanceProvider;

        protected TradingPlatform.BusinessLayer.Asset TotalAsset
        {
            get
            {
                TradingPlatform.BusinessLayer.Symbol symbol = base.RequestParameters.Symbol;
                return (symbol != null) ? symbol.QuotingCurrency : null;
            }
        }

        protected TradingPlatform.BusinessLayer.Asset BalanceAsset
        {
            get
            {
                TradingPlatform.BusinessLayer.Symbol symbol = base.RequestParameters.Symbol;
                return (symbol != null) ? symbol.QuotingCurrency : null;
            }
        }

        public MultiAssetOrderBalanceCalculator(IOrderBalanceProvider balanceProvider)
        {
            this.balanceProvider = balanceProvider;
            this.balanceProvider.SubscribeBalanceUpdated(new System.Action(this.OnBalanceUpdated));
        }

        private void OnBalanceUpdated()
        {
            base.UpdateTotalLink();
        }

        protected override double? GetAvailableBalance()
        {
            double? result;
            if (this.BalanceAsset == null)
            {
                result = new double?(double.NaN);
            }
            else
            {
                double? availableBalance = base.CurrentBalance?.AvailableBalance;
                double? multiplier = this.balanceProvider.GetBalanceMultiplier(base.RequestParameters.Symbol, base.RequestParameters.Account);
                if (availableBalance != null && multiplier != null)
                {
                    result = new double?(availableBalance.Value * multiplier.Value);
                }
                else
                {
                    result = new double?(double.NaN);
                }
            }
            return result;
        }
    }
}

namespace WooXVendor.Core {
    /// <summary>
    /// Read-only holder for REST and WebSocket endpoints, credentials and connection name, all set
    /// once in the constructor.
    /// </summary>
    internal class WooXConnectionSettings : WooXSettingsBase, Common.IWooXConnectionSettings
    {
        private readonly string restApi;
        private readonly string applicationId;
        private readonly string historicalKlineRestApi;
        private readonly string marketWs;
        private readonly string tradingWs;
        private readonly string apiKey;
        private readonly string secretKey;
        private readonly string connectionName;

        public string RestAPI
        {
            get
            {
                return this.restApi;
            }
        }

        public string ApplicationId
        {
            get
            {
                return this.applicationId;
            }
        }

        public string HistoricalKlineRestAPI
        {
            get
            {
                return this.historicalKlineRestApi;
            }
        }

        public string MarketWs
        {
            get
            {
                return this.marketWs;
            }
        }

        public string TradingWs
        {
            get
            {
                return this.tradingWs;
            }
        }

        public string ApiKey
        {
            get
            {
                return this.apiKey;
            }
        }

        public string SecretKey
        {
            get
            {
                return this.secretKey;
            }
        }

        public string ConnectionName
        {
            get
            {
                return this.connectionName;
            }
        }

        /// <summary>
        /// Parameter order differs from field order: historicalKlineRestApi comes second and
        /// applicationId third, so positional callers must follow this list.
        /// </summary>
        public WooXConnectionSettings(string restApi, string historicalKlineRestApi, string applicationId, string marketWs, string tradingWs, string apiKey, string secretKey, string connectionName)
        {
            this.restApi = restApi;
            this.applicationId = applicationId;
            this.historicalKlineRestApi = historicalKlineRestApi;
            this.marketWs = marketWs;
            this.tradingWs = tradingWs;
            this.apiKey = apiKey;
            this.secretKey = secretKey;
            this.connectionName = connectionName;
        }
    }
}

namespace WooXVendor.Common
{
    /// <summary>
    /// Computes HMAC-SHA256 over the UTF-8 encodings of key and message and returns the 32-byte
    /// digest as Base64 or as hex text.
    /// </summary>
    internal class HmacSignatureHelper
    {
        public static string SignBase64(string key, string message)
        {
            return System.Convert.ToBase64String(HmacSignatureHelper.ComputeHmac(System.Text.Encoding.UTF8.GetBytes(key), System.Text.Encoding.UTF8.GetBytes(message)));
        }

        public static string SignHex(string key, string message)
        {
            // BitConverter.ToString writes uppercase hex pairs joined by a separator, which
            // Replace then rewrites using two ProtectedStrings values.
            return System.BitConverter.ToString(HmacSignatureHelper.ComputeHmac(System.Text.Encoding.UTF8.GetBytes(key), System.Text.Encoding.UTF8.GetBytes(message))).Replace(ProtectedStrings.HexSeparator(), ProtectedStrings.HexSeparatorReplacement());
        }

        private static byte[] ComputeHmac(byte[] key, byte[] message)
        {
            byte[] result;
            // The using block disposes the HMAC instance once the hash is computed.
            using (System.Security.Cryptography.HMACSHA256 hmacsha = new System.Security.Cryptography.HMACSHA256(key))
            {
                result = hmacsha.ComputeHash(message);
            }
            return result;
        }
    }

    /// <summary>
    /// Lower-case WebSocket topic names held as compile-time constants.
    /// </summary>
    internal class WebSocketTopics
    {
        internal const string Trade = "trade";

        internal const string Bbo = "bbo";

        internal const string OrderBookUpdate = "orderbookupdate";

        internal const string Ticker = "ticker";

        internal const string MarkPrice = "markprice";

        internal const string OpenInterest = "openinterest";

        internal const string IndexPrice = "indexprice";

        internal const string EstFundingRate = "estfundingrate";

        internal const string Position = "position";

        internal const string Balance = "balance";

        internal const string PositionInfo = "positioninfo";

        internal const string ExecutionReport = "executionreport";

        internal const string AlgoExecutionReportV2 = "algoexecutionreportv2";
    }
}
