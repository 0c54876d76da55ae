/*
 * Serves spot-market symbols and currencies from caches that Connect fills. Connect checks API
 * status and then fetches symbols and currencies in turn, returning a failed or cancelled result
 * at the first error message or cancellation. Symbol and asset queries convert the cached entries
 * to platform messages. Subscribe and unsubscribe look the symbol up in the product cache and call
 * the matching stream method on the spot API. IsContainsSymbol reads the same cache, which is how
 * KuCoinVendor routes a symbol to this sub-vendor.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace KuCoin.SubVendors
{
    class KuCoinVendorSpotSubVendor : KuCoinVendorSubVendor
    {
        /// <summary>
        /// The spot API client, also passed to the base class. Every REST request and stream
        /// subscription here goes through it.
        /// </summary>
        private readonly KuCoinSpotApi post;
        /// <summary>
        /// Spot symbols keyed by SymbolId and filled by Connect. A later entry with the same id
        /// replaces the earlier one.
        /// </summary>
        protected readonly IDictionary<string, KuCoinSpotSymbol> _products;
        /// <summary>
        /// Currencies keyed by Id, filled by Connect in the same way.
        /// </summary>
        protected readonly IDictionary<string, KuCoin.KuCoinCurrency> _currencies;

        public KuCoinVendorSpotSubVendor(KuCoinSpotApi post)
            : base(post)
        {
            this.post = post;
            _currencies = new Dictionary<string, KuCoin.KuCoinCurrency>();
            _products = new Dictionary<string, KuCoinSpotSymbol>();
        }

        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            var token = connectRequestParameters.CancellationToken;

            // A failed status check without a message falls back to a generic failure text.
            if (!post.try_get_API_status(token, out var message))
                return ConnectionResult.CreateFail(message ?? Strings.Unhandled_exception_occurred_while_checking_API_Status);

            // A non-empty message counts as failure even though an array is returned, and then
            // nothing is added to the product cache.
            var prodList = post.GetSymbols(token, out message);
            if (!string.IsNullOrEmpty(message))
                return ConnectionResult.CreateFail(message);

            // Cancellation is checked after each request so that the result of a cancelled request
            // is not cached.
            if (token.IsCancellationRequested)
                return ConnectionResult.CreateCancelled(Strings.Successfully);

            foreach (var prodItem in prodList)
            {
                _products[prodItem.SymbolId] = prodItem;
            }

            var currencyList = post.GetAssets(token, out message);
            if (!string.IsNullOrEmpty(message))
                return ConnectionResult.CreateFail(message);

            if (token.IsCancellationRequested)
                return ConnectionResult.CreateCancelled(Strings.Successfully);

            foreach (var currencyItem in currencyList)
            {
                _currencies[currencyItem.Id] = currencyItem;
            }

            return ConnectionResult.CreateSuccess(Strings.Successfully_Get_Products_and_Currencies_list);
        }

        /// <summary>
        /// Every spot symbol is reported as Crypto, matching the SymbolType set in
        /// convert_to_message_symbol.
        /// </summary>
        public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
        {
            return new MessageSymbolTypes { SymbolTypes = new List<SymbolType> { SymbolType.Crypto } };
        }

        public override IList<MessageAsset> GetAssets(CancellationToken token)
        {
            return _currencies.Values.Select(select_message_asset).ToList();
        }

        public override IList<MessageSymbol> GetSymbols(CancellationToken token)
        {
            return _products.Values.Select(select_message_symbol).ToList();
        }

        /// <summary>
        /// Symbols not in the product cache are ignored, and subscribe types other than Quote, Last
        /// and Level2 fall through the switch with no action. UnSubscribeSymbol mirrors this with
        /// the unsubscribe calls.
        /// </summary>
        public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            if (!_products.TryGetValue(parameters.SymbolId, out var prodItem))
                return;

            switch (parameters.SubscribeType)
            {
                case SubscribeQuoteType.Quote:
                    post.sub_quote_sucess(prodItem);
                    break;
                case SubscribeQuoteType.Last:
                    post.sub_last_trade_sucess(prodItem);
                    break;
                case SubscribeQuoteType.Level2:
                    post.subscribe_level2_snapshot_sucess(prodItem);
                    break;
            }
        }

        public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            if (!_products.TryGetValue(parameters.SymbolId, out var prodItem))
                return;

            switch (parameters.SubscribeType)
            {
                case SubscribeQuoteType.Quote:
                    post.unsub_quote_sucess(prodItem);
                    break;
                case SubscribeQuoteType.Last:
                    post.unsub_last_trade_sucess(prodItem);
                    break;
                case SubscribeQuoteType.Level2:
                    post.unsubscribe_level2_snapshot_sucess(prodItem);
                    break;
            }
        }

        /// <summary>
        /// Maps a spot symbol to the platform. Name and Description join the base and quote
        /// currency with different delimiters. The base increment sets both the lot step and the
        /// notional step, base min and max sizes bound the lot, and a single variable tick uses the
        /// price increment. Realtime change, tick and volume calculation are turned off.
        /// </summary>
        private MessageSymbol convert_to_message_symbol(KuCoinSpotSymbol productItem)
        {
            var messageSymbol = new MessageSymbol(productItem.SymbolId)
            {
                Name = $"{productItem.BaseCurrency}{Strings.Currency_Delimiter}{productItem.QuoteCurrency}",
                Description = $"{productItem.BaseCurrency}{Strings.Description_Delimiter}{productItem.QuoteCurrency}",
                ProductAssetId = productItem.BaseCurrency,
                QuotingCurrencyAssetID = productItem.QuoteCurrency,
                ExchangeId = Strings.Exchange,
                HistoryType = HistoryType.Last,
                SymbolType = SymbolType.Crypto,
                LotSize = 1,
                NotionalValueStep = productItem.BaseIncrement.Value,
                MaxLot = productItem.BaseMaxSize.Value,
                MinLot = productItem.BaseMinSize.Value,
                LotStep = productItem.BaseIncrement.Value,
                AllowCalculateRealtimeChange = false,
                AllowCalculateRealtimeTicks = false,
                AllowCalculateRealtimeVolume = false,
                AllowAbbreviatePriceByTickSize = true,
                VariableTickList = new List<VariableTick> { new VariableTick(productItem.PriceIncrement.Value, 1, null) },
                SymbolAdditionalInfo = new List<AdditionalInfoItem>
                {
                    new AdditionalInfoItem
                    {
                        // Shows whether margin trading is allowed as a Yes or No string in the
                        // symbol's additional info.
                        Id = Strings.Margin_Trading,
                        GroupInfo = Strings.Additional_Info,
                        SortIndex = 10,
                        NameKey = loc.key(Strings.If_Margin_Trading_Is_Allowed),
                        ToolTipKey = loc.key(Strings.If_Margin_Trading_Is_Allowed),
                        DataType = ComparingType.String,
                        Value = productItem.IsMarginEnabled ? Strings.Yes : Strings.No
                    }
                }
            };
            return messageSymbol;
        }

        /// <summary>
        /// MinimumChange is 10 to the power of minus Precision. For example, Precision 8 gives
        /// 0.00000001 and Precision 0 gives 1.
        /// </summary>
        protected MessageAsset convert_to_message_asset(KuCoin.KuCoinCurrency currencyItem)
        {
            return new MessageAsset
            {
                Id = currencyItem.Id,
                Description = currencyItem.FullName,
                Name = currencyItem.Name,
                MinimumChange = Math.Pow(10, -currencyItem.Precision),
            };
        }

        public override bool IsContainsSymbol(string symbolId)
        {
            return _products.ContainsKey(symbolId);
        }

        /// <summary>
        /// Returns the cached spot symbol as its KuCoinSymbol base type. For an unknown id, market
        /// is null and the result is false.
        /// </summary>
        public override bool try_get_symbol(string symbolId, out KuCoinSymbol market)
        {
            market = null;
            if (_products.TryGetValue(symbolId, out var _symbol))
            {
                market = _symbol;
                return true;
            }

            return false;
        }

        /// <summary>
        /// Adapter for the Select in GetAssets that only forwards to convert_to_message_asset.
        /// </summary>
        private MessageAsset select_message_asset(KuCoin.KuCoinCurrency source)
        {
            return convert_to_message_asset(source);
        }

        /// <summary>
        /// Adapter for the Select in GetSymbols that only forwards to convert_to_message_symbol.
        /// </summary>
        private MessageSymbol select_message_symbol(KuCoinSpotSymbol source)
        {
            return convert_to_message_symbol(source);
        }
    }
}
