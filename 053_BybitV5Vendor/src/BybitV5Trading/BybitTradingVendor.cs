/*
 * Connects the trading platform to a Bybit account and keeps an in-memory picture of that
 * account's orders, positions and wallet coins. Connect loads the API key and account info first.
 * For each enabled category it then loads positions, fee rates, wallet balances and spot cross
 * rates, and it loads open orders last. After connection, stream events for orders, positions,
 * executions and wallets update the three caches and push platform messages, while two repeated
 * actions refresh cross rates and balances every ten seconds. Trading calls turn platform request
 * parameters into Bybit requests and map the client's error text to operation results. History
 * calls page orders and executions in seven-day windows.
 */
using BybitV5API;
using BybitV5API.API;
using BybitV5API.API.Models;
using BybitV5API.API.Requests;
using BybitV5API.API.Responses;
using BybitV5API.Market;
using BybitV5API.Trading;
using BybitV5API.Utils;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading.RateLimiting;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.DataLayer.ExternalMarketDataVendor;
using BybitV5Vendor;
using BybitV5Vendor.Internal;
using AdditionalInfoItem = TradingPlatform.BusinessLayer.AdditionalInfoItem;
using CancellationToken = System.Threading.CancellationToken;
using CancellationTokenSource = System.Threading.CancellationTokenSource;
using EditingInfo = TradingPlatform.BusinessLayer.EditingInfo;
using MarginInfo = TradingPlatform.BusinessLayer.Integration.MarginInfo;
using PnL = TradingPlatform.BusinessLayer.PnL;
using PnLItem = TradingPlatform.BusinessLayer.PnLItem;
using PnLItemBasic = TradingPlatform.BusinessLayer.PnLItemBasic;
using PnLRequestParameters = TradingPlatform.BusinessLayer.PnLRequestParameters;
using SettingItemLabel = TradingPlatform.BusinessLayer.SettingItemLabel;

namespace BybitV5Trading
{
    /// <summary>
    /// Symbol handling and the base connection come from BybitV5VendorServiceImpl; this class adds
    /// account state on top. apiKeyInformation is assigned only inside Connect, so the converters,
    /// GetRules, GetAccounts, the category helpers and the AllowTo properties all expect a
    /// completed Connect before they are called.
    /// </summary>
    internal class BybitTradingVendor : BybitV5VendorServiceImpl, ISymbolLookup
    {
        /// <summary>
        /// Client for interacting with the Bybit trading API.
        /// </summary>
        private readonly BybitTradingClient tradingClient;

        /// <summary>
        /// Open Orders storage
        /// </summary>
        private readonly TradingObjectCache<BybitCategory, string, BybitOrder> openOrders;

        /// <summary>
        /// Open Positions Storage
        /// </summary>
        private readonly TradingObjectCache<BybitCategory, string, BybitPosition> openPositions;

        /// <summary>
        /// Wallet Coin Balance Storage
        /// </summary>
        private readonly TradingObjectCache<BybitAccountType, string, BybitWalletCoinBalance> walletBalances;

        /// <summary>
        /// Cross Rate Cache
        /// </summary>
        private readonly IDictionary<BybitAccountType, CrossRateCache> crossRates;

        /// <summary>
        /// API Key Information (permissions, uid, etc)
        /// </summary>
        private BybitApiKeyInformation apiKeyInformation;

        /// <summary>
        /// Backing flag for LoadUserTradesHistory. When it is false, GetTrades returns an empty
        /// list without any request, and GetTradesMetadata reports that local storage is not
        /// allowed.
        /// </summary>
        private bool loadUserTradesHistory;
        /// <summary>
        /// Backing flag for LoadUserOrdersHistory. When it is false, GetOrdersHistory returns an
        /// empty list before any category or interval is touched.
        /// </summary>
        private bool loadUserOrdersHistory;

        /// <summary>
        /// The getter is public but the setter is internal, so only code in this assembly can
        /// switch trade history loading on or off.
        /// </summary>
        public bool LoadUserTradesHistory
        {
            get => loadUserTradesHistory;
            internal set => loadUserTradesHistory = value;
        }

        /// <summary>
        /// Same pattern as LoadUserTradesHistory: a public read with an internal write.
        /// </summary>
        public bool LoadUserOrdersHistory
        {
            get => loadUserOrdersHistory;
            internal set => loadUserOrdersHistory = value;
        }

        /// <summary>
        /// Allows trading option contracts
        /// </summary>
        internal bool AllowToTradeOptions => ClientSettings.UseOptions && !apiKeyInformation.IsNormalAccount;

        /// <summary>
        /// Allows trading USDC linear contracts
        /// </summary>
        internal bool AllowToTradeUSDCFutures => ClientSettings.UseLinear && !apiKeyInformation.IsNormalAccount;

        /// <summary>
        /// Only creates the empty stores. No network access happens here; Connect and the stream
        /// handlers fill the caches later, and Connect also adds the single SPOT entry to
        /// crossRates.
        /// </summary>
        public BybitTradingVendor(BybitTradingClient client, ExternalMarketDataVendor vendor, string configStorageFolder)
            : base(client, vendor, configStorageFolder)
        {
            // Kept as the derived client type because the trading calls used below (positions,
            // orders, wallets, fee rates, leverage) are made on it directly.
            tradingClient = client;

            // A ConcurrentDictionary lets the repeated RefreshCrossRates and the balance converter
            // read the SPOT entry while Connect replaces it on a new connection.
            crossRates = new ConcurrentDictionary<BybitAccountType, CrossRateCache>();
            openOrders = new TradingObjectCache<BybitCategory, string, BybitOrder>();
            openPositions = new TradingObjectCache<BybitCategory, string, BybitPosition>();
            walletBalances = new TradingObjectCache<BybitAccountType, string, BybitWalletCoinBalance>();
        }

        /// <inheritdoc />
        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            // The base connect runs first. Any state other than Connected is returned unchanged,
            // so none of the account loading below happens after a failed base connection.
            ConnectionResult result = base.Connect(connectRequestParameters);
            if (result.State != ConnectionState.Connected)
                return result;

            // Every request in this method shares this token and the message variable. After each
            // call, cancellation is checked first and gives a cancelled result; a non-empty
            // message then gives a failed result.
            CancellationToken token = connectRequestParameters.CancellationToken;
            string message = null;
            // Key information comes first because IsNormalAccount and the UTA flags, which the
            // category, wallet and open-order steps below branch on, are read from it.
            BybitApiKeyInformation keyInformation = tradingClient.GetApiKeyInformation(token, ref message);
            if (token.IsCancellationRequested)
                return ConnectionResult.CreateCancelled(a.k.넇());

            if (!string.IsNullOrEmpty(message))
                return ConnectionResult.CreateFail(message);

            // Account info is requested separately and merged into the key information only after
            // both calls have passed their checks.
            BybitAccountInfo accountInfo = tradingClient.GetAccountInfo(token, ref message);

            if (token.IsCancellationRequested)
                return ConnectionResult.CreateCancelled(a.k.넇());

            if (!string.IsNullOrEmpty(message))
                return ConnectionResult.CreateFail(message);

            keyInformation.Update(accountInfo);
            // The field is assigned only here. If either request fails, the value from an earlier
            // connection, or null, stays in place.
            apiKeyInformation = keyInformation;

            // Materialized once so that the position and fee loop and the final open-order loop
            // walk the same categories in the same order. For example, UseSpot and UseLinear on
            // with options not allowed gives Spot, then Linear.
            var allowedCategories = GetAllowedCategories().ToArray();
            foreach (BybitCategory category in allowedCategories)
            {
                // Linear and Inverse use one progress wording and Spot and Option use another.
                // Only the category name between the fixed parts changes.
                string status = category is BybitCategory.Linear or BybitCategory.Inverse
                    ? $"{a.k.낒냀()}{category}{a.k.낒냼()}"
                    : $"{a.k.낒냀()}{category}{a.k.낒냞()}";
                connectRequestParameters.ConnectingProgress.Report(status);

                // Defaults to empty because Spot has no case in the switch. For spot, no positions
                // are loaded and the loop goes straight on to fee rates.
                var positions = Array.Empty<BybitPosition>();
                switch (category)
                {
                    case BybitCategory.Linear:
                        // IsAllowedFuture selects the symbols: every linear symbol when USDC
                        // futures are allowed, otherwise every future that is not a USDC contract.
                        var linearSymbols = SymbolManager.FutureSymbols.Where(IsAllowedFuture);
                        positions = tradingClient.GetLinearPositions(linearSymbols, token, ref message);
                        break;
                    case BybitCategory.Inverse:
                        // Inverse positions are requested only for future symbols flagged
                        // IsInverse.
                        var inverseSymbols = SymbolManager.FutureSymbols.Where(s => s.IsInverse);
                        positions = tradingClient.GetInversePositions(inverseSymbols, token, ref message);
                        break;
                    case BybitCategory.Option:
                        // Option positions are fetched without a symbol list.
                        positions = tradingClient.GetOptionOpenPositions(token, ref message);
                        break;
                }

                if (token.IsCancellationRequested)
                    return ConnectionResult.CreateCancelled(a.k.넇());

                // The failure text combines the progress status of the failed step with the
                // client's message, so the user sees which category failed.
                if (!string.IsNullOrEmpty(message))
                    return ConnectionResult.CreateFail($"{a.k.낒넄()}{status}{a.k.낒냮()}{message}");

                // The category is set on each position because the caches and SymbolManager
                // lookups key on it. Only opened positions are cached, but every returned position
                // updates the symbol's position mode, margin mode and leverage. No notification is
                // sent, since notify is false.
                foreach (var position in positions)
                {
                    position.Category = category;
                    if (position.IsOpened)
                        openPositions.Add(position);

                    UpdateSymbolSettings(position, false);
                }

                // Fee rates are skipped only when a demo connection loads Inverse or Linear. A
                // real connection fetches them for every category, and a demo connection still
                // fetches them for Spot and Option.
                if (!ClientSettings.IsDemo || category is not (BybitCategory.Inverse or BybitCategory.Linear))
                {
                    status = $"{a.k.낒냀()}{category}{a.k.낒냴()}";
                    connectRequestParameters.ConnectingProgress.Report(status);
                    var feeRates = tradingClient.GetFeeRates(category, token, ref message);

                    if (token.IsCancellationRequested)
                        return ConnectionResult.CreateCancelled(a.k.넇());

                    if (!string.IsNullOrEmpty(message))
                        return ConnectionResult.CreateFail($"{a.k.낒넄()}{status}{a.k.낒냮()}{message}");

                    foreach (var feeRate in feeRates)
                    {
                        // Option fee rates are matched by base coin, so one rate is copied onto
                        // every option symbol with that base coin. Other categories match a single
                        // symbol by category and symbol name, and rates for unknown symbols are
                        // ignored.
                        if (category is BybitCategory.Option)
                        {
                            foreach (BybitOptionSymbol symbol in SymbolManager.OptionSymbols)
                            {
                                if (symbol.BaseCoin == feeRate.BaseCoin)
                                {
                                    symbol.TakerFeeRate = feeRate.TakerFeeRate;
                                    symbol.MakerFeeRate = feeRate.MakerFeeRate;
                                }
                            }
                        }
                        else
                        {
                            if (SymbolManager.TryGetSymbol(category, feeRate.Symbol, out BybitSymbol symbol))
                            {
                                symbol.TakerFeeRate = feeRate.TakerFeeRate;
                                symbol.MakerFeeRate = feeRate.MakerFeeRate;
                            }
                        }
                    }
                }
            }

            // The INVERSE wallet is loaded here only for UTA v1 accounts that use inverse or
            // linear and are not in demo mode.
            if (accountInfo.IsUTAV1)
            {
                if (ClientSettings.UseInverse || ClientSettings.UseLinear)
                {
                    if (!ClientSettings.IsDemo)
                    {
                        string status = $"{a.k.낒냀()}{BybitAccountType.INVERSE}{a.k.낒냖()}";
                        connectRequestParameters.ConnectingProgress.Report(status);
                        var spotAssetInfo = tradingClient.GetWalletBalance(BybitAccountType.INVERSE, token, out message);

                        if (token.IsCancellationRequested)
                            return ConnectionResult.CreateCancelled(a.k.넇());

                        if (!string.IsNullOrEmpty(message))
                            return ConnectionResult.CreateFail($"{a.k.낒넄()}{status}{a.k.낒냮()}{message}");

                        foreach (BybitWalletBalance balance in spotAssetInfo)
                        {
                            // Wallets without a coin list add nothing.
                            if (balance.Coins != null)
                            {
                                foreach (BybitWalletCoinBalance coin in balance.Coins)
                                {
                                    // Coins are tagged INVERSE because TryGetAssetValue looks
                                    // balances up by account type and chooses INVERSE for regular
                                    // accounts and inverse symbols.
                                    coin.Category = BybitAccountType.INVERSE;
                                    walletBalances.Add(coin);
                                }
                            }
                        }
                    }
                }
            }

            // The SPOT cross-rate cache is created before the wallet steps and before
            // RefreshCrossRates, which does nothing when this entry is missing. Each connect
            // replaces the cache with a new, empty one.
            crossRates[BybitAccountType.SPOT] = new CrossRateCache();
            // Normal accounts keep spot coins in the SPOT wallet and load it only when spot is
            // enabled. Any other account always loads the UNIFIED wallet.
            if (apiKeyInformation.IsNormalAccount)
            {
                if (ClientSettings.UseSpot)
                {
                    string status = $"{a.k.낒냀()}{BybitAccountType.SPOT}{a.k.낒냖()}";
                    connectRequestParameters.ConnectingProgress.Report(status);
                    UpdateWalletBalances(BybitAccountType.SPOT, token, out message);

                    if (token.IsCancellationRequested)
                        return ConnectionResult.CreateCancelled(a.k.넇());

                    if (!string.IsNullOrEmpty(message))
                        return ConnectionResult.CreateFail($"{a.k.낒넄()}{status}{a.k.낒냮()}{message}");
                }
            }
            else
            {
                string status = $"{a.k.낒냀()}{BybitAccountType.UNIFIED}{a.k.낒냖()}";
                connectRequestParameters.ConnectingProgress.Report(status);
                UpdateWalletBalances(BybitAccountType.UNIFIED, token, out message);

                if (token.IsCancellationRequested)
                    return ConnectionResult.CreateCancelled(a.k.넇());

                if (!string.IsNullOrEmpty(message))
                    return ConnectionResult.CreateFail($"{a.k.낒넄()}{status}{a.k.낒냮()}{message}");
            }

            // A failure here is only logged inside RefreshCrossRates and does not fail the
            // connection. No cancellation check follows this call.
            RefreshCrossRates(token);

            //must be the last request within the connection!!!
            foreach (BybitCategory category in allowedCategories)
            {
                // Progress wording again depends on whether the category is a futures category.
                string status = category is BybitCategory.Linear or BybitCategory.Inverse
                    ? $"{a.k.낒냀()}{category}{a.k.낒냋()}"
                    : $"{a.k.낒냀()}{category}{a.k.낒냄()}";
                connectRequestParameters.ConnectingProgress.Report(status);
                // Defaults to empty so that any category without a case in the switch adds no
                // orders.
                var categoryOpenOrders = Array.Empty<BybitOrder>();
                switch (category)
                {
                    case BybitCategory.Spot:
                        var spotFilters = new List<BybitOrderFilter> { BybitOrderFilter.Order }; // returns standard orders
                        if (apiKeyInformation.IsNormalAccount)
                            spotFilters.Add(BybitOrderFilter.TpSlOrder); // returns tp/sl and tpslOrder created by spot margin trade

                        // Normal accounts query both the standard list and the tp/sl list; any
                        // other account queries only standard orders.
                        categoryOpenOrders = tradingClient.GetSpotOpenOrders(token, spotFilters.ToArray(), ref message);
                        break;

                    case BybitCategory.Linear:
                        // Linear open orders are requested per settle coin. GetSettleCoins drops
                        // one fixed settle coin when AllowToTradeUSDCFutures is false.
                        var linearSettleCoin = GetSettleCoins(false, true).ToArray();
                        categoryOpenOrders = tradingClient.GetLinearOpenOrdersBySettleCoins(linearSettleCoin, token, ref message);
                        break;
                    case BybitCategory.Inverse:
                        // Inverse open orders are requested per distinct settle coin of the
                        // inverse symbols only.
                        var inverseSettleCoin = GetSettleCoins(true, false).ToArray();
                        categoryOpenOrders = tradingClient.GetInverseOpenOrdersBySettleCoins(inverseSettleCoin, token, ref message);
                        break;
                    case BybitCategory.Option:
                        categoryOpenOrders = tradingClient.GetOptionOpenOrders(token, ref message);
                        break;
                }

                if (token.IsCancellationRequested)
                    return ConnectionResult.CreateCancelled(a.k.넇());

                if (!string.IsNullOrEmpty(message))
                    return ConnectionResult.CreateFail($"{a.k.낒넄()}{status}{a.k.낒냮()}{message}");

                // The category is set on each order before caching because the cache and the
                // converter key on it.
                foreach (BybitOrder order in categoryOpenOrders)
                {
                    order.Category = category;
                    openOrders.Add(order);
                }
            }

            return ConnectionResult.CreateSuccess(a.k.넇());
        }

        /// <inheritdoc />
        public override void OnConnected(CancellationToken token)
        {
            // Stream handlers are attached only now, after Connect has filled the caches, so
            // updates are applied on top of the loaded state. Disconnect detaches the same four
            // handlers.
            if (tradingClient != null)
            {
                tradingClient.OnOrder += OnOrder;
                tradingClient.OnPosition += OnPosition;
                tradingClient.OnExecution += OnExecution;
                tradingClient.OnWallet += OnWallet;
            }

            // Both repeated actions run every ten seconds with a cancellation token. The
            // cross-rate refresh bounds its own request with a 30-second timeout.
            ActionRepeater.BeginRepeat(RefreshCrossRates, TimeSpan.FromSeconds(10)); //refresh cross-rate values
            ActionRepeater.BeginRepeat(RefreshWalletBalances, TimeSpan.FromSeconds(10)); //refresh wallet balances

            // The base OnConnected runs after the handlers and repeaters are in place.
            base.OnConnected(token);
        }

        /// <inheritdoc />
        public override void Disconnect()
        {
            // The handlers are detached before the caches are disposed. An event arriving after
            // disposal would otherwise reach a disposed store.
            if (tradingClient != null)
            {
                tradingClient.OnOrder -= OnOrder;
                tradingClient.OnPosition -= OnPosition;
                tradingClient.OnExecution -= OnExecution;
                tradingClient.OnWallet -= OnWallet;
            }

            openOrders.Dispose();
            openPositions.Dispose();
            walletBalances.Dispose();

            base.Disconnect();
        }

        /// <inheritdoc />
        public override IList<MessageRule> GetRules(CancellationToken token)
        {
            // A fixed set of account-wide rules comes first. Two of them are bound to one order
            // type id and set false; the loops below add rules scoped to single symbols.
            var messages = new List<MessageRule>
            {
                new() { Name = a.k.넆(), Value = true },
                new() { Name = a.k.낒낟(), Value = false },
                new() { Name = a.k.낒냆(), Value = false },
                new() { Name = a.k.낒냘(), Value = false },
                new() { Name = a.k.낒날(), Value = false, OrderTypeId = a.k.낵() },
                new() { Name = a.k.낒남(), Value = false, OrderTypeId = a.k.낵() },

                new() { Name = a.k.낒낺(), Value = true },
                new LicenceMessageRule() { Name = a.k.냨(), Value = true },

                new() { Name = a.k.낒낚(), Value = true },
                new() { Name = a.k.낒냸(), Value = true },
                new() { Name = a.k.낒낸(), Value = true },
            };
            // Each index symbol gets a per-symbol rule with Value false. It uses the same rule
            // name that GetNonFixedSymbol pushes to disable a symbol.
            foreach (BybitIndexSymbol symbol in SymbolManager.IndexSymbols)
                messages.Add(new MessageRule() { Name = a.k.넆(), SymbolId = symbol.TerminalSymbolId, Value = false });

            // With spot enabled, each spot symbol gets the two rules that the account-wide list
            // already sets false for one order type, now scoped to that symbol.
            if (ClientSettings.UseSpot)
            {
                foreach (BybitSpotSymbol symbol in SymbolManager.SpotSymbols)
                {
                    messages.Add(new MessageRule
                        { Name = a.k.낒날(), Value = false, SymbolId = symbol.TerminalSymbolId });

                    messages.Add(new MessageRule
                        { Name = a.k.낒남(), Value = false, SymbolId = symbol.TerminalSymbolId });
                }
            }

            // When USDC futures cannot be traded, each future flagged IsUSDCContract gets the same
            // disabling rule with Value false.
            if (!AllowToTradeUSDCFutures)
            {
                foreach (BybitFutureSymbol symbol in SymbolManager.FutureSymbols)
                {
                    if (symbol.IsUSDCContract)
                        messages.Add(new MessageRule { Name = a.k.넆(), SymbolId = symbol.TerminalSymbolId, Value = false });
                }
            }

            return messages;
        }

        /// <inheritdoc />
        public override IList<MessageAccount> GetAccounts(CancellationToken token)
        {
            // Returns at most one account, built from apiKeyInformation.
            var array = new List<MessageAccount>();
            if (TryConvert(apiKeyInformation, out MessageCryptoAccount account))
                array.Add(account);

            return array;
        }

        /// <inheritdoc />
        public override IList<MessageAsset> GetAssets(CancellationToken token)
        {
            // Starts from the base class assets keyed by id. It then adds an asset for each cached
            // wallet coin whose title is not present yet and that the base class can convert, so a
            // coin held under several account types adds one asset.
            Dictionary<string, MessageAsset> dictionary =
                base.GetAssets(token).ToDictionary(s => s.Id, s => s);

            foreach (BybitWalletCoinBalance balance in walletBalances)
            {
                string assetId = BybitV5Extensions.GetTitle(balance);
                if (!dictionary.ContainsKey(assetId) && base.TryConvertCoinToMessageAsset(assetId, out MessageAsset asset))
                    dictionary.Add(asset.Id, asset);
            }

            return dictionary.Values.ToList();
        }

        /// <inheritdoc />
        public override IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token)
        {
            // Converts every cached coin. The same coin cached under two account types gives two
            // balance entries.
            List<MessageCryptoAssetBalances> list = new List<MessageCryptoAssetBalances>();
            foreach (BybitWalletCoinBalance balance in walletBalances)
            {
                if (TryConvert(balance, out MessageCryptoAssetBalances assetBalance))
                    list.Add(assetBalance);
            }

            return list;
        }

        /// <inheritdoc />
        public override MessageSymbol GetNonFixedSymbol(GetSymbolRequestParameters requestParameters)
        {
            // When options are not tradable, a request for an option symbol still returns the base
            // result, but a rule with Value false is pushed for that symbol first.
            if (!AllowToTradeOptions && SymbolManager.TryGetSymbol(requestParameters.SymbolId, out BybitSymbol target) &&
                target.Type == BybitSymbolType.Option)
            {
                //this message is sent only to disable the symbol
                PushMessage(new MessageRule() { Name = a.k.넆(), SymbolId = requestParameters.SymbolId, Value = false });
            }

            return base.GetNonFixedSymbol(requestParameters);
        }

        /// <inheritdoc />
        public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token)
        {
            // Orders whose category and symbol are unknown to SymbolManager are dropped by
            // TryConvert.
            var list = new List<MessageOpenOrder>();
            foreach (BybitOrder order in openOrders)
            {
                if (TryConvert(order, out MessageOpenOrder message))
                    list.Add(message);
            }

            return list;
        }

        /// <inheritdoc />
        public override IList<MessageOpenPosition> GetPositions(CancellationToken token)
        {
            // Positions whose symbol cannot be found are dropped in the same way.
            var list = new List<MessageOpenPosition>();
            foreach (BybitPosition position in openPositions)
            {
                if (TryConvert(position, out MessageOpenPosition message))
                    list.Add(message);
            }

            return list;
        }

        /// <summary>The types PlaceOrder and ModifyOrder take (by their ids), the position's stop loss, take profit and trailing profit among them.</summary>
        public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token) => new List<OrderType>
        {
            new BybitMarketOrderType(TimeInForce.IOC, TimeInForce.FOK), new BybitLimitOrderType(TimeInForce.GTC, TimeInForce.IOC, TimeInForce.FOK),
            new BybitStopOrderType(TimeInForce.GTC), new BybitStopLimitOrderType(TimeInForce.GTC, TimeInForce.IOC, TimeInForce.FOK),
            new BybitTrailingStopOrderType(TimeInForce.GTC),
            new BybitStopLossOrderType(), new BybitTakeProfitOrderType(), new BybitTrailingProfitOrderType()
        };

        /// <inheritdoc />
        public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
        {
            // An unknown symbol fails at once, with the symbol id appended to the error text.
            if (!SymbolManager.TryGetSymbol(parameters.SymbolId, out BybitSymbol symbol))
                return TradingOperationResult.CreateError(parameters.RequestId, $"{a.k.낒낦()}{parameters.SymbolId}");

            // The default result is an error. Each branch replaces it only on an explicit error
            // message or on success, so a branch that sends nothing, or gets false with no
            // message, returns this default.
            var operationResult = TradingOperationResult.CreateError(parameters.RequestId, a.k.낒낽());

            IList<SettingItem> additionalParameters = parameters.AdditionalParameters;

            // There are three paths. A trailing stop is set on the position with a trading-stop
            // request. A request with a PositionId sets a position stop. Anything else is placed
            // as an ordinary order.
            if (parameters.OrderTypeId == a.k.낵()) //trailing-stop
            {
                // The position index is taken for the side opposite the order. For example, a Sell
                // trailing stop looks up the index for Buy, which in hedge mode is the long
                // position.
                BybitPositionIdx? side = BybitApiHelper.GetPositionIdx(symbol, BybitV5Extensions.Opposite(BybitV5Extensions.ToBybitSide(parameters.Side)));
                // The trail offset arrives in ticks and is multiplied by the price step in
                // decimal. For example, 25 ticks with a step of 0.5 gives 12.5; decimal avoids
                // binary rounding in products such as 3 × 0.1.
                double baseTrailOffset = (double)((decimal)parameters.TrailOffset * (decimal)symbol.Price.Step.Value);
                double? baseTrailActivationPrice = null;
                // The activation price is optional and is sent only when the setting exists and is
                // visible.
                if (additionalParameters.TryGetVisibleValue(a.k.낫(), out double trailActivation))
                    baseTrailActivationPrice = trailActivation;

                var trailingStopRequest = BybitPlaceTradingStopRequest.CreateTradingStopRequest(symbol, baseTrailOffset,
                    baseTrailActivationPrice, side);

                // A non-empty errorMessage takes precedence over the returned bool.
                bool isTrailStopSet =
                    tradingClient.SetTradingStop(trailingStopRequest, parameters.CancellationToken, out string errorMessage);

                if (!string.IsNullOrEmpty(errorMessage))
                    operationResult = TradingOperationResult.CreateError(parameters.RequestId, errorMessage);
                else if (isTrailStopSet)
                    operationResult = TradingOperationResult.CreateSuccess(parameters.RequestId);
            }
            else if (parameters.PositionId != null) //stops
            {
                BybitPlaceTradingStopRequest tradingStop = null;
                BybitPositionIdx? side = BybitApiHelper.GetPositionIdx(symbol, BybitV5Extensions.Opposite(BybitV5Extensions.ToBybitSide(parameters.Side)));
                // A quantity is sent only when the symbol is in Partial tp/sl mode; otherwise it
                // is null.
                double? quantity = symbol.SlTpMode == BybitTpSlMode.Partial ? parameters.Quantity : null;

                string orderTypeId = parameters.OrderTypeId;
                // Take-profit matches two type ids and uses Price. Stop-loss matches two others
                // and uses TriggerPrice. Any other type id leaves tradingStop null and returns the
                // default error.
                if (orderTypeId == a.k.낶() || orderTypeId == a.k.넑())
                {
                    tradingStop = BybitPlaceTradingStopRequest.CreateTakeProfitRequest(symbol, parameters.Price,
                        quantity, side);
                }
                else if (orderTypeId == a.k.낲() || orderTypeId == a.k.낡())
                {
                    tradingStop = BybitPlaceTradingStopRequest.CreateStopLossRequest(symbol, parameters.TriggerPrice,
                        quantity, side);
                }

                if (tradingStop != null)
                {
                    tradingStop.TpSlMode = BybitTpSlMode.Full;

                    bool isOrderSent = tradingClient.SetTradingStop(tradingStop, parameters.CancellationToken,
                        out string errorMessage);
                    if (!string.IsNullOrEmpty(errorMessage))
                        operationResult = TradingOperationResult.CreateError(parameters.RequestId, errorMessage);
                    else if (isOrderSent)
                        operationResult = TradingOperationResult.CreateSuccess(parameters.RequestId);
                }
            }
            else //order
            {
                BybitPlaceOrderRequest request = null;
                bool postOnly = false;

                // Post-only stays false unless the setting exists and is visible. It only affects
                // the time-in-force mapping of limit and stop-limit orders.
                if (additionalParameters.TryGetVisibleValue(a.k.냃(), out bool postOnlyValue))
                    postOnly = postOnlyValue;

                string orderTypeId = parameters.OrderTypeId;
                // A spot market buy sends a quote amount: base quantity times the ask, rounded to
                // the quote precision. For example, 0.5 at an ask of 30000 gives 15000. A sell, or
                // any non-spot market order, sends the base quantity.
                if (orderTypeId == a.k.낕())
                {
                    double quantity = parameters.Side == Side.Buy && symbol.Type == BybitSymbolType.Spot
                        ? BybitV5Extensions.RoundToPrecision(parameters.Quantity * parameters.Symbol.Ask, symbol.LotSize.QuotePrecision.Value)
                        : parameters.Quantity;
                    request = BybitPlaceOrderRequest.CreateMarketReqest(symbol, quantity,
                        BybitV5Extensions.ToBybitSide(parameters.Side));
                }
                else if (orderTypeId == a.k.낶())
                {
                    request = BybitPlaceOrderRequest.CreateLimitReqest(symbol, parameters.Price, parameters.Quantity,
                        BybitV5Extensions.ToBybitSide(parameters.Side),
                        BybitV5Extensions.ToBybitTimeInForce(parameters.TimeInForce, parameters.OrderTypeId, postOnly));
                }
                else if (orderTypeId == a.k.낲())
                {
                    // A spot stop buy converts the same way, with the trigger price in place of
                    // the ask. For example, 2 at a trigger of 10.5 gives 21.
                    double stopQuantity = parameters.Side == Side.Buy && symbol.Type == BybitSymbolType.Spot
                        ? BybitV5Extensions.RoundToPrecision(parameters.Quantity * parameters.TriggerPrice, symbol.LotSize.QuotePrecision.Value)
                        : parameters.Quantity;

                    // The trigger direction is derived from the parameters. Spot stop and
                    // stop-limit orders also get the TpSlOrder filter, the same filter Connect
                    // uses to list spot conditional orders.
                    BybitTriggerDirection direction = BybitV5Extensions.GetTriggerDirection(parameters);
                    request = BybitPlaceOrderRequest.CreateStopReqest(symbol, parameters.TriggerPrice,
                        stopQuantity, BybitV5Extensions.ToBybitSide(parameters.Side), direction);

                    if (symbol.Type == BybitSymbolType.Spot)
                        request.OrderFilter = BybitOrderFilter.TpSlOrder;
                }
                else if (orderTypeId == a.k.낢())
                {
                    BybitTriggerDirection triggerDirection = BybitV5Extensions.GetTriggerDirection(parameters);
                    request = BybitPlaceOrderRequest.CreateStopLimitReqest(symbol, parameters.Price,
                        parameters.TriggerPrice, parameters.Quantity,
                        BybitV5Extensions.ToBybitSide(parameters.Side),
                        BybitV5Extensions.ToBybitTimeInForce(parameters.TimeInForce, parameters.OrderTypeId, postOnly),
                        triggerDirection);

                    if (symbol.Type == BybitSymbolType.Spot)
                        request.OrderFilter = BybitOrderFilter.TpSlOrder;
                }
                else
                {
                    // An unsupported order type id is rejected with the id in the text, and
                    // request stays null, so nothing is sent.
                    operationResult =
                        TradingOperationResult.CreateError(parameters.RequestId, $"{a.k.낒냵()}{parameters.OrderTypeId}");
                }

                if (request != null)
                {
                    // Reduce-only maps to CloseOnTrigger for the stop, stop-limit and trailing
                    // type ids, and to ReduceOnly for every other type.
                    if (additionalParameters.TryGetVisibleValue(a.k.넊(), out bool reduceOnly))
                    {
                        string typeId = parameters.OrderTypeId;
                        if (typeId == a.k.낲() || typeId == a.k.낢() || typeId == a.k.낵())
                            request.CloseOnTrigger = reduceOnly;
                        else
                            request.ReduceOnly = reduceOnly;
                    }

                    if (additionalParameters.TryGetVisibleValue(a.k.냳(), out BybitTpSlTriggerType triggerType))
                        request.TriggerPriceType = triggerType;

                    if (additionalParameters.TryGetVisibleValue(a.k.냰(), out bool isLeverage))
                        request.IsLeverage = isLeverage;

                    // When reduce-only is set, the index is taken for the opposite side, so a
                    // reducing sell selects the buy-side index. reduceOnly is false when the
                    // setting is absent or hidden.
                    request.PositionIdx = reduceOnly ?
                        BybitApiHelper.GetPositionIdx(symbol, BybitV5Extensions.Opposite(request.Side.Value)) :
                        BybitApiHelper.GetPositionIdx(symbol, request.Side);

                    (double? stopLoss, double? takeProfit) = GetStopLossTakeProfitPrices(symbol, parameters);
                    // Stop loss and take profit come from GetStopLossTakeProfitPrices as absolute
                    // prices. Their trigger types are set only when a price exists and the
                    // matching setting is visible.
                    if (stopLoss.HasValue)
                    {
                        if (additionalParameters.TryGetVisibleValue(a.k.냒(),
                                out BybitTpSlTriggerType stopLossTriggerType))
                            request.StopLossTriggerType = stopLossTriggerType;

                        request.StopLoss = stopLoss.Value;
                    }

                    if (takeProfit.HasValue)
                    {
                        if (additionalParameters.TryGetVisibleValue(a.k.냦(),
                                out BybitTpSlTriggerType takeProfitTriggerType))
                            request.TakeProfitTriggerType = takeProfitTriggerType;

                        request.TakeProfit = takeProfit.Value;
                    }

                    // OrderLinkId takes the platform comment first, then the visible comment
                    // setting when it is non-empty. ModifyOrder clears both sources to avoid
                    // reusing a cancelled order's link id.
                    if (!string.IsNullOrEmpty(parameters.Comment))
                        request.OrderLinkId = parameters.Comment;
                    else if (additionalParameters.TryGetVisibleValue(a.k.냍(), out string comment) &&
                             !string.IsNullOrEmpty(comment))
                        request.OrderLinkId = comment;

                    // An option order always carries a link id. When neither source supplied one,
                    // a new GUID is used with a fixed substring replaced.
                    if (symbol.Type == BybitSymbolType.Option && string.IsNullOrEmpty(request.OrderLinkId))
                        request.OrderLinkId = Guid.NewGuid().ToString().Replace(a.k.낒냚(), a.k.넇());

                    string errorMessage = null;
                    // A non-empty error gives an error result. Otherwise the order id returned by
                    // the exchange goes into the success result.
                    BybitPlaceOrderResponse orderResponse =
                        tradingClient.SendPlaceOrderRequest(request, parameters.CancellationToken, ref errorMessage);
                    if (!string.IsNullOrEmpty(errorMessage))
                        operationResult = TradingOperationResult.CreateError(parameters.RequestId, errorMessage);
                    else
                        operationResult = TradingOperationResult.CreateSuccess(parameters.RequestId,
                            orderResponse.OrderId);
                }
            }

            return operationResult;
        }

        /// <summary>
        /// https://bybit-exchange.github.io/docs/v5/order/amend-order
        /// Modifies an existing order. 
        /// Parameters for the modification are provided in the <see cref="ModifyOrderRequestParameters"/>.
        /// </summary>
        public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters)
        {
            // ModifyOrder uses the same symbol lookup and the same default error as PlaceOrder.
            if (!SymbolManager.TryGetSymbol(parameters.SymbolId, out BybitSymbol symbol))
                return TradingOperationResult.CreateError(parameters.RequestId, a.k.낒낦() + parameters.SymbolId);

            var operationResult = TradingOperationResult.CreateError(parameters.RequestId, a.k.낒낽());

            IList<SettingItem> additionalParameters = parameters.AdditionalParameters;

            // A trailing stop is modified by sending a new trading-stop request through
            // PlaceOrder, which sets the stop on the position again.
            if (parameters.OrderTypeId == a.k.낵()) //trailing-stop
            {
                return PlaceOrder(new PlaceOrderRequestParameters(parameters));
            }

            // This type id is re-routed to the trailing-stop branch of PlaceOrder. The trigger
            // price is handed to OrderSettingsHelper.AddTrailingActivePrice, and the updated
            // setting list replaces the additional parameters.
            if (parameters.OrderTypeId == a.k.났())
            {
                OrderSettingsHelper.AddTrailingActivePrice(additionalParameters, parameters, true, parameters.TriggerPrice);

                return PlaceOrder(new PlaceOrderRequestParameters(parameters) { OrderTypeId = a.k.낵(), AdditionalParameters = additionalParameters });
            }

            // The link id of the cached order is read before cancelling, so the comment can be
            // compared with it afterwards. An order missing from the cache gives a null link id.
            if (symbol.Type == BybitSymbolType.Spot)
            {
                // spot orders are modified by cancel and replace
                BybitOrder modifyingOrder = null;
                var orderLinkId = openOrders.TryGet(BybitCategory.Spot, parameters.OrderId, out modifyingOrder)
                    ? modifyingOrder.OrderLinkId
                    : null;

                var cancelRequestParameters = new CancelOrderRequestParameters
                {
                    CancellationToken = parameters.CancellationToken,
                    OrderId = parameters.OrderId,
                };

                // If the cancel fails, its error result is returned and no replacement order is
                // placed.
                operationResult = CancelOrderInternal(cancelRequestParameters, symbol);

                if (operationResult.Status is TradingOperationResultStatus.Success)
                {
                    //removes order link id for prevent "duplicated orderLinkId" errors
                    if (parameters.Comment == orderLinkId)
                    {
                        // The comment and the link-id setting are both cleared because PlaceOrder
                        // reads them in that order for OrderLinkId. A comment different from the
                        // old link id is kept.
                        parameters.Comment = string.Empty;
                        if (additionalParameters.TryGetItemByName(a.k.냍(), out SettingItem linkID))
                            linkID.Value = string.Empty;
                    }

                    //and placing new order
                    operationResult = PlaceOrder(new PlaceOrderRequestParameters(parameters));
                }

            }
            else
            {
                // Non-spot orders are amended only when they are found in the cache under the
                // symbol's category. Otherwise the default error is returned and no request is
                // sent.
                if (openOrders.TryGet(symbol.Category, parameters.OrderId, out BybitOrder modifyingOrder))
                {
                    var request = new BybitModifyOrderRequest(symbol, parameters.OrderId);
                    // Quantity is always sent. Price and trigger price are sent only when they
                    // differ from the cached order.
                    request.Quantity = parameters.Quantity;

                    if (modifyingOrder.Price != parameters.Price)
                    {
                        // For this type id, a changed price goes into TriggerPrice instead of
                        // Price.
                        if (parameters.OrderTypeId == a.k.넑())
                            request.TriggerPrice = parameters.Price;
                        else
                            request.Price = parameters.Price;
                    }

                    // A NaN or default trigger price in the parameters leaves the order's trigger
                    // unchanged.
                    if (!parameters.TriggerPrice.IsNanOrDefault())
                    {
                        if (modifyingOrder.TriggerPrice != parameters.TriggerPrice)
                            request.TriggerPrice = parameters.TriggerPrice;
                    }

                    (double? stopLoss, double? takeProfit) = GetStopLossTakeProfitPrices(symbol, parameters);

                    // The order trigger type is sent only when the setting is visible.
                    if (parameters.AdditionalParameters.TryGetVisibleValue(a.k.냳(),
                            out BybitTpSlTriggerType ordersTriggerType))
                        request.TriggerPriceType = ordersTriggerType;

                    // A changed stop loss sends the new price with the visible trigger type, or
                    // LastPrice by default. A stop loss that was removed is sent as 0.
                    if (modifyingOrder.StopLoss != stopLoss)
                    {
                        if (stopLoss.HasValue)
                        {
                            request.StopLoss = stopLoss;

                            if (parameters.AdditionalParameters.TryGetVisibleValue(a.k.냒(),
                                    out BybitTpSlTriggerType stopLossTriggerType))
                                request.StopLossTriggerType = stopLossTriggerType;
                            else
                                request.StopLossTriggerType = BybitTpSlTriggerType.LastPrice;
                        }
                        else
                        {
                            request.StopLoss = 0;
                        }
                    }

                    // Take profit follows the same rule as stop loss: a new value with its trigger
                    // type (LastPrice by default), or 0 when it was removed.
                    if (modifyingOrder.TakeProfit != takeProfit)
                    {
                        request.TakeProfit = takeProfit;

                        if (takeProfit.HasValue)
                        {
                            request.TakeProfit = takeProfit;

                            if (parameters.AdditionalParameters.TryGetVisibleValue(a.k.냦(),
                                    out BybitTpSlTriggerType takeProfitTriggerType))
                                request.TakeProfitTriggerType = takeProfitTriggerType;
                            else
                                request.TakeProfitTriggerType = BybitTpSlTriggerType.LastPrice;
                        }
                        else
                        {
                            request.TakeProfit = 0;
                        }
                    }

                    BybitPlaceOrderResponse orderResponse =
                        tradingClient.SendModifyOrderRequest(request, parameters.CancellationToken, out string errorMessage);

                    // As in PlaceOrder, an error message wins; otherwise the exchange's order id
                    // is returned.
                    if (!string.IsNullOrEmpty(errorMessage))
                        operationResult = TradingOperationResult.CreateError(parameters.RequestId, errorMessage);
                    else
                        operationResult = TradingOperationResult.CreateSuccess(parameters.RequestId,
                            orderResponse.OrderId);
                }
            }

            return operationResult;
        }

        /// <inheritdoc />
        public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
        {
            // The symbol is looked up from the order object's symbol id, not from a separate
            // SymbolId field.
            if (!SymbolManager.TryGetSymbol(parameters.Order.Symbol.Id, out BybitSymbol symbol))
                return TradingOperationResult.CreateError(parameters.RequestId, a.k.낒낦() + parameters.Order.Symbol.Id);

            return CancelOrderInternal(parameters, symbol);
        }

        /// <inheritdoc cref="CancelOrder(CancelOrderRequestParameters)"/>
        private TradingOperationResult CancelOrderInternal(CancelOrderRequestParameters parameters, BybitSymbol symbol)
        {
            // Default error result, replaced below by the outcome of the cancel request.
            var operationResult = TradingOperationResult.CreateError(parameters.RequestId, a.k.낒낽());

            var request = new BybitCancelOrderRequest(symbol, parameters.OrderId);

            // Only cached spot orders are inspected, and a cached trailing stop gets the TpSlOrder
            // filter. Spot orders missing from the cache are cancelled without a filter.
            if (openOrders.TryGet(symbol.Category, parameters.OrderId, out BybitOrder order) && symbol.Type == BybitSymbolType.Spot)
            {
                // conditional spot orders need an explicit OrderFilter
                if (order.StopOrderType == BybitV5API.API.BybitStopOrderType.TrailingStop)
                    request.OrderFilter = BybitOrderFilter.TpSlOrder;
            }

            // The client's return value is not used. Only the error message decides the result,
            // and a success carries the requested order id.
            tradingClient.SendCancelOrderRequest(request, parameters.CancellationToken, out string errorMessage);
            if (!string.IsNullOrEmpty(errorMessage))
                operationResult = TradingOperationResult.CreateError(parameters.RequestId, errorMessage);
            else
                operationResult = TradingOperationResult.CreateSuccess(parameters.RequestId, parameters.OrderId);

            return operationResult;
        }

        /// <inheritdoc />
        public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters)
        {
            // A position is closed by a reduce-only market IOC order on the opposite side for
            // CloseQuantity. In PlaceOrder, reduce-only then selects the index of the position
            // being closed.
            var orderCloningTags = new List<SettingItem>();
            OrderSettingsHelper.AddReduceOnly(orderCloningTags, true);

            return PlaceOrder(new PlaceOrderRequestParameters
            {
                OrderTypeId = a.k.낕(),
                Side = parameters.Position.Side == Side.Buy ? Side.Sell : Side.Buy,
                Quantity = parameters.CloseQuantity,
                TimeInForce = TimeInForce.IOC,
                CancellationToken = parameters.CancellationToken,
                Symbol = parameters.Position.Symbol,
                AdditionalParameters = orderCloningTags,
            });
        }

        /// <inheritdoc />
        public override MarginInfo GetMarginInfo(OrderRequestParameters orderRequestParameters)
        {
            // Bybit margin details are built only for futures and swaps. Other symbol types,
            // unknown symbols and assets with no cached balance fall back to the base
            // implementation.
            if (orderRequestParameters.Symbol.SymbolType != SymbolType.Futures &&
                orderRequestParameters.Symbol.SymbolType != SymbolType.Swap)
                return base.GetMarginInfo(orderRequestParameters);

            if (!SymbolManager.TryGetSymbol(orderRequestParameters.SymbolId, out BybitSymbol symbol))
                return base.GetMarginInfo(orderRequestParameters);

            // Inverse symbols use the inverse calculator for both the balance asset and the order
            // cost; all other futures use the linear one.
            Asset marginAsset = symbol.IsInverse
                ? BybitInverseMarginCalculator.GetBalanceAsset(orderRequestParameters)
                : BybitLinearMarginCalculator.GetBalanceAsset(orderRequestParameters);

            // Available balance comes from the wallet cache through TryGetAssetValue, which uses
            // account-type rules that depend on the symbol type.
            if (!TryGetAssetValue(orderRequestParameters.Symbol, marginAsset, out double availableBalance))
                return base.GetMarginInfo(orderRequestParameters);

            BybitOrderCostInfo data = symbol.IsInverse
                ? BybitInverseMarginCalculator.CalculateOrderCost(orderRequestParameters, symbol)
                : BybitLinearMarginCalculator.CalculateOrderCost(orderRequestParameters, symbol);

            // One StringBuilder is reused for all labels; each FormatAmount call receives it with
            // the value and the margin asset.
            var stringBuilder = new StringBuilder();
            return new MarginInfo(new SettingItem[]
            {
                new SettingItemLabel(a.k.낒냇(), BybitOrderCostInfo.FormatAmount(stringBuilder, data.OrderCost, marginAsset)),
                new SettingItemLabel(a.k.낒넁(), BybitOrderCostInfo.FormatAmount(stringBuilder, availableBalance, marginAsset)),
                new SettingItemLabel(a.k.낒넏(), BybitOrderCostInfo.FormatAmount(stringBuilder, data.InitMargin, marginAsset)),
                new SettingItemLabel(a.k.낒냧(), BybitOrderCostInfo.FormatAmount(stringBuilder, data.FeeToOpen, marginAsset)),
                new SettingItemLabel(a.k.낒냪(), BybitOrderCostInfo.FormatAmount(stringBuilder, data.BankruptcyPrice, marginAsset)),
                new SettingItemLabel(a.k.낒냟(), BybitOrderCostInfo.FormatAmount(stringBuilder, data.FeeToClose, marginAsset)),
                new SettingItemLabel(a.k.낻(), BybitOrderCostInfo.FormatLeverage(stringBuilder, data.Leverage))
            });
        }

        /// <inheritdoc />
        public override PnL CalculatePnL(PnLRequestParameters parameters)
        {
            if (!SymbolManager.TryGetSymbol(parameters.Symbol.Id, out BybitSymbol bybitSymbol))
                return base.CalculatePnL(parameters);

            double gross, fee, feeTaker;
            string ccy;

            // Inverse gross is quantity × (1/open − 1/close) × side, in base currency. For
            // example, a buy of 1000 from 20000 to 25000 gives 1000 × (0.00005 − 0.00004) = 0.01.
            if (bybitSymbol.IsInverse)
            {
                gross =
                    parameters.Quantity /*usd*/ *
                    (1d / parameters.OpenPrice - 1d / parameters.ClosePrice) *
                    (parameters.Side == Side.Buy
                        ? 1d
                        : -1d); /*btc to btc*/

                // A missing taker rate counts as 0 and gives a zero fee. The taker rate is applied
                // to both legs: with a rate of 0.0006 in the example, 1000/20000 × 0.0006 +
                // 1000/25000 × 0.0006 = 0.000054.
                feeTaker = bybitSymbol.TakerFeeRate ?? 0;
                double ccyTaker = parameters.Quantity / parameters.OpenPrice * feeTaker;
                double ccyMaker = parameters.Quantity / parameters.ClosePrice * feeTaker;
                fee = ccyTaker + ccyMaker;
                ccy = bybitSymbol.BaseCurrency;
            }
            else if (bybitSymbol.IsLinear)
            {
                // Linear gross is quantity × (close − open) × side, in quote currency. For
                // example, a sell of 2 from 100 to 90 gives 2 × (−10) × (−1) = 20.
                gross =
                    parameters.Quantity /*usd*/ *
                    (parameters.ClosePrice - parameters.OpenPrice) *
                    (parameters.Side == Side.Buy ? 1d : -1d); /*btc to btc*/

                // The linear fee multiplies notional by the taker rate on both legs. With a rate
                // of 0.001 in the example, 0.2 + 0.18 = 0.38, so net PnL is 19.62.
                feeTaker = bybitSymbol.TakerFeeRate ?? 0;
                double ccyTaker = parameters.Quantity * parameters.OpenPrice * feeTaker;
                double ccyMaker = parameters.Quantity * parameters.ClosePrice * feeTaker;
                fee = ccyTaker + ccyMaker;
                ccy = bybitSymbol.QuoteCurrency;
            }
            else
            {
                // Symbols that are neither inverse nor linear, such as spot or options, use the
                // base PnL.
                return base.CalculatePnL(parameters);
            }

            // The fee is reported as a negative value and subtracted from gross to give net, all
            // in the same currency.
            return new PnL()
            {
                GrossPnL = new PnLItem { Value = gross, AssetID = ccy },
                NetPnL = new PnLItem { Value = gross - fee, AssetID = ccy },
                Fee = new PnLItem { Value = -fee, AssetID = ccy },
            };
        }

        /// <inheritdoc />
        public override void SendCustomRequest(RequestParameters parameters)
        {
            string message = null;
            switch (parameters)
            {
                // A symbol request with order ids cancels those ids one by one. Without ids it
                // cancels every order on the symbol. Any resulting message is shown as a refuse
                // ticket, and the base class also receives every request.
                case CancelAllOpenOrdersRequests.CancelAllOpenOrdersOnSymbolRequest request:
                    if (request.OrderIdArray is { Length: > 0 })
                        CancelOrders(request.SymbolComplexIdentifier.SymbolId, request.OrderIdArray, request.CancellationToken, out message);
                    else
                        CancelAllOrders(request.SymbolComplexIdentifier.SymbolId, request.CancellationToken, out message);
                    break;
                case CancelAllOpenOrdersRequests.CancelAllOpenOrdersOnSymbolAndAccountRequest request:
                    CancelAllOrders(request.SymbolComplexIdentifier.SymbolId, request.CancellationToken, out message);
                    break;
                case CancelAllOpenOrdersRequests.CancelAllOpenOrdersOnAccountRequest request:
                    CancelAllOrders(request.CancellationToken, out message);
                    break;
            }

            if (!string.IsNullOrEmpty(message))
                PushMessage(MessageDealTicket.CreateRefuseDealTicket(message));

            base.SendCustomRequest(parameters);
        }

        /// <inheritdoc cref="CancelAllOpenOrdersRequests.CancelAllOpenOrdersOnAccountRequest"/>
        private bool CancelAllOrders(CancellationToken token, out string message)
        {
            message = null;
            // Normal accounts skip Option. The loop stops at the first category whose cancel-all
            // fails, so later categories are left untouched and the returned message describes
            // that failure.
            var categories = apiKeyInformation.IsNormalAccount
                ? new[] { BybitCategory.Inverse, BybitCategory.Linear, BybitCategory.Spot }
                : new[] { BybitCategory.Inverse, BybitCategory.Linear, BybitCategory.Spot, BybitCategory.Option };

            foreach (BybitCategory category in categories)
            {
                if (!tradingClient.SendCancelAllOrdersRequest(category, null, token, out message))
                    return false;
            }

            return true;
        }

        /// <inheritdoc cref="CancelAllOpenOrdersRequests.CancelAllOpenOrdersOnSymbolAndAccountRequest"/>
        private bool CancelAllOrders(string symbolId, CancellationToken token, out string message)
        {
            // An unknown symbol returns false with a message built around the symbol id and sends
            // no request.
            if (!SymbolManager.TryGetSymbol(symbolId, out BybitSymbol target))
            {
                message = a.k.낒넑() + symbolId + a.k.낒낵();
                return false;
            }

            // The symbol name narrows the cancel-all to one symbol in its category; the
            // account-wide variant passes null.
            return tradingClient.SendCancelAllOrdersRequest(target.Category, target.Symbol, token, out message);
        }

        /// <inheritdoc cref="CancelAllOpenOrdersRequests.CancelAllOpenOrdersOnSymbolRequest"/>
        private bool CancelOrders(string symbolId, string[] orderIds, CancellationToken token, out string message)
        {
            message = null;
            string lastMessage = null;

            // Same unknown-symbol handling as the single-symbol cancel-all.
            if (!SymbolManager.TryGetSymbol(symbolId, out BybitSymbol bybitSymbol))
            {
                message = a.k.낒넑() + symbolId + a.k.낒낵();
                return false;
            }

            // https://bybit-exchange.github.io/docs/v5/rate-limit
            // You can send 20 http requests per second, but this value is too big for sending cancel order request
            // Official limit for cancel order request is 10 requests per second, but this value is somewhat lower, but stable
            var limiter = new TokenBucketRateLimiter(new TokenBucketRateLimiterOptions
            {
                TokenLimit = 8,
                TokensPerPeriod = 8,
                ReplenishmentPeriod = TimeSpan.FromSeconds(1),
                AutoReplenishment = true,
                QueueProcessingOrder = QueueProcessingOrder.OldestFirst,
                QueueLimit = 1000,
            });

            // Parallelism is capped at the smaller of the processor count and eight, which equals
            // the limiter's token count. For example, four cores run four cancels at a time.
            var option = new ParallelOptions { MaxDegreeOfParallelism = Environment.ProcessorCount > 8 ? 8 : Environment.ProcessorCount };
            // Every cancel waits for one token. Eight pass at once and eight more each second, so
            // 20 ids finish in about two seconds. Up to 1000 waiters queue oldest first.
            Parallel.ForEach(orderIds, option, orderId =>
            {
                var request = new BybitCancelOrderRequest(bybitSymbol, orderId);
                try
                {
                    using RateLimitLease lease =
                        limiter.AcquireAsync(1, token).AsTask().GetResultWithoutContextCapturing();

                    // A lease that is not acquired, for example when the queue is full, raises an
                    // exception. The catch below turns it into the message.
                    if (!lease.IsAcquired)
                        throw new InvalidOperationException(a.k.낒냺());

                    // lastMessage is shared by all parallel bodies, so whichever cancel writes
                    // last, with or without an error, decides the reported message.
                    tradingClient.SendCancelOrderRequest(request, token, out lastMessage);
                }
                catch (Exception e)
                {
                    lastMessage = e.Message;
                }
            });

            // The limiter is created on each call, so separate calls do not share its token
            // budget.
            message = lastMessage;
            return true;
        }

        /// <inheritdoc />
        public override IList<MessageOrderHistory> GetOrdersHistory(OrdersHistoryRequestParameters parameters)
        {
            var array = new List<MessageOrderHistory>();

            if (!LoadUserOrdersHistory)
                return array;

            // Categories and windows are built once. For each category, every seven-day window is
            // queried in turn.
            var categories = GetAllowedCategories().ToArray();
            var token = parameters.CancellationToken;

            // 7 Days is a maximum interval for "get orders" request by Bybit
            var intervals = new Interval<DateTime>(parameters.From, parameters.To)
                .Split(TimeSpan.FromDays(7), false).ToList();

            string errorMessage = null;
            for (var i = 0; i < categories.Length; i++)
            {
                // Progress advances per category. For example, three categories report 0, 33 and
                // 66, then 100 at the end.
                parameters.Progress?.Report(i * 100 / categories.Length);

                foreach (Interval<DateTime> interval in intervals)
                {
                    var category = categories[i];
                    var orderHistory = Array.Empty<BybitOrder>();

                    // On spot-market orders are splitted between standard and conditional orders, so to retrieve full list of user orders two separate API calls are needed
                    if (category == BybitCategory.Spot && apiKeyInformation.IsNormalAccount)
                    {
                        // On a normal account, spot history needs two queries per window, one for
                        // standard orders and one with the TpSlOrder filter, which are then
                        // concatenated.
                        BybitOrder[] standardOrders = tradingClient.GetOrdersHistory(category, interval.From,
                            interval.To, BybitOrderFilter.Order, token, ref errorMessage);
                        if (token.IsCancellationRequested)
                            return array;

                        // Conditional orders are fetched only when the standard query returned no
                        // error. An error is carried on to the shared check below.
                        if (string.IsNullOrEmpty(errorMessage))
                        {
                            BybitOrder[] conditionalOrders = tradingClient.GetOrdersHistory(category, interval.From,
                                interval.To, BybitOrderFilter.TpSlOrder, token, ref errorMessage);
                            if (token.IsCancellationRequested)
                                return array;

                            orderHistory = standardOrders.Concat(conditionalOrders).ToArray();
                        }
                    }
                    else
                    {
                        // Every other category, and spot on non-normal accounts, is queried
                        // without a filter.
                        orderHistory = tradingClient.GetOrdersHistory(category, interval.From, interval.To, null, token,
                            ref errorMessage);
                    }

                    if (token.IsCancellationRequested)
                        return array;

                    // The first error ends the whole history. A refuse ticket is pushed and the
                    // orders collected so far are returned.
                    if (!string.IsNullOrEmpty(errorMessage))
                    {
                        PushMessage(MessageDealTicket.CreateRefuseDealTicket(errorMessage));
                        return array;
                    }

                    foreach (BybitOrder bybitOrder in orderHistory)
                    {
                        bybitOrder.Category = category;

                        // Orders are kept only when UpdatedTime lies in the half-open range from
                        // From up to but not including To of the whole request, and when the
                        // symbol converts.
                        if (parameters.From <= bybitOrder.UpdatedTime && parameters.To > bybitOrder.UpdatedTime &&
                            TryConvert(bybitOrder, out MessageOpenOrder message))
                            array.Add(new MessageOrderHistory(message));
                    }
                }
            }

            parameters.Progress?.Report(100f);

            return array;
        }

        /// <inheritdoc />
        public override TradesHistoryMetadata GetTradesMetadata() => new()
            { AllowLocalStorage = LoadUserTradesHistory, AllowSingleSymbolLoading = true };

        /// <inheritdoc />
        public override IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters)
        {
            var messageTrades = new List<MessageTrade>();

            if (!LoadUserTradesHistory)
                return messageTrades;

            var token = parameters.CancellationToken;
            List<Interval<DateTime>> intervals = new Interval<DateTime>(parameters.From, parameters.To)
                .Split(TimeSpan.FromDays(7), false).ToList(); // 7 Days is a maximum interval for "get executions" request by Bybit

            // With SymbolIds, each known symbol is queried per window. Without them, each allowed
            // category is queried per window.
            if (parameters.SymbolIds != null) //RequestType.Online
            {
                parameters.Progress?.Report(0f);

                var progress = 0;
                // Progress counts symbol-window requests. For example, 2 symbols and 3 windows
                // make 6 requests, reported as 0, 16, 33, 50, 66 and 83; unknown symbols are
                // skipped and do not advance it.
                var totalRequests = parameters.SymbolIds.Length * intervals.Count;
                string errorMessage = null;

                foreach (string symbolId in parameters.SymbolIds)
                {
                    if (!SymbolManager.TryGetSymbol(symbolId, out BybitSymbol symbol))
                        continue;

                    foreach (Interval<DateTime> interval in intervals)
                    {
                        parameters.Progress?.Report(progress++ * 100 / totalRequests);

                        BybitExecution[] executions =
                            tradingClient.GetUserTrades(symbol, interval.From, interval.To, token, ref errorMessage);

                        if (token.IsCancellationRequested)
                            return messageTrades;

                        // The first error stops loading, pushes a refuse ticket and returns the
                        // trades gathered so far.
                        if (!string.IsNullOrEmpty(errorMessage))
                        {
                            PushMessage(MessageDealTicket.CreateRefuseDealTicket(errorMessage));
                            return messageTrades;
                        }

                        foreach (BybitExecution execution in executions)
                        {
                            // The category is set from the symbol so that TryConvert can look the
                            // execution's symbol up again.
                            execution.Category = symbol.Category;
                            if (TryConvert(execution, out MessageTrade message))
                                messageTrades.Add(message);
                        }
                    }
                }
            }
            else //RequestType.Offline
            {
                BybitCategory[] categories = GetAllowedCategories().ToArray();
                string errorMessage = null;
                for (var i = 0; i < categories.Length; i++)
                {
                    // Offline progress advances per category, as in GetOrdersHistory.
                    parameters.Progress?.Report(i * 100 / categories.Length);

                    BybitCategory category = categories[i];
                    foreach (Interval<DateTime> interval in intervals)
                    {
                        BybitExecution[] executions =
                            tradingClient.GetUserTrades(category, interval.From, interval.To, token, ref errorMessage);

                        if (token.IsCancellationRequested)
                            return messageTrades;

                        if (!string.IsNullOrEmpty(errorMessage))
                        {
                            PushMessage(MessageDealTicket.CreateRefuseDealTicket(errorMessage));
                            return messageTrades;
                        }

                        foreach (BybitExecution execution in executions)
                        {
                            // The category comes from the loop because the query was made per
                            // category.
                            execution.Category = category;
                            if (TryConvert(execution, out MessageTrade message))
                                messageTrades.Add(message);
                        }
                    }
                }
            }

            parameters.Progress?.Report(100f);
            return messageTrades;
        }

        /// <summary>
        /// Switches the margin mode of a symbol if the selected mode differs from the current one.
        /// </summary>
        private void SwitchMarginMode(SettingItem settingItem, BybitSymbol symbol)
        {
            // Nothing happens unless the setting holds a string that differs from the localized
            // description of the current margin mode.
            if (settingItem.Value is not string modeText)
                return;

            string current = loc.@_(symbol.MarginMode.GetDescription(), null, a.k.낒났());
            if (modeText == current)
                return;

            // The request flips the current mode, isolated to cross or anything else to isolated,
            // and always sends a leverage of 10 for both sides.
            bool isIsolated = symbol.MarginMode == BybitMarginMode.Isolated;
            int leverage = 10;

            // A 30-second timeout bounds the request. A failure is shown as a refuse ticket, and
            // the symbol itself is updated later by position events.
            using var timeout = new CancellationTokenSource(TimeSpan.FromSeconds(30));
            string message = null;
            tradingClient.SwitchMarginMode(symbol, isIsolated ? BybitMarginMode.Cross : BybitMarginMode.Isolated
                , leverage, leverage, timeout.Token, ref message);

            if (!string.IsNullOrEmpty(message))
                PushMessage(MessageDealTicket.CreateRefuseDealTicket(message));
        }

        /// <summary>
        /// Updates the leverage of a symbol based on the side.
        /// </summary>
        private void SetLeverage(SettingItem settingItem, BybitSymbol symbol, BybitSide side)
        {
            // Only double values are handled. The leverage record is chosen by the symbol's
            // current margin mode.
            if (settingItem.Value is not double newValue)
                return;

            BybitLeverage leverage = symbol.MarginMode == BybitMarginMode.Isolated
                ? symbol.IsolatedLeverage
                : symbol.CrossLeverage;

            // In one-way mode both sides read Common. In hedge mode they read Long and Short.
            double? longLeverageValue =
                symbol.PositionMode == BybitPositionMode.OneWay ? leverage.Common : leverage.Long;

            double? shortLeverageValue = symbol.PositionMode == BybitPositionMode.OneWay
                ? leverage.Common
                : leverage.Short;

            // No request is sent when the edited side already has the new value.
            if (side == BybitSide.Buy && longLeverageValue == newValue || side == BybitSide.Sell &&
                shortLeverageValue == newValue)
                return;

            // Both sides take the new value in one-way mode, and for regular-margin unified
            // accounts (UTA v2, or UTA v1 on non-inverse symbols). Otherwise only the edited side
            // changes: hedge long 5, short 3, Buy edited to 8 sends 8 and 3.
            if (symbol.PositionMode == BybitPositionMode.OneWay ||
                apiKeyInformation.MarginMode == BybitUnifiedMarginMode.Regular && (apiKeyInformation.IsUTAV2 ||
                apiKeyInformation.IsUTAV1 && !symbol.IsInverse))
            {
                shortLeverageValue = newValue;
                longLeverageValue = shortLeverageValue;
            }
            else
            {
                if (side == BybitSide.Buy)
                    longLeverageValue = newValue;
                else if (side == BybitSide.Sell)
                    shortLeverageValue = newValue;
            }

            // A missing value on either side stops the request, because the client call needs
            // both.
            if (!longLeverageValue.HasValue || !shortLeverageValue.HasValue)
                return;

            using var timeout = new CancellationTokenSource(TimeSpan.FromSeconds(10));
            // A 10-second timeout bounds the call. The symbol's stored leverage is updated later
            // by UpdateSymbolSettings, not here.
            tradingClient.SetLeverage(symbol, longLeverageValue.Value, shortLeverageValue.Value, timeout.Token, out string message);
            if (!string.IsNullOrEmpty(message))
                PushMessage(MessageDealTicket.CreateRefuseDealTicket(message));
        }

        /// <summary>
        /// Tries to convert Bybit symbol to MessageSymbol
        /// </summary>
        protected override bool TryConvertSymbolToMessageSymbol(BybitSymbol symbol, out MessageSymbol message)
        {
            // The base conversion runs first. Fee, position mode, margin mode and leverage items
            // are then added, and the editable items carry callbacks that send changes to the
            // exchange.
            if (!base.TryConvertSymbolToMessageSymbol(symbol, out message))
                return false;

            // A fee item shows 0 and is hidden when its rate was never loaded, for example on demo
            // linear or inverse symbols, where Connect skips fee rates.
            message.SymbolAdditionalInfo.Add(new AdditionalInfoItem
            {
                GroupInfo = a.k.낼(),
                SortIndex = 100,
                Id = a.k.낒낡(),
                NameKey = loc.key(a.k.낒낡()),
                ToolTipKey = loc.@_(a.k.낒낡(), null, a.k.낒났()),
                DataType = ComparingType.DOUBLE,
                Value = symbol.MakerFeeRate ?? 0,
                Hidden = symbol.MakerFeeRate == null,
            });

            message.SymbolAdditionalInfo.Add(new AdditionalInfoItem
            {
                GroupInfo = a.k.낼(),
                SortIndex = 100,
                Id = a.k.낒낲(),
                NameKey = loc.key(a.k.낒낲()),
                ToolTipKey = loc.@_(a.k.낒낲(), null, a.k.낒났()),
                DataType = ComparingType.DOUBLE,
                Value = symbol.TakerFeeRate ?? 0,
                Hidden = symbol.TakerFeeRate == null,
            });

            // Only perpetuals and futures are treated as future symbols. For any other type,
            // position mode is shown but not editable.
            var futureSymbol = symbol.Type is BybitSymbolType.Perpetual or BybitSymbolType.Futures
                ? symbol as BybitFutureSymbol
                : null;

            var positionMode = new AdditionalInfoItem
            {
                GroupInfo = a.k.낼(),
                SortIndex = 100,
                Id = a.k.낒낕(),
                NameKey = loc.key(a.k.낒낕()),
                ToolTipKey = loc.@_(a.k.낒낕(), null, a.k.낒났()),
                DataType = ComparingType.STRING,
                Value = symbol.PositionMode?.GetDescription(),
                Hidden = symbol.PositionMode == null,
            };

            // The selector offers the descriptions of both modes. SetPositionMode maps the chosen
            // text back, treating anything other than one-way as hedge.
            if (futureSymbol != null && futureSymbol.AllowToModifyPositionMode)
                positionMode.EditingInfo = new EditingInfo
                {
                    SettingItem = new SettingItemSelector(a.k.낒낢(), symbol.PositionMode?.GetDescription() ?? string.Empty,
                        new[]
                        {
                            BybitPositionMode.OneWay.GetDescription(),
                            BybitPositionMode.Hedge.GetDescription(),
                        }),
                    ValueChanged = settingItem => SetPositionMode(settingItem, futureSymbol)
                };

            message.SymbolAdditionalInfo.Add(positionMode);

            // The netting type follows the symbol's position mode, which UpdateSymbolSettings
            // keeps in step with incoming positions.
            message.NettingType = BybitV5Extensions.ToNettingType(symbol.PositionMode);

            // Margin mode is hidden for non-normal accounts on non-inverse symbols, because
            // UpdateSymbolSettings derives it from the account there.
            var marginMode = new AdditionalInfoItem
            {
                GroupInfo = a.k.낼(),
                SortIndex = 100,
                Id = a.k.낒낶(),
                NameKey = loc.key(a.k.낒낶()),
                ToolTipKey = loc.@_(a.k.낒낶(), null, a.k.낒났()),
                DataType = ComparingType.STRING,
                Value = symbol.MarginMode?.GetDescription(),
                Hidden = symbol.MarginMode == null || (!apiKeyInformation.IsNormalAccount && !symbol.IsInverse),
            };

            // Margin mode is editable only for normal accounts or inverse symbols, the same cases
            // in which UpdateSymbolSettings takes it from positions.
            if (apiKeyInformation.IsNormalAccount || symbol.IsInverse)
                marginMode.EditingInfo = new EditingInfo
                {
                    SettingItem = new SettingItemSelector(a.k.낒낾(), symbol.MarginMode?.GetDescription() ?? string.Empty,
                        new[]
                        {
                            BybitMarginMode.Cross.GetDescription(),
                            BybitMarginMode.Isolated.GetDescription(),
                        }),
                    ValueChanged = settingItem => SwitchMarginMode(settingItem, symbol)
                };

            message.SymbolAdditionalInfo.Add(marginMode);

            // The leverage items read the record for the current margin mode. Without a record,
            // neither leverage item is added.
            BybitLeverage leverage = symbol.MarginMode == BybitMarginMode.Isolated
                ? symbol.IsolatedLeverage
                : symbol.CrossLeverage;

            if (leverage != null)
            {
                double? longLeverageValue = symbol.PositionMode == BybitPositionMode.OneWay
                    ? leverage.Common
                    : leverage.Long;

                // The editors use the symbol's leverage range and step, with decimal places taken
                // from the step; for example, a step of 0.01 gives 2. Edits call SetLeverage for
                // the Buy side.
                message.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                {
                    GroupInfo = a.k.낼(),
                    SortIndex = 100,
                    Id = a.k.냐(),
                    NameKey = loc.key(a.k.냐()),
                    ToolTipKey = loc.@_(a.k.냐(), null, a.k.낒났()),
                    DataType = ComparingType.DOUBLE,
                    Value = longLeverageValue ?? 0,
                    Hidden = longLeverageValue == null,
                    EditingInfo = new EditingInfo
                    {
                        SettingItem = new SettingItemDouble(a.k.낒낓(), longLeverageValue ?? 0)
                        {
                            Minimum = symbol.Leverage.Min, Maximum = symbol.Leverage.Max,
                            Increment = symbol.Leverage.Step, UseTradingNumeric = true,
                            DecimalPlaces = CoreMath.GetValuePrecision((decimal)symbol.Leverage.Step),
                        },
                        ValueChanged = settingItem => SetLeverage(settingItem, symbol, BybitSide.Buy)
                    },
                });


                // The short item mirrors the long one. In one-way mode both show Common, and edits
                // call SetLeverage for the Sell side.
                double? shortLeverageValue = symbol.PositionMode == BybitPositionMode.OneWay
                    ? leverage.Common
                    : leverage.Short;

                message.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                {
                    GroupInfo = a.k.낼(),
                    SortIndex = 100,
                    Id = a.k.냝(),
                    NameKey = loc.key(a.k.냝()),
                    ToolTipKey = loc.@_(a.k.냝(), null, a.k.낒났()),
                    DataType = ComparingType.DOUBLE,
                    Value = shortLeverageValue ?? 0,
                    Hidden = shortLeverageValue == null,
                    EditingInfo = new EditingInfo
                    {
                        SettingItem = new SettingItemDouble(a.k.낒낻(), shortLeverageValue ?? 0)
                        {
                            Minimum = symbol.Leverage.Min,
                            Maximum = symbol.Leverage.Max,
                            Increment = symbol.Leverage.Step,
                            UseTradingNumeric = true,
                            DecimalPlaces = CoreMath.GetValuePrecision((decimal)symbol.Leverage.Step)
                        },
                        ValueChanged = settingItem => SetLeverage(settingItem, symbol, BybitSide.Sell)
                    },
                });
            }

            return true;
        }

        /// <summary>
        /// Tries to convert Bybit account to a crypto account
        /// </summary>
        private bool TryConvert(BybitApiKeyInformation info, out MessageCryptoAccount account)
        {
            // The account always uses multi-position netting and a fixed asset id. Its name is the
            // account type description, a space and a fixed suffix.
            string accountType = info.AccountType.GetDescription();
            account = new MessageCryptoAccount
            {
                AccountId = info.Id,
                AccountName = new StringBuilder(accountType).Append(' ').Append(a.k.낒냐()).ToString(),
                NettingType = NettingType.MultiPosition,
                AssetId = a.k.낒냝(),
                AccountAdditionalInfo = new List<AdditionalInfoItem>
                {
                    new()
                    {
                        // To easily determine an account type in the sources
                        Id = a.k.낒냜(),
                        Hidden = true,
                    },

                    new()
                    {
                        Id = a.k.냜(),
                        GroupInfo = a.k.낒냻(),
                        NameKey = loc.key(a.k.냜()),
                        ToolTipKey = loc.@_(a.k.냜(), null, a.k.낒났()),
                        SortIndex = 10,
                        Value = accountType,
                        Hidden = false,
                    },

                    new()
                    {
                        Id = a.k.낒냁(),
                        GroupInfo = a.k.낒냻(),
                        NameKey = loc.key(a.k.낒냁()),
                        ToolTipKey = loc.@_(a.k.낒냁(), null, a.k.낒났()),
                        SortIndex = 20,
                        Value = info.PermissionType.GetDescription(),
                        Hidden = false,
                    },

                    new()
                    {
                        Id = a.k.낒냱(),
                        GroupInfo = a.k.낒냻(),
                        NameKey = loc.key(a.k.낒냱()),
                        ToolTipKey = loc.@_(a.k.낒냱(), null, a.k.낒났()),
                        SortIndex = 30,
                        DataType = ComparingType.INTEGER,
                        Value = info.UserId,
                        Hidden = false,
                    },

                    new()
                    {
                        Id = a.k.낒냠(),
                        GroupInfo = a.k.낒냻(),
                        NameKey = loc.key(a.k.낒냠()),
                        ToolTipKey = loc.@_(a.k.낒냠(), null, a.k.낒났()),
                        SortIndex = 40,
                        DataType = ComparingType.STRING,
                        Value = info.AffiliateId != 0 ? info.AffiliateId.ToString() : loc.@_(a.k.낒낔(), null, a.k.낒났()),
                        Hidden = false,
                    },

                    new()
                    {
                        Id = a.k.낒냩(),
                        GroupInfo = a.k.낒냻(),
                        NameKey = loc.key(a.k.낒냩()),
                        ToolTipKey = loc.@_(a.k.낒냩(), null, a.k.낒났()),
                        SortIndex = 50,
                        Value = info.Note,
                        Hidden = false,
                    },

                    new()
                    {
                        Id = a.k.낒냗(),
                        GroupInfo = a.k.낒냻(),
                        NameKey = loc.key(a.k.낒냗()),
                        ToolTipKey = loc.@_(a.k.낒냗(), null, a.k.낒났()),
                        SortIndex = 60,
                        Value = info.VipLevel,
                        Hidden = false,
                    },

                    new()
                    {
                        Id = a.k.낒냿(),
                        GroupInfo = a.k.낒냻(),
                        NameKey = loc.key(a.k.낒냿()),
                        ToolTipKey = loc.@_(a.k.낒냿(), null, a.k.낒났()),
                        SortIndex = 70,
                        Value = info.IsMaster,
                        Hidden = false,
                    },
                },
            };

            // The market-maker level is added only when it is non-empty.
            if (!string.IsNullOrEmpty(info.MktMakerLevel))
            {
                account.AccountAdditionalInfo.Add(
                    new AdditionalInfoItem()
                    {
                        Id = a.k.낒낫(),
                        GroupInfo = a.k.낒냻(),
                        NameKey = loc.key(a.k.낒넊()),
                        ToolTipKey = loc.@_(a.k.낒넊(), null, a.k.낒났()),
                        SortIndex = 80,
                        Value = info.MktMakerLevel,
                        Hidden = false,
                    }
                );
            }

            // The creation time is added only when it is not the Unix default.
            if (!BybitV5Extensions.IsUnixDefault(info.Created))
            {
                account.AccountAdditionalInfo.Add(
                    new AdditionalInfoItem()
                    {
                        Id = a.k.낒냃(),
                        DataType = ComparingType.DATETIME,
                        GroupInfo = a.k.낒냻(),
                        NameKey = loc.key(a.k.낒냒()),
                        ToolTipKey = loc.@_(a.k.낒냒(), null, a.k.낒났()),
                        SortIndex = 90,
                        Value = info.Created,
                        Hidden = false,
                    }
                );
            }

            // The expiry is always added and shows DateTime.MaxValue when the key has no expiry
            // set.
            account.AccountAdditionalInfo.Add(
                new AdditionalInfoItem()
                {
                    Id = a.k.낒넇(),
                    DataType = ComparingType.DATETIME,
                    GroupInfo = a.k.낒냻(),
                    NameKey = loc.key(a.k.낒냾()),
                    ToolTipKey = loc.@_(a.k.낒냾(), null, a.k.낒났()),
                    SortIndex = 100,
                    Value = !BybitV5Extensions.IsUnixDefault(info.Expired) ? info.Expired : DateTime.MaxValue,
                    Hidden = false,
                }
            );

            return account != null;
        }

        /// <summary>
        /// Tries to convert Bybit order to MessageOpenOrder
        /// </summary>
        private bool TryConvert(BybitOrder order, out MessageOpenOrder message)
        {
            message = null;
            // The symbol is found by category and exchange symbol name. Orders without a category
            // set, or for unknown symbols, are not converted.
            if (!SymbolManager.TryGetSymbol(order.Category, order.Symbol, out BybitSymbol symbol))
                return false;

            // Missing numeric fields become 0. OrderStatus and TimeInForce are read with .Value,
            // so both must be present on every order passed in.
            message = new MessageOpenOrder(symbol.TerminalSymbolId)
            {
                AccountId = apiKeyInformation.Id,
                AverageFillPrice = order.AvgFilledPrice ?? 0,
                FilledQuantity = order.CumExecQty ?? 0,
                TotalQuantity = order.Qty ?? 0,
                Side = BybitV5Extensions.ToSide(order.Side),
                OrderId = order.Id,
                OrderTypeId = BybitV5Extensions.GetOrderTypeId(order),
                Price = order.Price ?? 0,
                TriggerPrice = order.TriggerPrice ?? 0,
                Status = BybitV5Extensions.ToOrderStatus(order.OrderStatus.Value),
                TimeInForce = BybitV5Extensions.ToTimeInForce(order.TimeInForce.Value),
                OriginalStatus = order.OrderStatus.GetEnumMember(),
                LastUpdateTime = order.UpdatedTime,
                Comment = order.OrderLinkId,
                AdditionalInfoItems = new List<AdditionalInfoItem>(),
            };

            // A buy market trailing stop's quantity is divided by its trigger price. For example,
            // Qty 300 at a trigger of 150 gives 2, and a null Qty or trigger price gives 0.
            if (order.StopOrderType == BybitV5API.API.BybitStopOrderType.TrailingStop
                && order.OrderType == BybitOrderType.Market
                && order.Side == BybitSide.Buy)
            {
                // quantity of a buy trailing stop order is converted using its trigger price
                message.TotalQuantity = order.Qty / order.TriggerPrice ?? 0;
            }

            // A take-profit shows its trigger as Price and clears TriggerPrice. Take-profit,
            // stop-loss and trailing orders get a PositionId from the symbol id, plus the opposite
            // side in hedge mode, matching PlaceOrder.
            if (order.IsTakeProfit || order.IsStopLoss || order.IsTrailingStop)
            {
                if (order.IsTakeProfit)
                {
                    message.Price = order.TriggerPrice ?? 0;
                    message.TriggerPrice = 0;
                }

                message.PositionId = symbol.PositionMode == BybitPositionMode.OneWay
                    ? BybitApiHelper.GeneratePositionId(symbol.BybitSymbolId, (BybitSide?)null)
                    : BybitApiHelper.GeneratePositionId(symbol.BybitSymbolId, BybitV5Extensions.Opposite(order.Side));
            }

            // Offsets are measured from the trigger price for stop and stop-limit type ids and
            // from the price for all others.
            double basePrice = message.OrderTypeId == a.k.낲() || message.OrderTypeId == a.k.낢()
                ? message.TriggerPrice
                : message.Price;

            // Stop loss and take profit are shown as tick offsets from that base. For example,
            // base 100, stop 98.5 and step 0.5 give 3.
            if (order.HasStopLoss)
                message.StopLoss = SlTpHolder.CreateSL(
                    GetOffsetInTicks(basePrice, order.StopLoss.Value, symbol.Price.Step.Value), PriceMeasurement.Offset);

            if (order.HasTakeProfit)
                message.TakeProfit = SlTpHolder.CreateTP(
                    GetOffsetInTicks(basePrice, order.TakeProfit.Value, symbol.Price.Step.Value),
                    PriceMeasurement.Offset);

            // Post-only, reduce-only, trailing and spot-margin flags become additional info items
            // set to true; absent flags add nothing.
            if (order.TimeInForce == BybitTimeInForce.PostOnly)
                message.AdditionalInfoItems.Add(new AdditionalInfoItem
                    { Id = a.k.냃(), NameKey = a.k.냃(), Value = true });

            if (order.ReduceOnly)
                message.AdditionalInfoItems.Add(new AdditionalInfoItem
                    { Id = a.k.넊(), NameKey = a.k.넊(), Value = true });

            if (order.StopOrderType == BybitV5API.API.BybitStopOrderType.TrailingStop)
                message.AdditionalInfoItems.Add(new AdditionalInfoItem
                    { Id = a.k.낒낖(), NameKey = a.k.낒낖(), Value = true });

            if (order.IsSpotMarginOrder)
                message.AdditionalInfoItems.Add(new AdditionalInfoItem
                    { Id = a.k.냰(), NameKey = a.k.냰(), Value = true });

            return true;
        }

        /// <summary>
        /// Tries to convert Bybit position to message OpenPosition
        /// </summary>
        private bool TryConvert(BybitPosition position, out MessageOpenPosition message)
        {
            message = null;
            // Positions whose category and symbol cannot be found are not converted.
            if (!SymbolManager.TryGetSymbol(position.Category, position.Symbol, out BybitSymbol symbol))
                return false;

            // Missing numbers become 0 and Side is read with .Value. OpenTime is taken from the
            // position's update time.
            message = new MessageOpenPosition(symbol.TerminalSymbolId)
            {
                AccountId = apiKeyInformation.Id,
                LiquidationPrice = position.LiqPrice ?? 0,
                OpenPrice = position.Price ?? 0,
                PositionId = position.Id,
                Quantity = position.Size ?? 0,
                Side = BybitV5Extensions.ToSide(position.Side.Value),
                OpenTime = position.UpdatedTime,
            };

            return true;
        }

        /// <summary>
        /// Tries to convert Bybit wallet balance to MessageCryptoAssetBalances
        /// </summary>
        private bool TryConvert(BybitWalletCoinBalance balance, out MessageCryptoAssetBalances cryptoBalance)
        {
            // Missing wallet or equity values become 0. The asset id is the same title GetAssets
            // uses.
            cryptoBalance = new MessageCryptoAssetBalances
            {
                AccountId = apiKeyInformation.Id,
                TotalBalance = balance.WalletBalance ?? 0,
                AssetId = BybitV5Extensions.GetTitle(balance),
                Equity = balance.Equity ?? 0,
                AvailableBalance = balance.Available,
                ReservedBalance = balance.Locked,
            };

            // TotalInUSD uses the first cross rate found against three quote coins, tried in
            // order. TotalInBTC divides that by the first of two rates for one fixed coin. For
            // example, 2 units at 1500 give 3000, and a rate of 60000 gives 0.05.
            if (crossRates.TryGetValue(BybitAccountType.SPOT, out CrossRateCache currentPrices))
            {
                if (currentPrices.TryGetCrossRate(balance.Coin, a.k.낒넃(), out double price) ||
                    currentPrices.TryGetCrossRate(balance.Coin, a.k.낒냝(), out price) ||
                    currentPrices.TryGetCrossRate(balance.Coin, a.k.낒냔(), out price))
                {
                    cryptoBalance.TotalInUSD = cryptoBalance.TotalBalance * price;
                }

                if (currentPrices.TryGetCrossRate(a.k.냻(), a.k.낒냔(), out price) ||
                    currentPrices.TryGetCrossRate(a.k.냻(), a.k.낒냝(), out price))
                {
                    cryptoBalance.TotalInBTC = cryptoBalance.TotalInUSD / price;
                }
            }

            return cryptoBalance != null;
        }

        /// <summary>
        /// Tries to convert execution to message Trade
        /// </summary>
        private bool TryConvert(BybitExecution execution, out MessageTrade message)
        {
            message = null;
            // Only one execution type becomes a trade; every other type returns false and is not
            // pushed.
            if (execution.ExecType != a.k.낒냦())
                return false;

            if (!SymbolManager.TryGetSymbol(execution.Category, execution.Symbol, out BybitSymbol symbol))
                return false;

            message = new MessageTrade
            {
                AccountId = apiKeyInformation.Id,
                SymbolId = symbol.TerminalSymbolId,
                OrderId = execution.Id,
                OrderTypeId = BybitV5Extensions.GetOrderTypeId(execution),
                Price = execution.ExecPrice ?? 0,
                Quantity = execution.ExecQty ?? 0,
                Side = BybitV5Extensions.ToSide(execution.Side.Value),
                DateTime = execution.ExecTime,
                TradeId = execution.ExecId, // executionID
                Comment = execution.OrderLinkId, // ClientID
            };
            // The fee, when present, is reported in the symbol's quote coin.
            if (execution.ExecFee != null)
                message.Fee = new PnLItem { AssetID = symbol.QuoteCoin, Value = execution.ExecFee.Value };

            return true;
        }

        /// <inheritdoc />
        protected override IBalanceCalculator CreateBalanceCalculator(TradingPlatform.BusinessLayer.Symbol symbol, Account account)
        {
            // Spot crypto gets the spot calculator. Futures and swaps get the inverse or linear
            // calculator by their flags. Unknown symbols and other types use the base calculator.
            switch (symbol.SymbolType)
            {
                case SymbolType.Crypto:
                    return new BybitSpotCalculator(this);

                case SymbolType.Futures:
                case SymbolType.Swap:
                    if (!SymbolManager.FutureSymbols.TryGetByTerminalId(symbol.Id, out BybitFutureSymbol futureSymbol))
                        break;

                    if (futureSymbol.IsInverse)
                        return new BybitInverseMarginCalculator(this);

                    if (futureSymbol.IsLinear)
                        return new BybitLinearMarginCalculator(this);

                    break;
            }

            return base.CreateBalanceCalculator(symbol, account);
        }

        /// <summary>
        /// Refreshes the cross-rate cache by fetching the latest prices from the Bybit API for SPOT category.
        /// </summary>
        private void RefreshCrossRates(CancellationToken token)
        {
            // Runs only after Connect has created the SPOT cache. The request is bounded by a
            // 30-second timeout linked with the caller's token.
            if (crossRates.TryGetValue(BybitAccountType.SPOT, out CrossRateCache cache))
            {
                using var timeout = new CancellationTokenSource(TimeSpan.FromSeconds(30));
                using var unite = CancellationTokenSource.CreateLinkedTokenSource(timeout.Token, token);
                BybitTickerLite[] tickers = tradingClient.GetTickers(BybitCategory.Spot, unite.Token, out var message);
                // An error is only logged. The ticker loop still runs, and the existing cache
                // entries stay in place.
                if (!string.IsNullOrEmpty(message))
                    Core.Instance.Loggers.Log(message, LoggingLevel.Error, a.k.냎());

                foreach (BybitTickerLite ticker in tickers)
                {
                    // Tickers for unknown spot symbols or without a last price are skipped, and
                    // each price is stored under its base and quote currency.
                    if (SymbolManager.SpotSymbols.TryGetByBybitId(ticker.Symbol, out BybitSpotSymbol symbol) && ticker.LastPrice != null)
                        cache.ProcessPrice(symbol.BaseCurrency, symbol.QuoteCurrency, ticker.LastPrice.Value);
                }
            }
        }

        /// <summary>
        /// Refreshes wallet balances
        /// </summary>
        private void RefreshWalletBalances(CancellationToken token)
        {
            // Balances are pushed only after a wallet was fetched without error. A normal account
            // without spot enabled fetches and pushes nothing.
            var accountPrepared = false;

            if (apiKeyInformation.IsNormalAccount)
            {
                if (ClientSettings.UseSpot)
                {
                    UpdateWalletBalances(BybitAccountType.SPOT, token, out string message);
                    if (!string.IsNullOrEmpty(message))
                    {
                        // An error pushes a refuse ticket with a fixed prefix and skips pushing
                        // balances for this cycle.
                        PushMessage(MessageDealTicket.CreateRefuseDealTicket(a.k.낒냳() + message));
                        return;
                    }

                    accountPrepared = true;
                }
            }
            else
            {
                UpdateWalletBalances(BybitAccountType.UNIFIED, token, out string message);
                if (!string.IsNullOrEmpty(message))
                {
                    PushMessage(MessageDealTicket.CreateRefuseDealTicket(a.k.낒냳() + message));
                    return;
                }

                accountPrepared = true;
            }

            if (accountPrepared)
            {
                // Every cached balance is pushed again, not just the changed ones.
                foreach (MessageCryptoAssetBalances balance in GetCryptoAssetBalances(token))
                    PushMessage(balance);
            }
        }

        /// <summary>
        /// Handles wallet updates
        /// </summary>
        private void OnWallet(BybitWalletBalance data)
        {
            // A wallet event without coins is ignored.
            if (data.Coins == null)
                return;

            foreach (BybitWalletCoinBalance coin in data.Coins)
            {
                // Coins take their wallet's account type when it is given, so they key into the
                // same cache entries as the polled balances.
                if (data.AccountType != null)
                    coin.Category = data.AccountType.Value;

                // A coin not yet cached has its asset pushed before its balance, so the balance
                // refers to an asset that already exists on the platform side.
                if (!walletBalances.TryGet(coin.Category, coin.Id, out BybitWalletCoinBalance existing) &&
                    base.TryConvertCoinToMessageAsset(BybitV5Extensions.GetTitle(coin), out MessageAsset asset))
                {
                    PushMessage(asset);
                }

                walletBalances.Add(coin);
                if (TryConvert(coin, out MessageCryptoAssetBalances balance))
                    PushMessage(balance);
            }
        }

        /// <summary>
        /// Handles execution updates
        /// </summary>
        private void OnExecution(BybitExecution data)
        {
            // Executions that fail conversion, such as other execution types or unknown symbols,
            // are dropped.
            if (TryConvert(data, out MessageTrade message))
                PushMessage(message);
        }

        /// <summary>
        /// Handles position updates
        /// </summary>
        private void OnPosition(BybitPosition position)
        {
            // An opened position is cached and pushed only when it is new or not Equals to the
            // cached one. A closed position pushes a close message only if it was cached. Symbol
            // settings are updated with notifications either way.
            if (position.IsOpened)
            {
                if (!openPositions.TryGet(position.Category, position.Id, out BybitPosition tradePosition) || !tradePosition.Equals(position))
                {
                    openPositions.Add(position);
                    if (TryConvert(position, out MessageOpenPosition message))
                        PushMessage(message);
                }
            }
            else if (openPositions.Remove(position.Category, position.Id))
            {
                PushMessage(new MessageClosePosition() { PositionId = position.Id });
            }

            UpdateSymbolSettings(position, true);
        }

        /// <summary>
        /// Handles order updates
        /// </summary>
        private void OnOrder(BybitOrder order)
        {
            MessageOpenOrder openOrder = null;
            MessageOrderHistory orderHistory = null;

            // Live statuses cache the order and push the open order, then its history. Final
            // statuses remove it and push a close message, then its history. Any other status
            // pushes nothing.
            switch (order.OrderStatus)
            {
                case BybitOrderStatus.Created:
                case BybitOrderStatus.New:
                case BybitOrderStatus.PartiallyFilled:
                case BybitOrderStatus.Untriggered:
                case BybitOrderStatus.Active:

                    if (!TryConvert(order, out openOrder))
                        return;

                    openOrders.Add(order);
                    orderHistory = new MessageOrderHistory(openOrder);
                    break;

                case BybitOrderStatus.Rejected:
                case BybitOrderStatus.PartiallyFilledCanceled:
                case BybitOrderStatus.Filled:
                case BybitOrderStatus.Cancelled:
                case BybitOrderStatus.Triggered:
                case BybitOrderStatus.Deactivated:
                {
                    if (!TryConvert(order, out MessageOpenOrder message))
                        return;

                    orderHistory = new MessageOrderHistory(message);
                    openOrders.Remove(order.Category, order.Id);
                    PushMessage(new MessageCloseOrder { OrderId = message.OrderId });
                    break;
                }
            }

            if (openOrder != null)
                PushMessage(openOrder);

            if (orderHistory != null)
                PushMessage(orderHistory);
        }

        /// <summary>
        /// Sets the position mode for a Bybit future symbol based on the provided setting.
        /// </summary>
        private void SetPositionMode(SettingItem settingItem, BybitFutureSymbol symbol)
        {
            string value = settingItem.Value?.ToString();
            if (string.IsNullOrEmpty(value))
                return;

            // Any value other than the one-way description selects hedge. An unchanged mode sends
            // no request.
            var mode = value == BybitPositionMode.OneWay.GetDescription()
                ? BybitPositionMode.OneWay
                : BybitPositionMode.Hedge;

            if (symbol.PositionMode == mode)
                return;

            using var timeout = new CancellationTokenSource(TimeSpan.FromSeconds(10));
            // A 10-second timeout bounds the switch. Errors become refuse tickets, and the
            // symbol's mode changes only when later position events arrive.
            tradingClient.PositionModeSwitch(symbol, mode, timeout.Token, out string message);
            if (!string.IsNullOrEmpty(message))
                PushMessage(MessageDealTicket.CreateRefuseDealTicket(message));
        }

        /// <summary>
        /// Updates position mode, margin mode and leverage of the symbol from the position data.
        /// </summary>
        private void UpdateSymbolSettings(BybitPosition position, bool notify = false)
        {
            // Only positions with Normal status update symbol settings, and unknown symbols are
            // ignored.
            if (position.PositionStatus != BybitPositionStatus.Normal)
                return;

            if (!SymbolManager.TryGetSymbol(position.Category, position.Symbol, out BybitSymbol symbol))
                return;

            bool modeChanged = false;
            // The position mode is derived from the position index. A change is always stored and
            // announced only when notify is true.
            BybitPositionMode? positionMode = BybitV5Extensions.ToPositionMode(position.PositionIdx);
            if (symbol.PositionMode != positionMode)
            {
                symbol.PositionMode = positionMode;
                modeChanged = true;
                if (notify)
                    PushMessage(MessageDealTicket.CreateInfoDealTicket(a.k.낒낕(),
                        $"{a.k.낒넋()}{symbol.SymbolName}{a.k.낒냍()}{positionMode}{a.k.낒냉()}"));
            }

            // For UTA v2, and for UTA v1 on non-inverse symbols, the margin mode follows the
            // account-wide setting. That update is neither announced nor counted as a change.
            if (apiKeyInformation.IsUTAV2 || apiKeyInformation.IsUTAV1 && !symbol.IsInverse)
            {
                symbol.MarginMode = apiKeyInformation.MarginMode == BybitUnifiedMarginMode.Isolated
                    ? BybitMarginMode.Isolated
                    : BybitMarginMode.Cross;
            }
            else if (symbol.MarginMode != position.MarginMode)
            {
                symbol.MarginMode = position.MarginMode;
                modeChanged = true;
                if (notify)
                    PushMessage(MessageDealTicket.CreateInfoDealTicket(a.k.낒낶(),
                        $"{a.k.낒냰()}{symbol.SymbolName}{a.k.낒냍()}{position.MarginMode.GetDescription()}{a.k.낒냉()}"));
            }

            // The leverage record is chosen after the margin mode update, so it matches the mode
            // just stored.
            BybitLeverage leverage = symbol.MarginMode == BybitMarginMode.Cross
                ? symbol.CrossLeverage
                : symbol.IsolatedLeverage;

            bool leverageChanged = false;
            if (leverage != null)
            {
                // The position index picks the side to store: SellSide goes to Short, BuySide to
                // Long and OneWay to Common.
                switch (position.PositionIdx)
                {
                    case BybitPositionIdx.SellSide:
                        if (leverage.Short != position.Leverage)
                        {
                            leverage.Short = position.Leverage;
                            leverageChanged = true;
                        }
                        break;
                    case BybitPositionIdx.BuySide:
                        if (leverage.Long != position.Leverage)
                        {
                            leverage.Long = position.Leverage;
                            leverageChanged = true;
                        }
                        break;
                    case BybitPositionIdx.OneWay:
                        if (leverage.Common != position.Leverage)
                        {
                            leverage.Common = position.Leverage;
                            leverageChanged = true;
                        }
                        break;
                }
            }

            if (leverageChanged && notify)
                PushMessage(MessageDealTicket.CreateInfoDealTicket(BybitV5Extensions.GetPositionIdxName(position.PositionIdx),
                    $"{a.k.낒넆()}{symbol.SymbolName}{a.k.낒냍()}{position.Leverage}{a.k.낒냉()}"));

            // The symbol message is pushed again only when notify is true and the mode or leverage
            // changed, so the platform shows the new values.
            if (notify && (modeChanged || leverageChanged) && TryConvertSymbolToMessageSymbol(symbol, out MessageSymbol symbolMessage))
                PushMessage(symbolMessage);
        }

        /// <summary>
        /// |targetPrice - baseValue| / tickSize = OffsetBySteps
        /// </summary>
        private double GetOffsetInTicks(double basePrice, double targetPrice, double tickSize)
            => Math.Abs((double)(((decimal)basePrice - (decimal)targetPrice) / (decimal)tickSize));

        /// <summary>
        /// Calculates the stop-loss (SL) and take-profit (TP) prices based on the provided order parameters.
        /// </summary>
        private (double? stopLossPrice, double? takeProfitPrice) GetStopLossTakeProfitPrices(BybitSymbol symbol, OrderRequestParameters parameters)
        {
            // With neither value defined, the method returns (null, null) without reading prices.
            bool slDefined = parameters.StopLoss != null;
            bool tpDefined = parameters.TakeProfit != null;

            double? stopLossPrice = null, takeProfitPrice = null;
            if (slDefined || tpDefined)
            {
                // For market orders the base price is the Ask for sells and the Bid for buys.
                // Otherwise it is Price, or TriggerPrice when Price is NaN or 0.
                double baseValue = parameters.OrderTypeId == a.k.낕()
                    ? parameters.Side == Side.Sell ? parameters.Symbol.Ask : parameters.Symbol.Bid
                    : double.IsNaN(parameters.Price) || parameters.Price == 0
                        ? parameters.TriggerPrice
                        : parameters.Price;

                // A NaN base price leaves both results null, even when an offset was given.
                if (!double.IsNaN(baseValue))
                {
                    if (slDefined)
                    {
                        if (parameters.StopLoss.PriceMeasurement == PriceMeasurement.Absolute)
                        {
                            stopLossPrice = parameters.StopLoss.Price;
                        }
                        else
                        {
                            // The offset is converted in decimal: a buy's stop loss is base minus
                            // ticks × tick size, and a sell's adds. For example, a buy at 100 with
                            // 20 ticks and a tick of 0.05 gives 99.
                            stopLossPrice = parameters.Side == Side.Buy
                                ? (double)((decimal)baseValue - (decimal)parameters.StopLoss.Price * (decimal)parameters.Symbol.TickSize)
                                : (double)((decimal)baseValue + (decimal)parameters.StopLoss.Price * (decimal)parameters.Symbol.TickSize);

                        }
                    }

                    if (tpDefined)
                    {
                        if (parameters.TakeProfit.PriceMeasurement == PriceMeasurement.Absolute)
                        {
                            takeProfitPrice = parameters.TakeProfit.Price;
                        }
                        else
                        {
                            // Take profit is the mirror image: a buy adds and a sell subtracts.
                            // For example, a buy at 100 with 30 ticks and a tick of 0.05 gives
                            // 101.5.
                            takeProfitPrice = parameters.Side == Side.Buy
                                ? (double)((decimal)baseValue + (decimal)parameters.TakeProfit.Price * (decimal)parameters.Symbol.TickSize)
                                : (double)((decimal)baseValue - (decimal)parameters.TakeProfit.Price * (decimal)parameters.Symbol.TickSize);

                        }
                    }
                }
            }

            return (stopLossPrice, takeProfitPrice);
        }

        /// <summary>
        /// Returns the categories allowed by the connection settings.
        /// </summary>
        private IEnumerable<BybitCategory> GetAllowedCategories()
        {
            // The order is always Spot, Inverse, Linear, Option. Options also need a non-normal
            // account, through AllowToTradeOptions.
            if (ClientSettings.UseSpot)
                yield return BybitCategory.Spot;

            if (ClientSettings.UseInverse)
                yield return BybitCategory.Inverse;

            if (ClientSettings.UseLinear)
                yield return BybitCategory.Linear;

            if (AllowToTradeOptions)
                yield return BybitCategory.Option;
        }

        /// <summary>
        /// Retrieves the distinct settle coins of inverse and/or linear future symbols.
        /// </summary>
        private IEnumerable<string> GetSettleCoins(bool includeInverse = true, bool includeLinear = true)
        {
            // Distinct settle coins of the selected future kinds. For example, includeInverse
            // false and includeLinear true returns only the linear settle coins.
            List<string> settleCoins = SymbolManager.FutureSymbols
                .Where(symbol => includeInverse && symbol.IsInverse || includeLinear && symbol.IsLinear)
                .Select(symbol => symbol.SettleCoin)
                .Distinct()
                .ToList();

            // One fixed settle coin is removed when linear coins are included and USDC futures
            // cannot be traded.
            if (includeLinear && !AllowToTradeUSDCFutures)
                settleCoins.Remove(a.k.낒넃());

            return settleCoins;
        }

        public bool TryGetAssetValue(TradingPlatform.BusinessLayer.Symbol symbol, Asset asset, out double availableBalance)
        {
            // The balance starts at 0 and false is returned for unknown symbols.
            availableBalance = 0;
            if (!TryGetBybitSymbol(symbol, out BybitSymbol bybitSymbol))
                return false;

            bool checkBuffer = false;
            BybitAccountType accountType;
            // Spot reads the SPOT wallet for Regular key accounts and UNIFIED otherwise.
            // Derivatives read INVERSE for Regular accounts or inverse symbols, and UNIFIED
            // otherwise.
            if (bybitSymbol.Type == BybitSymbolType.Spot)
            {
                accountType = apiKeyInformation.AccountType == BybitApiKeyAccountType.Regular
                    ? BybitAccountType.SPOT
                    : BybitAccountType.UNIFIED;
            }
            else
            {
                accountType = apiKeyInformation.AccountType == BybitApiKeyAccountType.Regular || bybitSymbol.IsInverse
                    ? BybitAccountType.INVERSE
                    : BybitAccountType.UNIFIED;

                // Because && binds tighter than ||, the combined buffer applies to one asset id on
                // any account type and to the other id only on UNIFIED.
                checkBuffer = accountType == BybitAccountType.UNIFIED && asset.Id == a.k.낒냝() || asset.Id == a.k.낒넃();
            }

            if (checkBuffer)
            {
                double liquidityBufferStablecoin = 0;
                double liquidityBufferVirtual = 0;
                if (walletBalances.TryGet(accountType, a.k.낒냝(), out BybitWalletCoinBalance balanceStablecoin))
                    liquidityBufferStablecoin = balanceStablecoin.Available;

                if (walletBalances.TryGet(accountType, a.k.낒넃(), out BybitWalletCoinBalance balanceVirtual))
                    liquidityBufferVirtual = balanceVirtual.Available;

                // The buffer adds the available amounts of the two fixed coins. For example, 100
                // and 40 give 140, and a coin not cached counts as 0.
                availableBalance = liquidityBufferStablecoin + liquidityBufferVirtual;
            }
            else if (walletBalances.TryGet(accountType, asset.Id, out BybitWalletCoinBalance balance))
            {
                availableBalance = balance.Available;
            }
            else
            {
                // Returns false when the asset has no cached coin under the chosen account type.
                return false;
            }

            return true;
        }

        /// <summary>
        /// Attempts to obtain a BybitSymbol object for the terminal symbol.
        /// </summary>
        public bool TryGetBybitSymbol(TradingPlatform.BusinessLayer.Symbol symbol, out BybitSymbol bybitSymbol)
            => SymbolManager.TryGetSymbol(symbol.Id, out bybitSymbol);

        /// <summary>
        /// Forces update all account coin balances.
        /// </summary>
        private void UpdateWalletBalances(BybitAccountType accountType, CancellationToken token, out string message)
        {
            // Fetches one account type. On cancellation nothing is cached; otherwise each coin is
            // tagged with the account type and added to the cache.
            BybitWalletBalance[] balances = tradingClient.GetWalletBalance(accountType, token, out message);

            if (token.IsCancellationRequested)
                return;

            foreach (var walletBalance in balances)
            {
                if (walletBalance.Coins != null)
                {
                    foreach (var coin in walletBalance.Coins)
                    {
                        coin.Category = accountType;
                        walletBalances.Add(coin);
                    }
                }
            }
        }

        /// <summary>
        /// Indicates whether the specified future symbol can be traded.
        /// </summary>
        private bool IsAllowedFuture(BybitFutureSymbol symbol)
        {
            // With USDC futures allowed, every linear symbol qualifies. Otherwise every future
            // that is not a USDC contract qualifies, and Connect filters FutureSymbols this way
            // for linear positions.
            return AllowToTradeUSDCFutures
                ? symbol.IsLinear
                : !symbol.IsUSDCContract;
        }
    }
}
