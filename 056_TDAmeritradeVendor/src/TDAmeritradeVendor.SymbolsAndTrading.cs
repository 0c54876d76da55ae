/*
 * Connects the platform's symbol, account and trading requests to REST calls made through
 * Authorization, and converts the replies into platform messages. Futures contracts, option series
 * and strikes are built from generated tickers or a fetched option chain; the static fill
 * overloads and getSymbolType turn that data into MessageSymbolInfo fields. Accounts, pending
 * orders and positions are read on request. Place, modify, cancel and close requests become
 * single-leg Market, Limit or Stop orders. The instruments dictionary gates PlaceOrder,
 * ModifyOrder and CalculatePnL, and drives the five-minute refresh loop; quotes supplies fallback
 * prices for PnL.
 */
namespace TDAmeritradeVendor
{
    using System;
    using System.Collections.Concurrent;
    using System.Collections.Generic;
    using System.Linq;
    using System.Threading;
    using System.Threading.Tasks;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Integration;
    using TradingPlatform.BusinessLayer.Utils;

    public sealed partial class TDAmeritradeVendor : Vendor
    {
        public override IList<MessageSymbolInfo> GetFutureContracts(GetFutureContractsRequestParameters requestParameters)
        {
            // The ticker sequence is lazy, so Authorization.GenerateMonthCodeFutureTicker runs
            // only as Parallel.ForEach enumerates it.
            var futureSymbolsMonthCode = GenerateTicker(requestParameters.Root, requestParameters.ExchangeId);
            var list = new List<MessageSymbolInfo>();
            // Tickers are looked up concurrently, so the order of the returned list is not fixed
            // and can differ between calls.
            Parallel.ForEach(futureSymbolsMonthCode, ticker =>
            {
                // A ticker that GetNonFixedSymbol cannot resolve returns null and is left out, so
                // the result holds only resolved contracts.
                var symbolInfo = this.GetNonFixedSymbol(new GetSymbolRequestParameters { SymbolId = ticker });
                if (symbolInfo != null)
                    lock (list)
                        list.Add(symbolInfo);
            });
            return list;
        }

        public override IList<MessageOptionSerie> GetOptionSeries(GetOptionSeriesRequestParameters requestParameters)
        {
            var list = new List<MessageOptionSerie>();
            // Here the username is passed as the accessToken argument, and no expiration date is
            // given; GetStrikes passes one.
            var optionChain = Authorization.GetOptionChain(requestParameters.UnderlierId, accessToken: this.username);
            // A missing chain, or one whose status is not the loaded status, yields an empty list
            // rather than an error.
            if (optionChain == null)
                return list;
            if (optionChain.status != Constants.LoadedStatus)
                return list;
            // Keys from the call and put maps are merged, so an expiration that appears only on
            // the put side still produces a series.
            var dates = optionChain.callExpDateMap.Keys.Union(optionChain.putExpDateMap.Keys).Distinct().ToArray();
            foreach (var date in dates)
            {
                // Only the text before the first colon is parsed as the date. A key with no colon,
                // or whose first part does not parse, is skipped.
                var tokens = date.Split(':');
                if (tokens.Length >= 2 && DateTime.TryParse(tokens[0], out var expirationDate))
                    list.Add(new MessageOptionSerie { Id = $"{requestParameters.UnderlierId}_{expirationDate}", ExpirationDate = expirationDate, UnderlierId = optionChain.symbol });
            }
            return list;
        }

        public override IList<MessageSymbolInfo> GetStrikes(GetStrikesRequestParameters requestParameters)
        {
            var list = new List<MessageSymbolInfo>();
            // The requested expiration date is passed to the chain request, so the maps are
            // expected to hold only strikes for that series.
            var optionChain = Authorization.GetOptionChain(requestParameters.UnderlierId, this.username, requestParameters.ExpirationDate);
            if (optionChain == null)
                return list;
            if (optionChain.status != Constants.LoadedStatus)
                return list;
            // Each map value is a dictionary of collections, so it takes two SelectMany steps to
            // flatten call and put entries into one array of StrikeInfo.
            var strikeInfos = optionChain.callExpDateMap.Values.Union(optionChain.putExpDateMap.Values).SelectMany(x => x.Values).SelectMany(x => x).ToArray();
            foreach (var strikeInfo in strikeInfos)
            {
                // The strike's own symbol becomes both the MessageSymbolInfo id and, through fill,
                // its Name.
                var messageSymbol = new MessageSymbolInfo(strikeInfo.symbol);
                fill(messageSymbol, strikeInfo, optionChain);
                list.Add(messageSymbol);
            }
            return list;
        }

        /// <summary>
        /// each 5 minutes online static request to get updated values
        /// </summary>
        private void updateOnlineSymbolInfo(CancellationToken cancellationToken)
        {
            // The wait between passes is measured after a pass finishes, so passes start five
            // minutes plus the pass's own duration apart.
            var timeout = TimeSpan.FromMinutes(5);
            while (!cancellationToken.IsCancellationRequested)
            {
                try
                {
                    // Enumerates the live keys of instruments. An exception from any lookup or
                    // push ends the rest of that pass, and the loop moves on to the next wait.
                    foreach (var symbolName in this.instruments.Keys)
                        this.PushMessage(this.GetNonFixedSymbol(new GetSymbolRequestParameters { SymbolId = symbolName }));
                }
                catch (Exception ex)
                {
                    // The exception is logged and the loop goes on, so a single failed pass does
                    // not stop later refreshes.
                    Core.Instance.Loggers.Log(ex, nameof(this.updateOnlineSymbolInfo));
                }
                // The wait is outside the try. When the token is cancelled during the wait, Wait
                // throws OperationCanceledException and that ends the method.
                Task.Delay(timeout, cancellationToken).Wait(cancellationToken);
            }
        }

        /// <summary>
        /// Maps an instrument description onto a MessageSymbolInfo. Every instrument is marked as
        /// having derivatives present, and history of type Last.
        /// </summary>
        private static void fill(MessageSymbolInfo messageSymbol, RestApi.AmeritradeInstrument instrument)
        {
            messageSymbol.Name = instrument.symbol;
            messageSymbol.Description = instrument.description;
            messageSymbol.SymbolType = getSymbolType(instrument.assetType);
            messageSymbol.ExchangeId = instrument.exchange.CorrectExchange();
            messageSymbol.HistoryType = HistoryType.Last;
            messageSymbol.AvailableOptions = AvailableDerivatives.Present;

            // Only futures get Root and ExpirationDate; other symbol types keep them unset.
            if (messageSymbol.SymbolType == SymbolType.Futures)
            {
                // Only the symbol text before the first colon is used as the month-code ticker; a
                // symbol with no colon is used whole.
                var futureMonthCodeTicker = instrument.symbol.Split(':').First();
                var fi = FutureMonthCodeTicker.GetFutureInformation(futureMonthCodeTicker);
                // If the ticker cannot be decoded, the method returns early. Root and
                // ExpirationDate stay unset, but the fields assigned above remain.
                if (fi == null)
                    return;

                messageSymbol.Root = fi.Root;
                messageSymbol.ExpirationDate = fi.ExpirationDate;
            }
        }

        /// <summary>
        /// Maps one option-chain strike onto a MessageSymbolInfo, typing it as an option of the
        /// chain's underlying symbol.
        /// </summary>
        private static void fill(MessageSymbolInfo messageSymbol, RestApi.StrikeInfo strikeInfo, RestApi.OptionChain optionChain)
        {
            messageSymbol.Name = strikeInfo.symbol;
            messageSymbol.Description = strikeInfo.description;
            messageSymbol.ExchangeId = strikeInfo.exchangeName.CorrectExchange();
            messageSymbol.SymbolType = SymbolType.Options;
            messageSymbol.UnderlierId = optionChain.symbol;
            // Both timestamps arrive as Unix milliseconds and are stored as UTC DateTime values.
            messageSymbol.ExpirationDate = DateTimeOffset.FromUnixTimeMilliseconds(strikeInfo.expirationDate).UtcDateTime;
            messageSymbol.LastTradingDate = DateTimeOffset.FromUnixTimeMilliseconds(strikeInfo.lastTradingDay).UtcDateTime;
            messageSymbol.StrikePrice = strikeInfo.strikePrice;
            // Only an exact match with the put constant gives Put. Any other value, including
            // null, gives Call.
            messageSymbol.OptionType = strikeInfo.putCall == Constants.PutCallPut ? OptionType.Put : OptionType.Call;
        }

        /// <summary>
        /// Both the option and future-option asset types map to Options. Any unlisted string, and
        /// null, falls through to Unknown.
        /// </summary>
        private static SymbolType getSymbolType(string assetType)
        {
            return assetType switch
            {
                Constants.AssetTypeEquity => SymbolType.Equities,
                Constants.AssetTypeFuture => SymbolType.Futures,
                Constants.AssetTypeOption => SymbolType.Options,
                Constants.AssetTypeForexMonthcode => SymbolType.Forex,
                Constants.AssetTypeIndex => SymbolType.Indexes,
                Constants.AssetTypeExchangeTradedFund => SymbolType.ETF,
                Constants.AssetTypeFutureOption => SymbolType.Options,
                Constants.AssetTypeBond => SymbolType.Bonds,
                _ => SymbolType.Unknown,
            };
        }

        /// <summary>
        /// Each distinct reason is reported once: the first time it is logged and pushed as a
        /// refused deal ticket. Later calls with the same reason return silently for as long as
        /// skippedOrders keeps it.
        /// </summary>
        private void warnSkippingOrder(string reason)
        {
            if (this.skippedOrders.Contains(reason))
                return;
            this.skippedOrders.Add(reason);
            var errorMsg = Constants.SkippingOrderWarning + reason;
            Core.Instance.Loggers.Log(errorMsg, TradingPlatform.BusinessLayer.LoggingLevel.System);
            var updateMsg = MessageDealTicket.CreateRefuseDealTicket(errorMsg);
            this.PushMessage(updateMsg);
        }

        #region FutureMonthCodeTicker

        private static IEnumerable<string> GenerateTicker(string root, string exchangeName)
        {
            const int futureYears = 3;
            // Enumerable.Range(-1, 3) yields -1, 0 and 1. Each value goes to
            // Authorization.GenerateMonthCodeFutureTicker with the root and exchange, and all the
            // returned tickers are concatenated into one sequence.
            return Enumerable.Range(-1, futureYears).SelectMany(i => Authorization.GenerateMonthCodeFutureTicker(root, exchangeName, i));
        }
        #endregion

        #region Account

        public override IList<MessageAsset> GetAssets(CancellationToken token)
        {
            // A single asset is reported, named by the currency constant, with a minimum change of
            // 0.01.
            return new List<MessageAsset>
            {
                new()
                {
                    Id = Constants.Currency,
                    Name = Constants.Currency,
                    MinimumChange = 0.01
                }
            };
        }

        public override IList<MessageRule> GetRules(CancellationToken token)
        {
            // Of the four rules, only OTO is reported as enabled; OCO, margin and confirmation are
            // reported as disabled.
            return new List<MessageRule>
            {
                new()
                {
                    Name = Constants.OTO_Rule,
                    Value = true,
                },
                new()
                {
                    Name = Constants.OCO_Rule,
                    Value = false
                },
                new()
                {
                    Name = Constants.MarginRule,
                    Value = false,
                },
                new()
                {
                    Name = Constants.Confirmation_Rule,
                    Value = false
                }
            };
        }

        public override IList<MessageAccount> GetAccounts(CancellationToken token)
        {
            var list = new List<MessageAccount>();
            // Passing string.Empty as the second argument, where GetPositions passes "positions",
            // requests accounts without position data.
            foreach (var acc in Authorization.GetAccounts(this.username, string.Empty, token))
            {
                var account = new MessageAccount
                {
                    AccountId = acc.accountId,
                    AccountName = acc.accountId,
                    Balance = acc.currentBalances.cashBalance,
                    AssetId = Constants.Currency,
                    AccountAdditionalInfo = new List<AdditionalInfoItem>()
                };
                // Initial balances are added without a group name, while current and projected
                // balances are tagged with their own constants, so the three sets stay apart in
                // the additional info.
                account.AccountAdditionalInfo.AddRange(ToAdditionalInfoItems(acc.initialBalances));
                account.AccountAdditionalInfo.AddRange(ToAdditionalInfoItems(acc.currentBalances, Constants.CurrentAccountBalances));
                account.AccountAdditionalInfo.AddRange(ToAdditionalInfoItems(acc.projectedBalances, Constants.ProjectedAccountBalances));
                list.Add(account);
            }
            return list;
        }
        #endregion

        #region Orders and Positions
        public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token)
        {
            var list = new List<MessageOpenOrder>();
            // Every order the username can see is fetched; the status check below picks which ones
            // count as pending.
            var orders = Authorization.GetOrders(this.username, cancellationToken: token);
            foreach (var order in orders)
            {
                // Only the first leg is used for the symbol and the fill. An order with no legs is
                // skipped.
                var orderLeg = order.orderLegCollection.FirstOrDefault();
                if (orderLeg == null)
                    continue;
                var messageOpenOrder = new MessageOpenOrder(orderLeg.instrument.symbol);
                fill(messageOpenOrder, order, orderLeg);
                // Orders whose mapped status is Filled, Refused, Cancelled or Unknown are dropped.
                // Any other status is treated as open.
                if (messageOpenOrder.Status != OrderStatus.Filled && 
                    messageOpenOrder.Status != OrderStatus.Refused &&
                    messageOpenOrder.Status != OrderStatus.Cancelled &&
                    messageOpenOrder.Status != OrderStatus.Unknown)
                    list.Add(messageOpenOrder);
            }
            return list;
        }

        public override IList<MessageOpenPosition> GetPositions(CancellationToken token)
        {
            var list = new List<MessageOpenPosition>();
            // Asking for "positions" makes the accounts carry position data. An account without it
            // is skipped by the null check below.
            var accounts = Authorization.GetAccounts(this.username, "positions", token);
            foreach (var account in accounts)
            {
                if (account.positions == null)
                    continue;

                foreach (var position in account.positions)
                {
                    // The net quantity is long minus short. For example, long 10 and short 3 gives
                    // 7, a Buy of 7; long 0 and short 5 gives -5, a Sell of 5. A net of zero is
                    // not reported.
                    var totalQuantity = position.longQuantity - position.shortQuantity;
                    if (totalQuantity == 0)
                        continue;
                    // The position id combines symbol and account, so the same symbol held in two
                    // accounts yields two distinct positions.
                    var positionId = position.instrument.symbol + Constants.PositionIdSeparator + account.accountId;
                    list.Add(new MessageOpenPosition(position.instrument.symbol)
                    {
                        PositionId = positionId,
                        AccountId = account.accountId,
                        Quantity = Math.Abs(totalQuantity),
                        OpenPrice = position.averagePrice,
                        Side = totalQuantity > 0 ? Side.Buy : Side.Sell
                    });
                    // Stores the signed net quantity under the position id, overwriting any
                    // earlier value. Positions that net to zero are skipped above and never
                    // written here.
                    this.openPositionsQuantityDictionary[positionId] = totalQuantity;
                }
            }
            return list;
        }

        public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
        {
            // Orders are accepted only for symbols already in instruments; any other symbol gets
            // an error result before any request is made.
            if (!this.instruments.TryGetValue(parameters.SymbolId, out var instrument))
                return TradingOperationResult.CreateError(parameters.RequestId, Constants.SymbolNotFoundError);

            // Market, Limit and Stop build the same single-leg, normal-session order. Limit adds
            // price from Price, and Stop adds stopPrice from TriggerPrice. Any other order type
            // gives null.
            var order = parameters.OrderTypeId switch
            {
                OrderType.Market => new RestApi.AmeritradeOrder
                {
                    orderType = Constants.OrderTypeMarket,
                    session = Constants.Session_NORMAL,
                    duration = Convert(parameters.TimeInForce),
                    orderStrategyType = Constants.OrderStrategyType_SINGLE,
                    orderLegCollection = new[]
                    {
                        new RestApi.Orderlegcollection
                        {
                            // The instruction depends on both the side and the instrument's asset
                            // type, so the same side can map to a different instruction for
                            // different asset classes.
                            instruction = Convert(parameters.Side, instrument.assetType),
                            quantity = parameters.Quantity,
                            instrument = new RestApi.AmeritradeInstrument
                            {
                                symbol = instrument.symbol,
                                assetType = Convert(instrument.assetType)
                            }
                        }
                    },
                },
                OrderType.Limit => new RestApi.AmeritradeOrder
                {
                    orderType = Constants.OrderTypeLimit,
                    session = Constants.Session_NORMAL,
                    price = parameters.Price,
                    duration = Convert(parameters.TimeInForce),
                    orderStrategyType = Constants.OrderStrategyType_SINGLE,
                    orderLegCollection = new[]
                    {
                        new RestApi.Orderlegcollection
                        {
                            instruction = Convert(parameters.Side, instrument.assetType),
                            quantity = parameters.Quantity,
                            instrument = new RestApi.AmeritradeInstrument
                            {
                                symbol = instrument.symbol,
                                assetType = Convert(instrument.assetType)
                            }
                        }
                    },
                },
                OrderType.Stop => new RestApi.AmeritradeOrder
                {
                    orderType = Constants.OrderTypeStop,
                    session = Constants.Session_NORMAL,
                    stopPrice = parameters.TriggerPrice,
                    duration = Convert(parameters.TimeInForce),
                    orderStrategyType = Constants.OrderStrategyType_SINGLE,
                    orderLegCollection = new[]
                    {
                        new RestApi.Orderlegcollection
                        {
                            instruction = Convert(parameters.Side, instrument.assetType),
                            quantity = parameters.Quantity,
                            instrument = new RestApi.AmeritradeInstrument
                            {
                                symbol = instrument.symbol,
                                assetType = Convert(instrument.assetType)
                            }
                        }
                    },
                },
                _ => null
            };
            if (order == null)
                return TradingOperationResult.CreateError(parameters.RequestId, Constants.UnsupportedOrderTypeError);
            try
            {
                // Success here means only that the request call returned without an exception. Any
                // exception becomes an error result carrying its message.
                Authorization.PlaceOrder(parameters.Account.Id, order, this.username, parameters.CancellationToken);
            }
            catch (Exception ex)
            {
                return TradingOperationResult.CreateError(parameters.RequestId, ex.Message);
            }
            return TradingOperationResult.CreateSuccess(parameters.RequestId);
        }

        public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters)
        {
            // Rebuilds the full order from the modify parameters, in the same way as PlaceOrder,
            // rather than changing single fields.
            if (!this.instruments.TryGetValue(parameters.SymbolId, out var instrument))
                return TradingOperationResult.CreateError(parameters.RequestId, Constants.SymbolNotFoundError);

            var order = parameters.OrderTypeId switch
            {
                OrderType.Market => new RestApi.AmeritradeOrder
                {
                    orderType = Constants.OrderTypeMarket,
                    session = Constants.Session_NORMAL,
                    duration = Convert(parameters.TimeInForce),
                    orderStrategyType = Constants.OrderStrategyType_SINGLE,
                    orderLegCollection = new[]
                    {
                        new RestApi.Orderlegcollection
                        {
                            instruction = Convert(parameters.Side, instrument.assetType),
                            quantity = parameters.Quantity,
                            instrument = new RestApi.AmeritradeInstrument
                            {
                                symbol = instrument.symbol,
                                assetType = Convert(instrument.assetType)
                            }
                        }
                    },
                },
                OrderType.Limit => new RestApi.AmeritradeOrder
                {
                    orderType = Constants.OrderTypeLimit,
                    session = Constants.Session_NORMAL,
                    price = parameters.Price,
                    duration = Convert(parameters.TimeInForce),
                    orderStrategyType = Constants.OrderStrategyType_SINGLE,
                    orderLegCollection = new[]
                    {
                        new RestApi.Orderlegcollection
                        {
                            instruction = Convert(parameters.Side, instrument.assetType),
                            quantity = parameters.Quantity,
                            instrument = new RestApi.AmeritradeInstrument
                            {
                                symbol = instrument.symbol,
                                assetType = Convert(instrument.assetType)
                            }
                        }
                    },
                },
                OrderType.Stop => new RestApi.AmeritradeOrder
                {
                    orderType = Constants.OrderTypeStop,
                    session = Constants.Session_NORMAL,
                    stopPrice = parameters.TriggerPrice,
                    duration = Convert(parameters.TimeInForce),
                    orderStrategyType = Constants.OrderStrategyType_SINGLE,
                    orderLegCollection = new[]
                    {
                        new RestApi.Orderlegcollection
                        {
                            instruction = Convert(parameters.Side, instrument.assetType),
                            quantity = parameters.Quantity,
                            instrument = new RestApi.AmeritradeInstrument
                            {
                                symbol = instrument.symbol,
                                assetType = Convert(instrument.assetType)
                            }
                        }
                    },
                },
                _ => null
            };
            if (order == null)
                return TradingOperationResult.CreateError(parameters.RequestId, Constants.UnsupportedOrderTypeError);

            try
            {
                // This overload also takes the existing order id, so the rebuilt order is sent
                // against that order instead of being created as a new one.
                Authorization.PlaceOrder(parameters.Account.Id, parameters.OrderId, order, this.username, parameters.CancellationToken);
            }
            catch (Exception ex)
            {
                return TradingOperationResult.CreateError(parameters.RequestId, ex.Message);
            }
            return TradingOperationResult.CreateSuccess(parameters.RequestId);
        }

        public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
        {
            try
            {
                // The account id is read from the order being cancelled, not from a separate
                // account parameter.
                Authorization.CancelOrder(parameters.Order.Account.Id, parameters.OrderId, this.username, parameters.CancellationToken);
            }
            catch (Exception ex)
            {
                return TradingOperationResult.CreateError(parameters.RequestId, ex.Message);
            }
            return TradingOperationResult.CreateSuccess(parameters.RequestId);
        }

        public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters)
        {
            // Closing sends an opposite-side market order for CloseQuantity with IOC time in
            // force, so any part that is not filled at once is not left resting.
            var order = new PlaceOrderRequestParameters
            {
                Account = parameters.Position.Account,
                Symbol = parameters.Position.Symbol,
                Quantity = parameters.CloseQuantity,
                OrderTypeId = OrderType.Market,
                Side = parameters.Position.Side == Side.Buy ? Side.Sell : Side.Buy,
                TimeInForce = TimeInForce.IOC
            };
            // The close goes through PlaceOrder, so it has the same symbol check, order building
            // and error handling.
            return this.PlaceOrder(order);
        }
        #endregion

        public override PnL CalculatePnL(PnLRequestParameters parameters)
        {
            // Symbols not in instruments fall back to the base calculation.
            if (!this.instruments.TryGetValue(parameters.Symbol.Id, out var instrument))
                return base.CalculatePnL(parameters);
            var closePrice = parameters.ClosePrice;
            // When no close price is given, a known quote supplies one: the bid for a long, the
            // ask for a short. Without a quote the price stays NaN, and so does the PnL.
            if (double.IsNaN(closePrice) && this.quotes.TryGetValue(parameters.Symbol.Name, out var quote))
                closePrice = parameters.Side == Side.Buy ? quote.Bid : quote.Ask;
            // The sign is +1 for Buy and -1 for Sell. For example, an open of 100, a close of 102
            // and a quantity of 3 gives 6 for a Buy and -6 for a Sell.
            var pnl = (parameters.Side == Side.Buy ? 1 : -1) * (closePrice - parameters.OpenPrice) * parameters.Quantity;
            var pnlResult = new PnL
            {
                GrossPnL = new PnLItem
                {
                    AssetID = instrument.assetType != Constants.AssetTypeForexMonthcode ? Constants.Currency : instrument.symbol.Split('/')[1],
                    Value = pnl
                }
            };
            return pnlResult;
        }
    }
}
