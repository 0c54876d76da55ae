/*
 * Adapts exchange contract data to the trading platform's vendor model. Connect validates the
 * connection parameters and loads the contract list into lookup dictionaries keyed by symbol id,
 * adding an index entry for each contract that has an index symbol. Later calls read those
 * dictionaries to build assets and symbol descriptions and to route quote subscriptions by symbol
 * kind. After connecting, three websocket streams are subscribed with handlers that turn index
 * price, mark price and ticker messages into Last, Mark and DayBar messages pushed through the
 * base provider. Disconnect removes the same handlers, and editing a symbol's leverage setting
 * republishes its description.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using KuCoinVendor.Entity;
using KuCoinVendor.Models;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using KuCoinVendor.API;
using KuCoinVendor.Utility;

namespace KuCoinVendor
{
    /// <summary>
    /// Holds the symbol cache for one connection. Every symbol, asset and subscription call goes
    /// through the three dictionaries below, so none of them finds a symbol until Connect has
    /// filled them.
    /// </summary>
    internal class KuCoinSettings : KuCoinWebSocketProvider
    {
        /// <summary>
        /// Client that supplies the contract list and accepts all stream subscriptions. OnConnected
        /// and Disconnect check it for null before use.
        /// </summary>
        private readonly KuCoin kuCoin;

        /// <summary>
        /// Contracts keyed by SymbolId. Connect assigns by key, so a duplicate id in the fetched
        /// list keeps the last contract.
        /// </summary>
        protected readonly IDictionary<string, KuCoinSymbol> Symbols;
        /// <summary>
        /// Index entries built from contracts, keyed by the index entry's own SymbolId rather than
        /// the contract's.
        /// </summary>
        protected readonly IDictionary<string, KuCoinIndexSymbol> IndexSymbols;
        /// <summary>
        /// Mark entries keyed by SymbolId; TryGetSymbol searches this dictionary after the other
        /// two.
        /// </summary>
        protected readonly IDictionary<string, KuCoinMarkSymbol> MarkSymbols;

        public KuCoinSettings(KuCoin kuCoin) :
            base(kuCoin)
        {
            this.kuCoin = kuCoin;
            // The dictionaries start empty and Connect never clears them, so entries from an
            // earlier connect remain unless the same id is fetched again.
            this.Symbols = new Dictionary<string, KuCoinSymbol>();
            this.IndexSymbols = new Dictionary<string, KuCoinIndexSymbol>();
            this.MarkSymbols = new Dictionary<string, KuCoinMarkSymbol>();
        }

        /// <summary>
        /// Fails in two stages. Missing connection parameters return the client's error, or a
        /// generic message when that error is null. A non-empty error from the symbol fetch aborts
        /// before any dictionary is touched.
        /// </summary>
        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            var token = connectRequestParameters.CancellationToken;
            if (!kuCoin.IsConnectionParametersSet(token, out var error))
                return ConnectionResult.CreateFail(error ?? KuCoinStrings.ConnectionParameterNotSpecified());

            // Success is judged only by the out error being null or empty, not by the returned
            // list.
            var symbols = kuCoin.GetSymbols(token, out error);
            if (!string.IsNullOrEmpty(error))
                return ConnectionResult.CreateFail(error);

            foreach (var s in symbols)
            {
                this.Symbols[s.SymbolId] = s;
                // Only contracts that carry an IndexSymbol produce an index entry. For example,
                // with distinct ids, two contracts with index symbols and one without give three
                // Symbols entries and two IndexSymbols entries.
                if (s.IndexSymbol != null)
                {
                    var index = new KuCoinIndexSymbol(s);
                    this.IndexSymbols[index.SymbolId] = index;
                }
            }

            return ConnectionResult.CreateSuccess(KuCoinStrings.Connected());
        }

        /// <summary>
        /// Runs the base handling first, then subscribes three streams. Each stream is routed to
        /// the OnReceiveData overload that matches its message type. These parameters name no
        /// symbol.
        /// </summary>
        public override void OnConnected(CancellationToken token)
        {
            base.OnConnected(token);
            if (kuCoin != null)
            {
                this.kuCoin.Subscribe(new KuCoinTickerQuoteWebSocketParameters { Handler = this.OnReceiveData });
                this.kuCoin.Subscribe(new KuCoinIndexPriceQuoteWebSocketParameters { Handler = this.OnReceiveData });
                this.kuCoin.Subscribe(new KuCoinMarkPriceQuoteWebSocketParameters { Handler = this.OnReceiveData });
            }
        }

        /// <summary>
        /// Unsubscribes with new parameter objects that carry the same handlers as OnConnected.
        /// Steps run in the reverse order of OnConnected, so the base Disconnect comes last.
        /// </summary>
        public override void Disconnect()
        {
            if (kuCoin != null)
            {
                this.kuCoin.UnSubscribe(new KuCoinTickerQuoteWebSocketParameters { Handler = this.OnReceiveData });
                this.kuCoin.UnSubscribe(new KuCoinIndexPriceQuoteWebSocketParameters { Handler = this.OnReceiveData });
                this.kuCoin.UnSubscribe(new KuCoinMarkPriceQuoteWebSocketParameters { Handler = this.OnReceiveData });
            }

            base.Disconnect();
        }

        /// <summary>
        /// Lists the three types CreateSymbol assigns on its normal paths. Unknown, which
        /// CreateSymbol also assigns for other contract types, is not listed.
        /// </summary>
        public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
        {
            return new MessageSymbolTypes
            {
                SymbolTypes = new List<SymbolType> { SymbolType.Futures, SymbolType.Crypto, SymbolType.Indexes}
            };
        }

        public override IList<MessageAsset> GetAssets(CancellationToken token)
        {
            // Each contract contributes its base and quote currency, and Distinct drops repeats
            // with ordinal string equality. For example, two contracts quoted in the same currency
            // yield that currency once, while codes that differ only by case stay separate.
            return this.Symbols.Values.SelectMany(s => new []{s.BaseCurrency, s.QuoteCurrency}).Distinct().Select(this.CreateAsset).ToList();
        }

        public override IList<MessageSymbol> GetSymbols(CancellationToken token)
        {
            // Descriptions are built in a fixed order: contracts, then index entries, then mark
            // entries. The loop variable's type picks the matching CreateSymbol overload.
            var symbols = new List<MessageSymbol>();
            foreach (var s in this.Symbols.Values)
            {
                symbols.Add(this.CreateSymbol(s));
            }

            foreach (var s in this.IndexSymbols.Values)
            {
                symbols.Add(this.CreateSymbol(s));
            }

            foreach (var s in this.MarkSymbols.Values)
            {
                symbols.Add(this.CreateSymbol(s));
            }
            return symbols;
        }


        /// <summary>
        /// Unknown ids are ignored without error. Non-index symbols get ticker and level-1, depth,
        /// trades or mark streams. Index symbols are served only for Last, and only when they are
        /// KuCoinContractSymbol instances. Subscribe types not listed fall through with no action.
        /// </summary>
        public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            if (!TryGetSymbol(parameters.SymbolId, out var symbol))
                return;

            switch (parameters.SubscribeType)
            {
                case SubscribeQuoteType.Level1:
                    if (symbol.IsIndex == false)
                    {
                        // Level1 needs two client subscriptions. UnSubscribeSymbol removes both in
                        // the same order.
                        this.kuCoin.SubscribeLevel1(symbol);
                        this.kuCoin.SubscribeTicker(symbol);
                    }
                    break;
                case SubscribeQuoteType.Level2:
                    if (symbol.IsIndex == false)
                        this.kuCoin.SubscribeDepth(symbol);
                    break;
                case SubscribeQuoteType.Last:
                    if (symbol.IsIndex)
                    {
                        // The type test is needed because TryGetSymbol yields KuCoinBaseSymbol. An
                        // index symbol of any other type gets no subscription.
                        if (symbol is KuCoinContractSymbol index)
                        {
                            this.kuCoin.Subscribe(index);
                        }
                    }
                    else
                    {
                        this.kuCoin.SubscribeTrades(symbol);
                    }

                    break;
                case SubscribeQuoteType.Mark:
                {
                    // This call binds to the overload for the static type KuCoinBaseSymbol,
                    // whereas the Last case above passes a KuCoinContractSymbol. Index symbols get
                    // no mark subscription.
                    if (symbol.IsIndex == false)
                        this.kuCoin.Subscribe(symbol);
                    break;
                }
            }
        }

        /// <summary>
        /// Mirrors SubscribeSymbol case for case. Any routing change there must be repeated here,
        /// or the client keeps streams that are no longer wanted.
        /// </summary>
        public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            if (!TryGetSymbol(parameters.SymbolId, out var symbol))
                return;

            switch (parameters.SubscribeType)
            {
                case SubscribeQuoteType.Level1:
                    if (symbol.IsIndex == false)
                    {
                        this.kuCoin.UnSubscribeLevel1(symbol);
                        this.kuCoin.UnSubscribeTicker(symbol);
                    }
                    break;
                case SubscribeQuoteType.Level2:
                    if (symbol.IsIndex == false)
                        this.kuCoin.UnSubscribeDepth(symbol);
                    break;
                case SubscribeQuoteType.Last:
                    if (symbol.IsIndex)
                    {
                        if (symbol is KuCoinContractSymbol index)
                        {
                            this.kuCoin.UnSubscribe(index);
                        }
                    }
                    else
                    {
                        this.kuCoin.UnSubscribeTrades(symbol);
                    }
                    break;
                case SubscribeQuoteType.Mark:
                {
                    if (symbol.IsIndex == false)
                        this.kuCoin.UnSubscribe(symbol);
                    break;
                }
            }
        }

        private void OnReceiveData(KuCoinContractSymbol symbol, KuCoinIndexPriceQuoteMessage msg)
        {
            // Publishes the index price as a Last with zero size at the message time. IndexPrice
            // must be set; reading Value on a null nullable throws InvalidOperationException.
            this.PushMessage(new Last(symbol.SymbolId, msg.IndexPrice!.Value, 0.0, msg.Time));
        }

        private void OnReceiveData(KuCoinBaseSymbol symbol, KuCoinMarkPriceQuoteMessage msg)
        {
            // Publishes the mark price with the message time. MarkPrice must be set, for the same
            // reason as IndexPrice above.
            this.PushMessage(new Mark(symbol.SymbolId, msg.Time, msg.MarkPrice!.Value));
        }

        private void OnReceiveData(KuCoinBaseSymbol symbol, DateTime time, KuCoinTickerQuoteMessage msg)
        {
            // The DayBar carries only funding data. Each funding field is copied only when
            // present, so an absent value leaves the DayBar default.
            var bar = new DayBar(symbol.SymbolId, time);
            if (msg.FundingRate.HasValue)
                bar.FundingRate = msg.FundingRate.Value;
            if (msg.NextFundingTime.HasValue)
                bar.FundingTime = msg.NextFundingTime.Value;
            this.PushMessage(bar);
        }

        /// <summary>
        /// Builds the full description of a tradable contract. Multiplier, MaxOrderQty, LotSize and
        /// TickSize must all have values. LotSize feeds both MinLot and LotStep, so the smallest
        /// order equals one step.
        /// </summary>
        private MessageSymbol CreateSymbol(KuCoinSymbol symbol)
        {
            // The sign is dropped, so a multiplier of -0.001 gives a lot size and notional step of
            // 0.001.
            var tickCost = Math.Abs(symbol.Multiplier!.Value);

            var info = new MessageSymbol(symbol.SymbolId)
            {
                Name = symbol.Symbol,
                Description = symbol.BaseCurrency + KuCoinStrings.Slash() + symbol.QuoteCurrency,
                ProductAssetId = symbol.BaseCurrency,
                QuotingCurrencyAssetID = symbol.QuoteCurrency,
                ExchangeId = KuCoinStrings.Currency(),
                HistoryType = HistoryType.Last,
                LotSize = tickCost,
                NotionalValueStep = tickCost,
                MaxLot = symbol.MaxOrderQty!.Value,
                MinLot = symbol.LotSize!.Value,
                LotStep = symbol.LotSize!.Value,
                AllowCalculateRealtimeChange = false,
                AllowCalculateRealtimeTicks = false,
                AllowCalculateRealtimeVolume = false,
                AllowAbbreviatePriceByTickSize = true,
                VariableTickList = new List<VariableTick>
                {
                    new VariableTick(symbol.TickSize!.Value, 1)
                },
                SymbolAdditionalInfo = new List<AdditionalInfoItem>
                {
                    new AdditionalInfoItem
                    {
                        // The inverse and deleverage flags are always added as yes or no text. The
                        // other info items below are added only when their source value is
                        // non-null.
                        GroupInfo = KuCoinStrings.GeneralGroup(),
                        SortIndex = 10,
                        Id = KuCoinStrings.InverseId(),
                        NameKey = loc.key(KuCoinStrings.InverseName()),
                        ToolTipKey = loc.key(KuCoinStrings.InverseName()),
                        DataType = ComparingType.String,
                        Value = symbol.IsInverse ? KuCoinStrings.Yes() : KuCoinStrings.No(),
                        Hidden = false,
                    },
                    new AdditionalInfoItem
                    {
                        GroupInfo = KuCoinStrings.GeneralGroup(),
                        SortIndex = 10,
                        Id = KuCoinStrings.DeleverageId(),
                        NameKey = loc.key(KuCoinStrings.DeleverageName()),
                        ToolTipKey = loc.key(KuCoinStrings.DeleverageName()),
                        DataType = ComparingType.String,
                        Value = symbol.IsDeleverage ? KuCoinStrings.Yes() : KuCoinStrings.No(),
                        Hidden = false,
                    },
                }
            };

            if (symbol.Type != null)
                info.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                {
                    GroupInfo = KuCoinStrings.GeneralGroup(),
                    SortIndex = 10,
                    Id = KuCoinStrings.BaseCurrency(),
                    NameKey = loc.key(KuCoinStrings.BaseCurrencyName()),
                    ToolTipKey = loc.key(KuCoinStrings.BaseCurrencyName()),
                    DataType = ComparingType.String,
                    Value = symbol.Type,
                    Hidden = false,
                });
            if (symbol.InitialMargin != null)
                info.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                {
                    GroupInfo = KuCoinStrings.GeneralGroup(),
                    SortIndex = 10,
                    Id = KuCoinStrings.InitialMarginId(),
                    NameKey = loc.key(KuCoinStrings.InitialMarginName()),
                    ToolTipKey = loc.key(KuCoinStrings.InitialMarginName()),
                    DataType = ComparingType.doubleComparison,
                    Value = symbol.InitialMargin!.Value,
                    Hidden = false,
                });

            if (symbol.MaintainMargin != null)
                info.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                {
                    GroupInfo = KuCoinStrings.SettingGroup(),
                    SortIndex = 10,
                    Id = KuCoinStrings.MaintainMarginId(),
                    NameKey = loc.key(KuCoinStrings.MaintainMarginName()),
                    ToolTipKey = loc.key(KuCoinStrings.MaintainMarginName()),
                    DataType = ComparingType.doubleComparison,
                    Value = symbol.MaintainMargin!.Value,
                    Hidden = false,
                });

            if (symbol.InitialMargin != null)
                info.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                {
                    GroupInfo = KuCoinStrings.SettingGroup(),
                    SortIndex = 10,
                    Id = KuCoinStrings.InitialMarginId(),
                    NameKey = loc.key(KuCoinStrings.InitialMarginName()),
                    ToolTipKey = loc.key(KuCoinStrings.InitialMarginName()),
                    DataType = ComparingType.doubleComparison,
                    Value = symbol.InitialMargin!.Value,
                    Hidden = false,
                });

            if (symbol.MaxLeverage != null)
                info.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                {
                    GroupInfo = KuCoinStrings.SettingGroup(),
                    SortIndex = 10,
                    Id = KuCoinStrings.MaxLeverageId(),
                    NameKey = loc.key(KuCoinStrings.MaxLeverageName()),
                    ToolTipKey = loc.key(KuCoinStrings.MaxLeverageDesv()),
                    DataType = ComparingType.numberComparison,
                    Value = symbol.MaxLeverage!.Value,
                    Hidden = false,
                });
            // Fee rates are multiplied by 100 for display, so a rate of 0.0006 shows as 0.06;
            // fixed fees are shown unchanged.
            if (symbol.MakerFeeRate != null)
                info.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                {
                    GroupInfo = KuCoinStrings.FeesGroup(),
                    SortIndex = 10,
                    Id = KuCoinStrings.MakerFeeId(),
                    NameKey = loc.key(KuCoinStrings.MakerFeeName()),
                    ToolTipKey = loc.key(KuCoinStrings.MakerFeeName()),
                    DataType = ComparingType.doubleComparison,
                    Value = symbol.MakerFeeRate.Value * 100,
                    Hidden = false,
                });
            if (symbol.MakerFixFee != null)
                info.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                {
                    GroupInfo = KuCoinStrings.FeesGroup(),
                    SortIndex = 10,
                    Id = KuCoinStrings.MakerFixFeeId(),
                    NameKey = loc.key(KuCoinStrings.MakerFixFeeName()),
                    ToolTipKey = loc.key(KuCoinStrings.MakerFixFeeDesv()),
                    DataType = ComparingType.doubleComparison,
                    Value = symbol.MakerFixFee.Value,
                    Hidden = false,
                });
            if (symbol.TakerFeeRate != null)
                info.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                {
                    GroupInfo = KuCoinStrings.FeesGroup(),
                    SortIndex = 10,
                    Id = KuCoinStrings.TakerFeeId(),
                    NameKey = loc.key(KuCoinStrings.TakerFeeName()),
                    ToolTipKey = loc.key(KuCoinStrings.TakerFeeName()),
                    DataType = ComparingType.doubleComparison,
                    Value = symbol.TakerFeeRate.Value * 100,
                    Hidden = false,
                });
            if (symbol.TakerFixFee != null)
                info.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                {
                    GroupInfo = KuCoinStrings.FeesGroup(),
                    SortIndex = 10,
                    Id = KuCoinStrings.TakerFixFeeId(),
                    NameKey = loc.key(KuCoinStrings.TakerFixFeeName()),
                    ToolTipKey = loc.key(KuCoinStrings.TakerFixFeeName()),
                    DataType = ComparingType.doubleComparison,
                    Value = symbol.TakerFixFee.Value,
                    Hidden = false,
                });
            // Current leverage is the only editable item. It is an integer from 1 up to
            // MaxLeverage, or up to the current value when MaxLeverage is null, in steps of 1.
            // OnValueChanged looks up the setting's Text, here symbol.Name, in Symbols. An edit is
            // applied only when that name matches a SymbolId key.
            info.SymbolAdditionalInfo.Add(new AdditionalInfoItem
            {
                Id = KuCoinStrings.CurrentLeverageId(),
                NameKey = loc.@_(KuCoinStrings.Trading(), null, KuCoinStrings.CurrentLeverageName()),
                ToolTipKey = loc.@_(KuCoinStrings.Trading(), null, KuCoinStrings.CurrentLeverageName()),
                GroupInfo = KuCoinStrings.SettingGroup(),
                SortIndex = 200,
                DataType = ComparingType.numberComparison,
                Value = symbol.CurrentLeverage,
                EditingInfo = new EditingInfo
                {
                    ValueChanged = this.OnValueChanged,
                    SettingItem = new SettingItemInteger(KuCoinStrings.CurrentLeverageId(),
                        symbol.CurrentLeverage, 0)
                    {
                        Minimum = 1,
                        Maximum = symbol.MaxLeverage ?? symbol.CurrentLeverage,
                        Increment = 1,
                        Text = symbol.Name,
                        UseTradingNumeric = true,
                    }
                }
            });

            // The contract type picks the platform type. Invers contracts become futures with
            // expiry and root. Perpetual contracts become crypto, with the description rebuilt
            // using Separator instead of Slash. Any other type is Unknown.
            if (symbol.SymbolType == ContractType.Invers)
            {
                info.SymbolType = SymbolType.Futures;
                info.ExpirationDate = symbol.ExpireDate;
                info.Root = symbol.RootSymbol;
            }
            else if (symbol.SymbolType == ContractType.Perpetual)
            {
                info.SymbolType = SymbolType.Crypto;
                info.Description = symbol.BaseCurrency + KuCoinStrings.Separator() + symbol.QuoteCurrency;
            }
            else
            {
                info.SymbolType = SymbolType.Unknown;
            }

            return info;
        }

        /// <summary>
        /// Hooked to the leverage setting's ValueChanged. An unknown Text ends the call without
        /// action. A non-int value still republishes the unchanged description. Otherwise the new
        /// leverage is stored on the cached contract before CreateSymbol runs, so the pushed
        /// description shows it.
        /// </summary>
        private void OnValueChanged(SettingItem item)
        {
            if (!this.Symbols.TryGetValue(item.Text, out var symbol))
                return;

            if (item.Value is int leverage)
                symbol.CurrentLeverage = leverage;

            this.PushMessage(this.CreateSymbol(symbol));
        }


        private MessageSymbol CreateSymbol(KuCoinIndexSymbol symbol)
        {
            // The cast selects the shared KuCoinContractSymbol builder instead of recursing into
            // this overload. Only the Description is then replaced.
            var info = this.CreateSymbol((KuCoinContractSymbol) symbol);
            info.Description = KuCoinStrings.IndexName();
            return info;
        }

        private MessageSymbol CreateSymbol(KuCoinMarkSymbol symbol)
        {
            // Same pattern as the index overload, with the mark label as Description.
            var info = this.CreateSymbol((KuCoinContractSymbol) symbol);
            info.Description = KuCoinStrings.MarkName();
            return info;
        }

        /// <summary>
        /// Builds a minimal Indexes-type description for derived entries, with no lot, fee or
        /// leverage data. Assets and UnderlierId come from Underilier, which must be non-null, and
        /// TickSize must have a value.
        /// </summary>
        private MessageSymbol CreateSymbol(KuCoinContractSymbol symbol)
        {
            var info = new MessageSymbol(symbol.SymbolId)
            {
                SymbolType = SymbolType.Indexes,
                Name = symbol.Name,
                ExchangeId = KuCoinStrings.Currency(),
                HistoryType = HistoryType.Last,
                AllowCalculateRealtimeChange = false,
                AllowCalculateRealtimeTicks = false,
                AllowCalculateRealtimeVolume = false,
                AllowAbbreviatePriceByTickSize = true,
                ProductAssetId = symbol.Underilier.BaseCurrency,
                QuotingCurrencyAssetID = symbol.Underilier.QuoteCurrency,
                UnderlierId = symbol.Underilier.SymbolId,
                VariableTickList = new List<VariableTick>
                {
                    new VariableTick(symbol.TickSize!.Value, 1)
                },
            };

            return info;
        }

        protected MessageAsset CreateAsset(string s)
        {
            // Every asset gets the same minimum change of 10^-8, that is 0.00000001, whatever the
            // currency. The currency code serves as both Id and Name.
            return new MessageAsset { Id = s, Name = s, MinimumChange = Math.Pow(10, -8) };
        }

        public override bool ContainsSymbol(string symbolId)
        {
            // Checks the same three dictionaries as TryGetSymbol, so both agree on which ids are
            // known.
            return this.Symbols.ContainsKey(symbolId) || this.IndexSymbols.ContainsKey(symbolId) || this.MarkSymbols.ContainsKey(symbolId);
        }

        /// <summary>
        /// Searches contracts, then index entries, then mark entries, and the first match wins. For
        /// example, a contract and an index entry that share an id resolve to the contract.
        /// </summary>
        public override bool TryGetSymbol(string symbolId, out KuCoinBaseSymbol symbol)
        {
            // Setting the out value to null first means a false result always leaves it null.
            symbol = null;
            if (this.Symbols.TryGetValue(symbolId, out var contract))
            {
                symbol = contract;
                return true;
            }

            if (this.IndexSymbols.TryGetValue(symbolId, out var index))
            {
                symbol = index;
                return true;
            }

            if (this.MarkSymbols.TryGetValue(symbolId, out var mark))
            {
                symbol = mark;
                return true;
            }

            return false;
        }
    }
}
