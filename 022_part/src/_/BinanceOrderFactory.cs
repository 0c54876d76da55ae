/*
 * Converts Binance futures market and trading data into platform messages by overriding
 * conversions of the base vendor factory. Symbols are sorted into a SymbolType and a group from
 * their contract type, underlying type and quote asset. Symbol messages get leverage-bracket,
 * leverage and margin-type info items read from the shared vendorContext cache, and the editable
 * items carry the two callback properties. Order requests become query params: position closes,
 * position side or reduce-only by netting type, and trigger order types chosen against a cached
 * reference price. Incoming orders, executions and account trades are enriched, and
 * PositionIdByOrderId is filled when a close-position order is read and cleared when an order is
 * closed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using BinanceAPI.Models.MarketData;
using BinanceAPI.Models.Trading;
using BinanceAPI.QueryParams;
using BinanceVendor.Models;
using BinanceVendor.Misc;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

using Strings = a.co;

namespace 낗
{
    internal class BinanceOrderFactory : 낙.VendorFactory
    {
        /// <summary>
        /// Each callback is copied into an item's ValueChanged when that symbol message is built,
        /// so assign both before symbols are created; a later assignment does not reach items that
        /// already exist.
        /// </summary>
        public Action<SettingItem> OnLeverageChangedCallback { get => leverageChangedCallback; set => leverageChangedCallback = value; }
        private Action<SettingItem> leverageChangedCallback;
        public Action<SettingItem> OnMarginTypeChangedCallback { get => marginTypeChangedCallback; set => marginTypeChangedCallback = value; }
        private Action<SettingItem> marginTypeChangedCallback;
        public BinanceOrderFactory(낙.VendorContext settings) : base(settings) { }

        /// <summary>
        /// The checks run in a fixed order and the first match wins. A contract type without the
        /// Strings.냶낙() text is Futures. A false 낙.BinanceSymbolInfo.난 result gives Swap. Then the
        /// underlyingGroups list gives Commodities, two single underlying types give Equities or
        /// Indexes, and anything left is Swap.
        /// </summary>
        public override SymbolType 낿(BinanceSymbol symbol)
        {
            if (!symbol.ContractType.Contains(Strings.냶낙())) { return SymbolType.Futures; }
            if (!낙.BinanceSymbolInfo.난(symbol)) { return SymbolType.Swap; }
            if (Array.Exists(underlyingGroups, s => s.Item1 == symbol.UnderlyingType)) { return SymbolType.Commodities; }
            if (symbol.UnderlyingType == Strings.냶낗()) { return SymbolType.Equities; }
            if (symbol.UnderlyingType == Strings.냶냕()) { return SymbolType.Indexes; }
            return SymbolType.Swap;
        }

        public override MessageSymbolGroup 낒(BinanceSymbol symbol)
        {
            switch (낿(symbol))
            {
                case SymbolType.Commodities:
                    // The index is always found here, because Commodities is only returned by 낿
                    // when Array.Exists matched with the same predicate; the position in
                    // underlyingGroups becomes the group's SortIndex.
                    int i = Array.FindIndex(underlyingGroups, s => s.Item1 == symbol.UnderlyingType);
                    return new MessageSymbolGroup() { Id = symbol.UnderlyingType, GroupName = underlyingGroups[i].Item2, SortIndex = i };
                case SymbolType.Swap:
                    if (!낙.BinanceSymbolInfo.난(symbol))
                    {
                        // A quote asset missing from quoteAssetOrder sorts after the listed ones:
                        // the first listed asset gets 0, the second 1, and any other gets 2.
                        int j = Array.IndexOf(quoteAssetOrder, symbol.QuoteAsset);
                        return new MessageSymbolGroup() { Id = symbol.QuoteAsset, GroupName = symbol.QuoteAsset, SortIndex = j >= 0 ? j : quoteAssetOrder.Length };
                    }
                    // Futures, Equities, Indexes and swaps with a true 난 result fall through and
                    // get a null group.
                    break;
            }
            return null;
        }
        public override MessageSymbol 낭(BinanceSymbol symbol)
        {
            var msg = base.낭(symbol);
            bool isPerpetual = symbol.ContractType.Contains(Strings.냶낙());
            msg.Name = symbol.Name;
            // The base description gets a separator and one of two suffixes, picked by whether the
            // contract type contains the Strings.냶낙() text.
            msg.Description = msg.Description + Strings.냽() + (isPerpetual ? Strings.냶냞() : Strings.냶냀());

            if (낙.BinanceSymbolInfo.난(symbol))
            {
                msg.ExchangeId = Strings.냶냼();
            }

            // Only contracts without that text get a Root and an expiration date, converted from
            // DeliveryDate as Unix milliseconds.
            if (!isPerpetual)
            {
                msg.Root = symbol.Pair;
                msg.ExpirationDate = symbol.DeliveryDate.AsUnixMillisecondsToDateTime();
            }

            // This fallback value is shown when the cache holds no leverage or margin type for the
            // symbol; the connection type picks which text is used.
            string group = Strings.냶넄();
            if(this.vendorContext.ConnectionSettings.ConnectionType == Strings.냤())
            {
                group = Strings.냶냮();
            }

            // The bracket items appear only when the cache has both leverage info and a premium
            // index for the symbol, and the symbol's total position value falls inside one
            // bracket.
            if (this.TryGetLeverageBracket(symbol.Name, out var brebrielement))
            {
                // MaintMarginRatio is shown as text through the format string from Strings.낒낤();
                // Cum below is formatted in the asset returned by 넌.
                msg.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                {
                    Id = Strings.냶냴(),
                    NameKey = loc.key(Strings.냶냖()),
                    ToolTipKey = loc.key(Strings.냶냖()),
                    DataType = ComparingType.String,
                    Value = brebrielement.MaintMarginRatio.ToString(Strings.낒낤()),
                    GroupInfo = Strings.낒냛(),
                    SortIndex = 150,
                    Hidden = false
                });

                msg.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
                {
                    Id = Strings.냶냄(),
                    NameKey = loc.key(Strings.냶냋()),
                    ToolTipKey = loc.key(Strings.냶냋()),
                    DataType = ComparingType.BigNumber,
                    Value = brebrielement.Cum,
                    FormattingDescription = new AssetFormattingDescription(this.넌(symbol), brebrielement.Cum, allowFormatDefaultValue: true),
                    GroupInfo = Strings.낒냛(),
                    SortIndex = 151,
                    Hidden = false
                });

                // With a cached current leverage the item can be edited as an integer from 1 up to
                // the bracket's InitialLeverage, and edits go to OnLeverageChangedCallback.
                // Without it, a plain item shows the fallback group text instead.
                if (this.vendorContext.Cache.CurrentLeverage.TryGetValue(symbol.Name, out var lv))
                {
                    msg.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
                    {
                        Id = Strings.낭낳(),
                        NameKey = loc.@_(Strings.냶낟(), group: Strings.냶냆()),
                        ToolTipKey = loc.@_(Strings.냶낟(), group: Strings.냶냆()),
                        GroupInfo = Strings.낒냛(),
                        SortIndex = 200,
                        DataType = ComparingType.Integer,
                        Value = lv,
                        EditingInfo = new EditingInfo()
                        {
                            SettingItem = new SettingItemInteger(Strings.낭낳(), value: lv, culture: 0)
                            {
                                Minimum = 1,
                                Maximum = brebrielement.InitialLeverage,
                                Increment = 1,
                                Text = symbol.Name,
                                UseTradingNumeric = true,
                            },
                            ValueChanged = this.OnLeverageChangedCallback
                        }
                    });

                    // This read-only item shows the bracket's InitialLeverage, the same value used
                    // as the editor's Maximum.
                    msg.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
                    {
                        Id = Strings.냶나(),
                        NameKey = loc.@_(Strings.냶날(), group: Strings.냶냆()),
                        ToolTipKey = loc.@_(Strings.냶날(), group: Strings.냶냆()),
                        GroupInfo = Strings.낒냛(),
                        SortIndex = 205,
                        DataType = ComparingType.Integer,
                        Value = brebrielement.InitialLeverage,
                        FormattingDescription = new 낙.BinanceIntValueFormattingDescription(brebrielement.InitialLeverage),
                    });
                }
                else
                {
                    // This uses the same SortIndex 200 as the editable leverage item, so it takes
                    // that item's place in the list.
                    msg.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
                    {
                        Id = Strings.냶냭낤(),
                        NameKey = loc.@_(Strings.냶냭냞(), group: Strings.냶냆()),
                        ToolTipKey = loc.@_(Strings.냶냭냞(), group: Strings.냶냆()),
                        GroupInfo = Strings.낒냛(),
                        SortIndex = 200,
                        Value = group
                    });
                }
            }

            // Portfolio-margin connections get no margin-type item at all.
            if (!this.vendorContext.ConnectionSettings.IsPortfolioMargin)
            {
                // A cached margin type makes the item a two-option selector whose changes go to
                // OnMarginTypeChangedCallback; otherwise the fallback text is shown under the same
                // Id and SortIndex.
                if (this.vendorContext.Cache.CurrentMarginType.TryGetValue(symbol.Name, out var mg))
                {
                    msg.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
                    {
                        Id = Strings.낒냍(),
                        NameKey = loc.@_(Strings.낒냺(), group: Strings.냶냆()),
                        ToolTipKey = loc.@_(Strings.낒냺(), group: Strings.냶냆()),
                        GroupInfo = Strings.낒냛(),
                        SortIndex = 210,
                        DataType = ComparingType.String,
                        Value = mg,
                        EditingInfo = new EditingInfo()
                        {
                            SettingItem = new SettingItemSelector(Strings.낒냍(), mg, new List<string> { Strings.낒냉(), Strings.낒냨() })
                            {
                                // The symbol name goes in Text, the one field set here that tells
                                // the callback which symbol the edited SettingItem belongs to.
                                Text = symbol.Name
                            },
                            ValueChanged = this.OnMarginTypeChangedCallback
                        }
                    });
                }
                else
                {
                    msg.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
                    {
                        Id = Strings.낒냍(),
                        NameKey = loc.@_(Strings.낒냺(), group: Strings.냶냆()),
                        ToolTipKey = loc.@_(Strings.낒냺(), group: Strings.냶냆()),
                        GroupInfo = Strings.낒냛(),
                        SortIndex = 210,
                        DataType = ComparingType.String,
                        Value = group,
                    });
                }
            }

            return msg;
        }

        public override MessageAsset 낿(BinanceAsset asset)
        {
            var msg = base.낿(asset);
            // An asset whose name contains the Strings.낭넁() text gets a minimum change of 0.0001;
            // every other asset keeps the value set by the base conversion.
            if (asset.Name.Contains(Strings.낭넁())) { msg.MinimumChange = Math.Pow(10, -4); }
            return msg;
        }
        public override Last 낿(BinanceTrade trade)
        {
            var result = base.낿(trade);
            // Open interest is attached only when OpenInterestMode is non-zero and the cache has a
            // value for the trade's symbol; otherwise the base result is left as it was.
            if (this.vendorContext.Settings.OpenInterestMode != 0)
            {
                if (this.vendorContext.Cache.OpenInterest.TryGetValue(trade.Symbol, out var oi))
                {
                    result.OpenInterest = oi;
                }
            }
            return result;
        }

        public override DayBar 낿(BinanceTicker ticker, bool flag = false)
        {
            var q = base.낿(ticker, flag);
            // The previous close is worked out as last price minus price change, for example 105 −
            // 5 = 100. It is skipped when either value is null.
            if (ticker.LastPrice != null && ticker.PriceChange != null)
            {
                q.PreviousClose = (double)(ticker.LastPrice - ticker.PriceChange);
            }
            return q;
        }

        public override BinanceNewOrderQueryParams 낿(OrderRequestParameters parameters)
        {
            // A request tied to a position becomes a close order for that position. It throws when
            // the position is not cached or has no entry price.
            if (!string.IsNullOrEmpty(parameters.PositionId))
            {
                if (!this.vendorContext.Cache.Positions.TryGetValue(parameters.PositionId, out var bbp)) { throw new InvalidOperationException(Strings.냶남() + parameters.PositionId); }
                if (bbp.EntryPrice == null) { throw new InvalidOperationException(Strings.냶낺() + parameters.PositionId + Strings.냶낚()); }
                // The quantity is the position amount with its sign kept; a null amount becomes 0.
                decimal qty = (decimal)(bbp.Amount ?? 0);
                // The two stop order type ids close with type Strings.낭냎() at the trigger price;
                // any other type closes with Strings.낭납() at the request price.
                BinanceCloseOrderParameters x = parameters.OrderTypeId == Strings.낭너() || parameters.OrderTypeId == Strings.냅()
                    ? new BinanceCloseOrderParameters(parameters.SymbolId, parameters.Side, Strings.낭냎(), (decimal)parameters.TriggerPrice, qty)
                    : new BinanceCloseOrderParameters(parameters.SymbolId, parameters.Side, Strings.낭납(), (decimal)parameters.Price, qty);

                // This returns early, so the position side, reduce-only, working type and
                // time-in-force handling below never applies to position closes.
                return base.낿(x);
            }

            // Order type Strings.낞() is rebuilt with type Strings.낭납() at the request price and
            // quantity; 낿 for open orders maps Strings.낭납() back to Strings.낞() when orders come
            // back.
            var result = parameters.OrderTypeId == Strings.낞() ? base.낿(new BinanceCloseOrderParameters(parameters.SymbolId, parameters.Side, Strings.낭납(), (decimal)parameters.Price, (decimal)parameters.Quantity)) : base.낿(parameters);
            var isStopOrder = parameters.OrderTypeId == Strings.낭너() || parameters.OrderTypeId == Strings.냅();
            if (isStopOrder) { result.StopPrice = (decimal)parameters.TriggerPrice; }

            var orderType = 낙.OrderAdditionalParameters.낭(parameters.AdditionalParameters);
            // Reduce-only counts as true only when the key is present and its value is true.
            bool reduceOnly = parameters.AdditionalParameters.TryGetValue(Strings.낒낵(), out bool value) && value;

            // With MultiPosition netting, the position side follows the order side. Reducing flips
            // it, so a reducing buy targets the Strings.낭낦() side. This branch never sets
            // ReduceOnly; only the other netting path sets that flag.
            if (this.vendorContext.Cache.NettingType == NettingType.MultiPosition)
            {
                result.PositionSide = parameters.Side == Side.Buy ? Strings.낭낸() : Strings.낭낦();
                if(orderType == 낙.ReduceOnlyMode.낒냰낲 || reduceOnly)
                {
                    result.PositionSide = parameters.Side == Side.Buy ? Strings.낭낦() : Strings.낭낸();
                }
            }
            else
            {
                if (orderType == 낙.ReduceOnlyMode.낒냰낲 || reduceOnly)
                {
                    result.ReduceOnly = true;
                }
            }
            var workingType = 낙.OrderAdditionalParameters.넌(parameters.AdditionalParameters);
            // The three trigger order type ids need a reference price to choose the final order
            // type. The working type Strings.넍() uses the ticker's last price, taken from the
            // cache or else from TickerSource with the request's cancellation token; any other
            // working type uses the premium index mark price.
            if (parameters.OrderTypeId == Strings.냅() || parameters.OrderTypeId == Strings.낭너() || parameters.OrderTypeId == Strings.낭냭())
            {
                decimal markPrice = 0;
                bool isStop = parameters.OrderTypeId == Strings.낭너() || parameters.OrderTypeId == Strings.냅();

                if (workingType == Strings.넍())
                {
                    if(!this.vendorContext.Cache.Tickers.TryGetValue(parameters.Symbol.Id, out var bbdb))
                    {
                        if(this.vendorContext.Cache.TickerSource.TryGetData(out var bbtk, parameters.CancellationToken))
                        {
                            bbdb = bbtk.FirstOrDefault(s => s.Symbol == parameters.Symbol.Id);
                        }
                    }
                    if(bbdb != null)
                    {
                        markPrice = bbdb.LastPrice ?? 0;
                    }
                }
                else
                {
                    if(this.vendorContext.Cache.PremiumIndices.TryGetValue(parameters.Symbol.Id, out var bbbeiu))
                    {
                        markPrice = bbbeiu.MarkPrice;
                    }
                }
                // A missing ticker, a null last price or a missing premium index leaves the price
                // at zero, and the order is refused.
                if (markPrice == decimal.Zero) { throw new InvalidOperationException(Strings.낭날()); }

                // The order type depends on the side and on where the stop price sits against the
                // reference. For side Strings.낒낮() with stop 90 and reference 100, 90 < 100 picks
                // Strings.낭납() for a stop or Strings.낭냶() otherwise. The other side is mirrored,
                // and equal prices take the second pair.
                if (result.Side == Strings.낒낮())
                {
                    if (result.StopPrice < markPrice)
                    {
                        result.OrderType = isStop ? Strings.낭납() : Strings.낭냶();
                    }
                    else
                    {
                        result.OrderType = isStop ? Strings.낭냎() : Strings.낭냬();
                    }
                }
                else
                {
                    if (result.StopPrice > markPrice)
                    {
                        result.OrderType = isStop ? Strings.낭납() : Strings.낭냶();
                    }
                    else
                    {
                        result.OrderType = isStop ? Strings.낭냎() : Strings.낭냬();
                    }
                }

                result.WorkingType = workingType;
            }
            else if (parameters.OrderTypeId == Strings.낭낤())
            {
                // Order type id Strings.낭낤() sends type Strings.낭낷() with activation price and
                // callback rate read from the additional parameters; the open-order conversion
                // maps these back to TriggerPrice and a percent item.
                result.OrderType = Strings.낭낷();
                result.ActivationPrice = (decimal)낙.OrderAdditionalParameters.냎(parameters.AdditionalParameters);
                result.CallbackRate = (decimal)낙.OrderAdditionalParameters.낰(parameters.AdditionalParameters);
                result.WorkingType = workingType;
            }
            if(낙.OrderAdditionalParameters.낒(parameters.AdditionalParameters))
            {
                // When that additional-parameter flag is set, it overrides whatever time in force
                // the base conversion chose.
                result.TimeInForce = Strings.낭냴();
            }
            // A good-till date, in Unix milliseconds from the request's ExpirationTime, is sent
            // only for time in force Strings.낭낿().
            if(result.TimeInForce == Strings.낭낿())
            {
                result.GoodTillDate = parameters.ExpirationTime.ToUnixMilliseconds();
            }

            return result;
        }
        private protected override void 낿(MessageOpenOrder message, BinanceOrder order)
        {
            base.낿(message, order);
            if(order.OrderType == Strings.낭낷())
            {
                message.TriggerPrice = (double)order.ActivationPrice;
                message.AdditionalInfoItems.Add(new AdditionalInfoItem()
                {
                    Id = Strings.낒냦(),
                    NameKey = loc.key(Strings.낒낷()),
                    Value = (double)order.CallbackRate,
                    FormatingType = AdditionalInfoItemFormatingType.Percent
                });
            }
            // This mirrors the request side: time in force Strings.낭냴() shows up as a boolean
            // item.
            if(order.TimeInForce == Strings.낭냴())
            {
                message.AdditionalInfoItems.Add(new AdditionalInfoItem()
                {
                    Id = Strings.넅(),
                    NameKey = loc.key(Strings.넅()),
                    Value = true
                });
            }
            // The reduce-only state is always added, as value 2 with one mode or value 1 with the
            // other, and it is formatted by that mode.
            message.AdditionalInfoItems.Add(new AdditionalInfoItem()
            {
                Id = Strings.낒났(),
                Value = order.ReduceOnly ? 2 : 1,
                FormattingDescription = new 낙.BinanceMarginTypeFormattingDescription(order.ReduceOnly ? 낙.ReduceOnlyMode.낒냰낲 : 낙.ReduceOnlyMode.낒낰냵)
            });
            // The working type is shown only when present and the order type is neither
            // Strings.낭낰() nor Strings.낭넌().
            if(order.WorkingType != null && order.OrderType != Strings.낭낰() && order.OrderType != Strings.낭넌())
            {
                message.AdditionalInfoItems.Add(new AdditionalInfoItem()
                {
                    Id = Strings.낒냗(),
                    NameKey = loc.key(Strings.낒냿()),
                    Value = new SelectItem(loc.@_(order.WorkingType, group: Strings.냶냆()), order.WorkingType)
                });
            }
            // This undoes the request mapping: a Strings.낭납() order is shown as type Strings.낞(),
            // with StopPrice as its price and no trigger.
            if(order.OrderType == Strings.낭납())
            {
                message.Price = (double)order.StopPrice;
                message.TriggerPrice = double.NaN;
                message.OrderTypeId = Strings.낞();
            }

            // A close-position order is linked to a position id. An id already cached is reused.
            // Otherwise the key is built from symbol and position side, and it is cached only if
            // that position exists and 낙.낙넉.낒 accepts it. If neither holds, PositionId is null.
            if (order.ClosePosition)
            {
                if(!this.vendorContext.Cache.PositionIdByOrderId.TryGetValue(order.OrderId, out var bbq))
                {
                    var bbb = new BinancePositionKey(order.Symbol, order.PositionSide);
                    if(this.vendorContext.Cache.Positions.TryGetValue(bbb.ToId(), out var bbp) && 낙.낙넉.낒(bbp))
                    {
                        bbq = bbb.ToId();
                        this.vendorContext.Cache.PositionIdByOrderId.Add(order.OrderId, bbq);
                    }
                }
                message.PositionId = bbq;
            }

            this.낒(message, order);
        }
        public override MessageCloseOrder 낿(BinanceOrder order)
        {
            // The order's position link is dropped from the cache first, so a closed order does
            // not leave an entry in PositionIdByOrderId.
            this.vendorContext.Cache.PositionIdByOrderId.Remove(order.OrderId);
            return base.낿(order);
        }

        public override MessageTrade 낿(BinanceExecution execution)
        {
            var result = base.낿(execution);
            this.ApplyPnlAsset(result, execution.CommissionAsset);
            result.PositionImpactType = this.GetPositionImpactType(execution);
            return result;
        }
        private PositionImpactType GetPositionImpactType(BinanceExecution execution)
        {
            // A reduce-only or close-position fill always closes. Otherwise a fill in the
            // direction of the existing position opens: an amount of 3 matches side Strings.낒낮(),
            // and a negative amount matches Strings.낭냆(). An opposite fill, or no accepted
            // position, counts as Close.
            if(execution.ReduceOnly || execution.ClosePosition) { return PositionImpactType.Close; }
            if(this.vendorContext.Cache.Positions.TryGetValue(낿(execution.Symbol, execution.PositionSide), out var bbp) && 낙.낙넉.낒(bbp))
            {
                return ((bbp.Amount > 0 ? Strings.낒낮() : Strings.낭냆()) == execution.Side) ? PositionImpactType.Open : PositionImpactType.Close;
            }
            return PositionImpactType.Close;
        }
        public override MessageTrade 낿(BinanceAccountTrade accountTrade)
        {
            var result = base.낿(accountTrade);
            this.ApplyPnlAsset(result, accountTrade.CommissionAsset);
            return result;
        }

        /// <summary>
        /// The PnL asset is the same Strings.낒넍() for every commission asset; derived factories can
        /// override this.
        /// </summary>
        private protected virtual string 낿(string commissionAsset) => Strings.낒넍();

        /// <summary>
        /// Gets bracket for current position.
        /// </summary>
        private bool TryGetLeverageBracket(string symbolName, out BinanceLeverageBracket bracket)
        {
            // It returns false when leverage info or the premium index is missing, or when no
            // bracket contains the position value.
            bracket = null;
            if(!this.vendorContext.Cache.LeverageInfo.TryGetValue(symbolName, out var bbo)) { return false; }
            if(!this.vendorContext.Cache.PremiumIndices.TryGetValue(symbolName, out var bbpu)) { return false; }
            // The position value adds up |mark × amount| over the symbol's opened positions.
            // Amounts 2 and −1 at mark 100 give 300, which picks the bracket with From ≤ 300 < To.
            // With no positions the value is 0.
            var pos = (double)this.vendorContext.Cache.OpenedPositions.Where(p => p.Symbol == symbolName).Sum(p => this.낿(p, bbpu.MarkPrice));
            bracket = bbo.Brackets.FirstOrDefault(b => b.PositionValueFrom <= pos && b.PositionValueTo > pos);
            return bracket != null;
        }

        /// <summary>
        /// A null amount counts as zero; the absolute value makes short positions add value just
        /// like long ones.
        /// </summary>
        private protected virtual decimal 낿(BinancePosition position, decimal price) => position.Amount != null ? Math.Abs(price * (decimal)position.Amount.Value) : decimal.Zero;
        private protected virtual string 넌(BinanceSymbol symbol) => symbol.QuoteAsset;

        private void ApplyPnlAsset(MessageTrade trade, string commissionAsset)
        {
            // Gross PnL is tagged with the PnL asset. Net PnL is kept only when the commission was
            // paid in that same asset; otherwise it is set to null. If there is no gross PnL, net
            // PnL is left untouched.
            var bbd = this.낿(commissionAsset);
            if(trade.GrossPnl != null)
            {
                trade.GrossPnl.AssetID = bbd;
            }
            if(trade.NetPnl != null && trade.GrossPnl != null)
            {
                if(bbd == commissionAsset)
                {
                    trade.NetPnl.AssetID = bbd;
                }
                else
                {
                    trade.NetPnl = null;
                }
            }
        }
        /// <summary>
        /// The position id is built from symbol and position side; GetPositionImpactType uses it to
        /// find the cached position.
        /// </summary>
        internal static string 낿(string symbol, string positionSide) => new BinancePositionKey(symbol, positionSide).ToId();

        /// <summary>
        /// The sort order for quote-asset groups; the first entry is the same string that 낿 returns
        /// as the PnL asset.
        /// </summary>
        private static readonly string[] quoteAssetOrder = { Strings.낒넍(), Strings.낭낺() };
        /// <summary>
        /// Each pair holds an underlying type and its group name; the array index becomes the
        /// group's SortIndex.
        /// </summary>
        private static readonly (string, string)[] underlyingGroups = new[]
        {
            (Strings.냶냸(), Strings.냶낸()), (Strings.냶낦(), Strings.냶낽()), (Strings.냶냵(), Strings.냶냚()), (Strings.냶냇(), Strings.냶넁())
        };
    }
}
