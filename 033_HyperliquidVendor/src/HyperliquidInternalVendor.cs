/*
 * Connects a HyperliquidAdapter to the trading platform's Vendor contract. Connection, ping and
 * metadata calls go to the adapter and its symbol provider, and the results are wrapped in
 * platform message types. History requests turn adapter candles into bars. Quote subscriptions are
 * routed by type to the matching adapter call. Incoming data arrives through the three private
 * OnMessage overloads, which are registered as handlers in OnConnected; they turn trades, best
 * prices and order books into Last, Quote and DOMQuote messages sent through PushMessage.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading;

using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer;
using HyperliquidVendor.API;
using 낣;

namespace HyperliquidVendor
{
    internal class HyperliquidInternalVendor : Vendor
    {
        #region Поля

        /// <summary>
        /// Every connection, symbol, history and subscription call goes through this one adapter.
        /// It is supplied by the constructor and never replaced.
        /// </summary>
        private readonly HyperliquidAdapter hyperliquidAdapter;

        #endregion

        #region Конструктор

        public HyperliquidInternalVendor(HyperliquidAdapter adapter)
        {
            hyperliquidAdapter = adapter;
        }

        #endregion Конструктор

        #region Методы

        #region Методы.Vendor

        /// <summary>
        /// Connects to the vendor.
        /// </summary>
        /// <param name="connectRequestParameters">Parameters of a connection.</param>
        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            // A cancelled token returns a cancelled result before any connection attempt is made.
            if (connectRequestParameters.CancellationToken.IsCancellationRequested)
            {
                return ConnectionResult.CreateCancelled(a.m.냘());
            }

            // The adapter receives the progress reporter and the token, and gives back an error
            // text when the connection fails.
            if (hyperliquidAdapter.Connect(connectRequestParameters.ConnectingProgress, connectRequestParameters.CancellationToken, out var errorMessage))
            {
                return ConnectionResult.CreateSuccess(a.m.냘());
            }
            else
            {
                // The adapter's error text is used when it is present; a null error text falls
                // back to a fixed message.
                return ConnectionResult.CreateFail(errorMessage ?? a.m.낵());
            }
        }

        /// <summary>
        /// Processes a successful connection to the vendor.
        /// </summary>
        public override void OnConnected(CancellationToken token)
        {
            // For each handler, the compiler picks the OnMessage overload whose signature matches
            // that handler constructor's delegate type.
            hyperliquidAdapter.AddMessageProcessor(new HyperliquidLastHandler(OnMessage));
            hyperliquidAdapter.AddMessageProcessor(new HyperliquidQuoteHandler(OnMessage));
            hyperliquidAdapter.AddMessageProcessor(new HyperliquidDomHandler(OnMessage));

            base.OnConnected(token);
        }

        /// <summary>
        /// Disconnects from the vendor.
        /// </summary>
        public override void Disconnect()
        {
            // The adapter is disconnected before the handlers are removed, and the base class runs
            // last.
            hyperliquidAdapter.Disconnect();
            hyperliquidAdapter.RemoveMessageProcessor(new HyperliquidLastHandler(OnMessage));
            hyperliquidAdapter.RemoveMessageProcessor(new HyperliquidQuoteHandler(OnMessage));
            hyperliquidAdapter.RemoveMessageProcessor(new HyperliquidDomHandler(OnMessage));

            base.Disconnect();
        }

        /// <summary>
        /// Checks the current status of a connection.
        /// </summary>
        public override PingResult Ping()
        {
            // State depends only on the adapter's IsConnected flag. PingTime is copied from the
            // adapter's Ping value.
            return new PingResult
            {
                State = hyperliquidAdapter.IsConnected ? PingEnum.Connected : PingEnum.Disconnected,
                PingTime = hyperliquidAdapter.Ping
            };
        }

        #endregion Методы.Vendor

        #region Методы.Vendor.Metadata

        /// <summary>
        /// Gets the list of symbols.
        /// </summary>
        public override IList<MessageSymbol> GetSymbols(CancellationToken token)
        {
            // Builds one MessageSymbol per symbol from the provider, in the provider's order.
            // Convert is virtual, so a subclass can change the mapping.
            var symbols = new List<MessageSymbol>();
            foreach (var symbol in hyperliquidAdapter.SymbolProvider.GetAllSymbols())
            {
                symbols.Add(Convert(symbol));
            }

            return symbols;
        }

        /// <summary>
        /// Gets the list of supported instrument types.
        /// </summary>
        public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
        {
            var symbolTypes = new MessageSymbolTypes();
            // Only crypto and swap instrument types are advertised.
            symbolTypes.SymbolTypes = new[]
            {
                SymbolType.Crypto, SymbolType.Swap
            };

            return symbolTypes;
        }

        /// <summary>
        /// Gets the list of assets.
        /// </summary>
        public override IList<MessageAsset> GetAssets(CancellationToken token)
        {
            var assets = new List<MessageAsset>();
            // Assets come from the same symbol provider, one MessageAsset per asset info.
            foreach (var assetInfo in hyperliquidAdapter.SymbolProvider.GetAllAssetInfo())
            {
                assets.Add(Convert(assetInfo));
            }

            return assets;
        }

        /// <summary>
        /// Gets the list of supported exchanges.
        /// </summary>
        public override IList<MessageExchange> GetExchanges(CancellationToken token)
        {
            // Only one exchange is reported. Its Id is the same call used for ExchangeId in
            // Convert, which ties every symbol to this exchange.
            return new List<MessageExchange>()
            {
                new MessageExchange()
                {
                    Id = a.m.났(),
                    ExchangeName = a.m.낙()
                }
            };
        }

        /// <summary>
        /// If True, the package works in limited mode. In this mode, instead of loading the symbol list into the terminal, instantaneous symbol search disappears from all user interfaces.
        /// </summary>
        public override bool AllowNonFixedList => false;

        /// <summary>
        /// Returns a list of symbols by a search request.
        /// </summary>
        public override IList<MessageSymbolInfo> SearchSymbols(SearchSymbolsRequestParameters requestParameters)
        {
            var symbolInfo = new List<MessageSymbolInfo>();
            // Uses the provider's filtered overload, passing the search text from the request.
            foreach (var symbol in hyperliquidAdapter.SymbolProvider.GetAllSymbols(requestParameters.FilterName))
            {
                // The cast requires Convert, including any override, to return an object
                // assignable to MessageSymbolInfo; otherwise it throws InvalidCastException.
                symbolInfo.Add((MessageSymbolInfo)Convert(symbol));
            }

            return symbolInfo;
        }

        #endregion Методы.Vendor.Metadata

        #region Методы.Vendor.HistoryData

        /// <summary>
        /// Gets the history metadata for different aggregations.
        /// </summary>
        public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
        {
            HistoryMetadata historyMetadata = new HistoryMetadata();

            // History is offered for a single aggregation, with the periods listed below and bars
            // built from Last prices only.
            historyMetadata.AllowedAggregations = new[] { a.m.낡() };
            historyMetadata.AllowedPeriodsHistoryAggregationTime = new[]
                {
                    Period.MIN1, Period.MIN3, Period.MIN5, Period.MIN15, Period.MIN30,
                    Period.HOUR1, Period.HOUR2, Period.HOUR4, Period.HOUR8, Period.HOUR12,
                    Period.DAY1, Period.WEEK1, Period.MONTH1
                };
            historyMetadata.AllowedHistoryTypesHistoryAggregationTime = new[] { HistoryType.Last };
            historyMetadata.DownloadingStep_Minute = TimeSpan.FromDays(3);
            historyMetadata.BuildUncompletedBars = true;

            return historyMetadata;
        }

        /// <summary>
        /// Gets the historical data.
        /// </summary>
        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
        {
            // An unknown symbol id returns an empty list rather than an error.
            if (!hyperliquidAdapter.SymbolProvider.TryGetSymbolFromId(requestParameters.SymbolId, out var symbol))
            {
                return new List<IHistoryItem>();
            }

            var l = new List<IHistoryItem>();

            // Only time-based aggregation is handled; any other aggregation returns the empty
            // list.
            if (requestParameters.Aggregation is not HistoryAggregationTime aggregation)
            {
                return l;
            }

            var fromTime = requestParameters.FromTime;
            var toTime = requestParameters.ToTime;

            // Candles are loaded by symbol name, not id, for the requested range and period. The
            // adapter fills error when the load fails.
            var candles = hyperliquidAdapter.LoadCandles(symbol.Name, fromTime, toTime, aggregation.Period, requestParameters.CancellationToken, out string error);
            // A non-empty error is pushed as a refuse deal ticket and no bars are returned, even
            // if some candles came back.
            if (!string.IsNullOrEmpty(error))
            {
                PushMessage(MessageDealTicket.CreateRefuseDealTicket(error));
                return new List<IHistoryItem>();
            }
            foreach(var candle in candles)
            {
                // The loop stops at the first candle earlier than FromTime, so that candle and
                // every candle after it in the sequence are left out.
                if (candle.Time < requestParameters.FromTime)
                    break;

                // Each candle becomes a bar whose left edge is the candle's time expressed in
                // ticks.
                l.Add(new HistoryItemBar
                {
                    Close = candle.Close,
                    Open = candle.Open,
                    High = candle.High,
                    Low = candle.Low,
                    TicksLeft = candle.Time.Ticks,
                    Volume = candle.Volume
                });
            }

            return l;
        }

        #endregion Методы.Vendor.HistoryData

        #region Методы.Vendor.Quote

        /// <summary>
        /// Sets a subscription to the symbol.
        /// </summary>
        public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            // Unknown symbol ids are ignored without any message.
            if (!hyperliquidAdapter.SymbolProvider.TryGetSymbolFromId(parameters.SymbolId, out var symbol))
            {
                return;
            }

            // Each of the three handled subscription types maps to one adapter call; any other
            // type does nothing.
            switch (parameters.SubscribeType)
            {
                case SubscribeQuoteType.Last:
                    hyperliquidAdapter.SubscribeLast(symbol);
                    break;
                case SubscribeQuoteType.Level1:
                    hyperliquidAdapter.SubscribeLevel1(symbol);
                    break;
                case SubscribeQuoteType.Level2:
                    hyperliquidAdapter.SubscribeOrderBook(symbol);
                    break;
            }
        }

        /// <summary>
        /// Cancels the subscription to the symbol.
        /// </summary>
        public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            if (!hyperliquidAdapter.SymbolProvider.TryGetSymbolFromId(parameters.SymbolId, out var symbol))
            {
                return;
            }

            // Mirrors SubscribeSymbol, with one unsubscribe call per type; other types are
            // ignored.
            switch (parameters.SubscribeType)
            {
                case SubscribeQuoteType.Last:
                    hyperliquidAdapter.UnsubscribeLast(symbol);
                    break;
                case SubscribeQuoteType.Level1:
                    hyperliquidAdapter.UnsubscribeLevel1(symbol);
                    break;
                case SubscribeQuoteType.Level2:
                    hyperliquidAdapter.UnsubscribeOrderBook(symbol);
                    break;
            }
        }

        /// <summary>
        /// Processed subscription about the lst price.
        /// </summary>
        /// <param name="id">User symbol id.</param>
        /// <param name="last">Last of the symbol.</param>
        private void OnMessage(string id, HyperliquidLastTrade last)
        {
            // Price, size, time, buyer and seller are passed through unchanged. Only a side equal
            // to the fixed value is flagged Buy; any other value, including null, is recorded as
            // Sell.
            var message = new Last(id, last.Price, last.Size, last.Time)
            {
                AggressorFlag = last.AbbreviatedSide == a.m.낲() ? AggressorFlag.Buy : AggressorFlag.Sell,
                Buyer = last.Buyer,
                Seller = last.Seller
            };
            PushMessage(message);
        }

        /// <summary>
        /// Processed subscription about the bid and ask prices.
        /// </summary>
        /// <param name="id">User symbol id.</param>
        /// <param name="bid">Bid of the symbol.</param>
        /// <param name="ask">Ask of the symbol.</param>
        /// <param name="timestamp">The event timestamp.</param>
        private void OnMessage(string id, HyperliquidPriceLevel bid, HyperliquidPriceLevel ask, DateTime timestamp)
        {
            // A missing side is sent as price 0 and size 0, so a quote with only one side is still
            // pushed.
            double bidPrice = 0;
            double bidSize = 0;
            double askPrice = 0;
            double askSize = 0;

            if (bid != null)
            {
                bidPrice = bid.Price;
                bidSize = bid.Size;
            }
            if (ask != null)
            {
                askPrice = ask.Price;
                askSize = ask.Size;
            }

            var quote = new Quote(id, askPrice, askSize, bidPrice, bidSize, timestamp);

            PushMessage(quote);
        }


        /// <summary>
        /// Processes the level2 quote message.
        /// </summary>
        /// <param name="symbolId">User symbol id.</param>
        /// <param name="message">Level2 quotes.</param>
        private void OnMessage(string symbolId, HyperliquidOrderBook message)
        {
            // Copies every level of the snapshot into one DOMQuote stamped with the book's time,
            // asks first and then bids. Zero-size levels are included; Convert marks them Closed.
            var domQuote = new DOMQuote(symbolId, message.Time);

            foreach (var ask in message.Asks)
            {
                domQuote.Asks.Add(Convert(QuotePriceType.Ask, symbolId, ask, message.Time));
            }

            foreach (var bid in message.Bids)
            {
                domQuote.Bids.Add(Convert(QuotePriceType.Bid, symbolId, bid, message.Time));
            }

            PushMessage(domQuote);
        }

        #endregion Методы.Vendor.Quote

        #region Convert

        /// <summary>
        /// Converts the symbol info to symbolInfo.
        /// </summary>
        /// <param name="symbolInfo">Symbol info for conversion.</param>
        /// <returns>Message symbol info.</returns>
        protected virtual MessageSymbol Convert(Internal.HyperliquidSymbolInfo symbolInfo)
        {
            // Name comes from TerminalName while the id stays the provider's Id. The description
            // joins the product and quoting assets with a fixed separator, and realtime change,
            // tick and volume calculation are all turned off.
            var messageSymbol = new MessageSymbol(symbolInfo.Id)
            {
                Name = symbolInfo.TerminalName,
                Description = $"{symbolInfo.ProductAsset}{a.m.낕()}{symbolInfo.QuottingAsset}",
                ProductAssetId = symbolInfo.ProductAsset,
                QuotingCurrencyAssetID = symbolInfo.QuottingAsset,
                HistoryType = HistoryType.Last,
                LotSize = 1.0D,
                VariableTickList = new List<VariableTick>()
                    {
                        new VariableTick(symbolInfo.TickSize, 1)
                    },
                ExchangeId = a.m.났(),
                SymbolType = HyperliquidConverter.ToSymbolType(symbolInfo.SymbolType),
                AllowCalculateRealtimeChange = false,
                AllowCalculateRealtimeTicks = false,
                AllowCalculateRealtimeVolume = false,
                AllowAbbreviatePriceByTickSize = true,
                DeltaCalculationType = DeltaCalculationType.NoDelta,
                SymbolAdditionalInfo = new List<AdditionalInfoItem>()
            };

            // Lot granularity comes from the symbol's size decimals. For example, SzDecimals 3
            // gives 10^-3 = 0.001, and SzDecimals 0 gives 1. The same step is used for MinLot,
            // LotStep and NotionalValueStep.
            var minStep = Math.Pow(10.0D, -symbolInfo.SzDecimals);

            messageSymbol.MinLot = minStep;
            messageSymbol.LotStep = minStep;
            // LotSize is set to 1 again, the same value as in the initializer.
            messageSymbol.LotSize = 1.0D;
            messageSymbol.NotionalValueStep = minStep;

            return messageSymbol;
        }

        /// <summary>
        /// Converts the asset info to messageAssetInfo.
        /// </summary>
        /// <param name="assetInfo">Symbol info for conversion.</param>
        /// <returns>Message symbol info.</returns>
        protected MessageAsset Convert(HyperliquidAssetInfo assetInfo)
        {
            // The asset id is the numeric AssetId as a string. MinimumChange is fixed at 1e-8 for
            // every asset.
            return new MessageAsset()
            {
                Id = assetInfo.AssetId.ToString(),
                Name = assetInfo.Name,
                MinimumChange = 0.00000001,
            };
        }

        /// <summary>
        /// Converts the Level2 current quote to Level2 quote.
        /// </summary>
        /// <param name="type">Side of the quote.</param>
        /// <param name="symbolId">User symbol id.</param>
        /// <param name="currentQuote">Current Level2 quote.</param>
        /// <param name="time">Time of the quote.</param>
        /// <returns>Level2 quote.</returns>
        private Level2Quote Convert(QuotePriceType type, string symbolId, HyperliquidPriceLevel currentQuote, DateTime time)
        {
            // The level id is the price followed by a side-specific suffix, so an ask and a bid at
            // the same price get different ids. StringBuilder.Append formats the double using the
            // current culture, so the decimal separator in the id follows that culture.
            StringBuilder s = new StringBuilder().Append(currentQuote.Price).Append(type == QuotePriceType.Ask ? a.m.낶() : a.m.낢());

            // A level with size 0 is marked Closed, which lets the order book remove that price.
            return new Level2Quote(type, symbolId, s.ToString(), currentQuote.Price, currentQuote.Size, time)
            {
                NumberOrders = currentQuote.OrdersCount,
                Closed = currentQuote.Size == 0,
            };
        }
        #endregion Convert

        #endregion Методы
    }
}
