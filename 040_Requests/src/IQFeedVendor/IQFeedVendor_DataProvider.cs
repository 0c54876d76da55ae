/*
 * Answers the platform's symbol, search, futures and option chain queries. Each query follows the
 * same steps: create a ResponseWaiter with a new id and register it in responseWaiters before
 * submitting, so early replies are not lost. It then submits through parcer, waits with a timeout
 * and maps the collected rows. Symbol details and fundamental data are cached and shared between
 * calls. GetSymbolTypes has to run first, because the mapping code looks service type ids up in
 * symbolTypesByIds.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using IQFeedVendor.DerivativeInfoParcer;
using IQFeedVendor.IQFeedApi;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace IQFeedVendor
{
    public sealed partial class IQFeedVendor
    {
        /// <summary>
        /// Lets the platform request symbols one by one through GetNonFixedSymbol and
        /// SearchSymbols.
        /// </summary>
        public override bool AllowNonFixedList => true;

        public override IList<MessageExchange> GetExchanges(CancellationToken token)
        {
            var exchanges = new List<MessageExchange>();

            var waiter = new ResponseWaiter<List<ExchangeListMessage>>(Interlocked.Increment(ref requestCount)) { Response = new List<ExchangeListMessage>() };
            responseWaiters[waiter.RequestId] = waiter;

            parcer.Submit(new ExchangesRequestMessage { RequestId = waiter.RequestId });
            // When the wait fails through timeout or cancellation, the list built so far, still
            // empty, is returned.
            if (!waiter.WaitForResponse(TimeSpan.FromSeconds(30), token))
                return exchanges;

            if (waiter.Response == null)
                return exchanges;

            foreach (var exchange in waiter.Response)
                exchanges.Add(new MessageExchange { Id = exchange.ExchangeId.ToString(), ExchangeName = exchange.ExchangeName });

            return exchanges;
        }

        /// <summary>
        /// Builds the type maps used everywhere else: every type id to its name, and, for names
        /// ParseToWorkspaceSymbolType recognises, platform type to ids plus the set of used ids. If
        /// ids 1 and 5 both have names mapping to Equities, symbolTypesBySymbolType[Equities]
        /// becomes {1, 5}. The result lists each recognised platform type once.
        /// </summary>
        public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
        {
            var waiter = new ResponseWaiter<List<SymbolTypeMessage>>(Interlocked.Increment(ref requestCount)) { Response = new List<SymbolTypeMessage>() };
            responseWaiters[waiter.RequestId] = waiter;

            parcer.Submit(new SymboltypesMessageScreen { RequestId = waiter.RequestId });
            if (!waiter.WaitForResponse(TimeSpan.FromSeconds(30), token))
                return new MessageSymbolTypes();

            if (waiter.Response == null)
                return new MessageSymbolTypes();

            var typesSet = new HashSet<SymbolType>();

            foreach (var type in waiter.Response)
            {
                symbolTypesByIds[type.SymbolTypeId] = type.SymbolTypeName;
                var symbolType = ParseToWorkspaceSymbolType(type.SymbolTypeName);

                if (!symbolType.HasValue)
                    continue;

                usedSymbolTypes.Add(type.SymbolTypeId);
                typesSet.Add(symbolType.Value);

                // A repeated call adds to the existing sets rather than rebuilding them.
                if (!symbolTypesBySymbolType.TryGetValue(symbolType.Value, out var symbolTyperPerId))
                    symbolTypesBySymbolType[symbolType.Value] = symbolTyperPerId = new HashSet<int>();

                symbolTyperPerId.Add(type.SymbolTypeId);
            }

            return new MessageSymbolTypes { SymbolTypes = typesSet.ToList() };
        }

        /// <summary>
        /// Needs both the details and the fundamental data; if either cannot be obtained, the
        /// symbol is reported as unavailable with null.
        /// </summary>
        public override MessageSymbol GetNonFixedSymbol(GetSymbolRequestParameters requestParameters)
        {
            var symbolDetailsMessage = GetSymbolDetailsCached(requestParameters.SymbolId);

            if (symbolDetailsMessage == null)
                return null;

            var messageSymbol = new MessageSymbol(symbolDetailsMessage.Symbol);
            var fundamentalAndTable = GetFundamentalData(messageSymbol.Id);

            if (fundamentalAndTable == null)
                return null;

            MaptSymbol(messageSymbol, symbolDetailsMessage, fundamentalAndTable);

            return messageSymbol;
        }

        public override IList<MessageSymbolInfo> SearchSymbols(SearchSymbolsRequestParameters requestParameters)
        {
            // The requested platform types become the service type ids that map to them, with
            // duplicates removed. No requested types gives an empty list and so an empty filter
            // value.
            var symbolTypes = requestParameters.SymbolTypes?.SelectMany<SymbolType, int>(GetSymbolTypes).Distinct().ToList() ?? new List<int>();

            var symbolsList = new List<MessageSymbolInfo>();

            var waiter = new ResponseWaiter<List<SymbolDetailsMessage>>(Interlocked.Increment(ref requestCount)) { Response = new List<SymbolDetailsMessage>() };
            responseWaiters[waiter.RequestId] = waiter;

            // Searches by symbol text, filtered to those ids joined with ', '; for example, ids 1
            // and 5 give '1, 5'.
            parcer.Submit(new SearchFieldsMessage
            {
                RequestId = waiter.RequestId,
                FieldToSearch = "SYMBOL",
                SearchString = requestParameters.FilterName,
                FilterType = "SYMBOLTYPEID",
                FilterValue = string.Join(", ", symbolTypes.ConvertAll(type => type.ToString()).ToArray())
            });

            if (!waiter.WaitForResponse(TimeSpan.FromSeconds(30), requestParameters.CancellationToken))
                return symbolsList;

            if (waiter.Response == null)
                return symbolsList;

            foreach (var message in waiter.Response)
            {
                try
                {
                    // Every returned row is cached, including rows skipped below, so later detail
                    // lookups and option chains can find them.
                    symbolsDetailsCache[message.Symbol] = message;

                    // A type id not loaded by GetSymbolTypes throws here; the catch logs it and
                    // moves on to the next row.
                    var symbolType = ParseToWorkspaceSymbolType(symbolTypesByIds[message.SymbolType]);

                    if (!symbolType.HasValue)
                        continue;

                    var symbol = new MessageSymbolInfo(message.Symbol);

                    MaptSymbolInfo(symbol, message);

                    // Options are left out of search results; they are reached through option
                    // series and strikes.
                    if (symbol.SymbolType == SymbolType.Options)
                        continue;
                    
                    symbolsList.Add(symbol);
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }
            }

            return symbolsList;
        }

        // Returns list of MessageSymbolInfo based on root symbol.
        public override IList<MessageSymbolInfo> GetFutureContracts(GetFutureContractsRequestParameters requestParameters)
        {
            var symbolsList = new List<MessageSymbolInfo>();

            var waiter = new ResponseWaiter<List<string>>(Interlocked.Increment(ref requestCount)) { Response = new List<string>() };
            responseWaiters[waiter.RequestId] = waiter;

            var waiter2 = new ResponseWaiter<List<string>>(Interlocked.Increment(ref requestCount)) { Response = new List<string>() };
            responseWaiters[waiter2.RequestId] = waiter2;

            // Without a root, the underlier id prefixed with '@' is used, and with neither,
            // nothing is requested.
            var root = requestParameters.Root;

            if (string.IsNullOrEmpty(root))
            {
                if (string.IsNullOrEmpty(requestParameters.UnderlierId))
                    return symbolsList;

                root = "@" + requestParameters.UnderlierId;
            }

            // Standard and non-standard contract screens are sent together on separate waiters,
            // each covering ten years by the last digit of each year.
            parcer.Submit(new MarketSymbolsFeatureScreen
            {
                RequestId = waiter.RequestId,
                Symbol = root,
                MonthCodes = "All",
                Years = getYearsFilter(),
            });

            parcer.Submit(new NonStandardMarketSymbolsScreen
            {
                RequestId = waiter2.RequestId,
                Symbol = root,
                MonthCodes = "All",
                Years = getYearsFilter(),
            });

            // The waits run one after the other, up to 15 and then 10 seconds. A failed wait just
            // drops that screen's contracts.
            var waiterLock = waiter.WaitForResponse(TimeSpan.FromSeconds(15), requestParameters.CancellationToken);
            var waiter2Lock = waiter2.WaitForResponse(TimeSpan.FromSeconds(10), requestParameters.CancellationToken);

            var derivativesList = new List<string>();
            if (waiterLock && waiter.Response != null)
                derivativesList.AddRange(waiter.Response);

            if (waiter2Lock && waiter2.Response != null)
                derivativesList.AddRange(waiter2.Response);

            if (!derivativesList.Any())
                return symbolsList;

            // The requested Root with '0' appended is looked up together with the listed
            // contracts.
            derivativesList.Add(requestParameters.Root + "0");

            int symbolsWithoutDateCount = 0;
            foreach (var symbol in derivativesList)
            {
                // Each candidate costs a details lookup, from cache or by a search of up to five
                // seconds, and those not found are left out.
                var symbolDetailsMessage = GetSymbolDetailsCached(symbol);

                if (symbolDetailsMessage != null)
                {
                    var symbolInfo = new MessageSymbolInfo(symbolDetailsMessage.Symbol);
                    MaptSymbolInfo(symbolInfo, symbolDetailsMessage);

                    symbolsList.Add(symbolInfo);

                    // Expiration dates come from fundamental data, which can wait 30 seconds per
                    // contract, so lookups stop after three misses in a row, and a hit resets the
                    // count. The sequence hit, miss, miss, hit, miss, miss, miss leaves every
                    // later contract without a looked-up date.
                    if (symbolsWithoutDateCount < 3)
                    {
                        var fundamentalAndTableMessage = GetFundamentalData(symbolInfo.Id);
                        if (fundamentalAndTableMessage?.ExpirationDate != null)
                        {
                            symbolInfo.ExpirationDate = fundamentalAndTableMessage.ExpirationDate.Value;
                            symbolsWithoutDateCount = 0;
                        }
                        else
                        {
                            symbolsWithoutDateCount++;
                        }
                    }
                }
            }

            return symbolsList;
        }

        // Loads and returns a list of available option expirations for the given underlier.
        public override IList<MessageOptionSerie> GetOptionSeries(GetOptionSeriesRequestParameters requestParameters)
        {
            var optionSeries = new List<MessageOptionSerie>();

            if (string.IsNullOrEmpty(requestParameters.UnderlierId))
                return optionSeries;

            // The underlier has to be in the details cache already, so a search or detail lookup
            // for it must have happened earlier.
            if (!symbolsDetailsCache.TryGetValue(requestParameters.UnderlierId, out var symbol))
                return optionSeries;

            if (symbol == null)
                return optionSeries;

            var symbolType = ParseToWorkspaceSymbolType(symbolTypesByIds[symbol.SymbolType]);

            if (!symbolType.HasValue)
                return optionSeries;

            BaseQuery screen;
            Func<string, OptionInformation> func;

            // Future underliers request the futures option chain for their root, and each
            // contract's expiration comes from the underlier's fundamental data through the
            // instance GetOptionalInfo. Other underliers request the near-month chain, including
            // non-standard options, and parse the expiration from the contract symbol alone.
            if (symbolType.Value == SymbolType.Futures)
            {
                var underlierId = requestParameters.UnderlierId.GetFutureInfo().ShortName.GetFutureRoot();
                screen = new FutureOptionsChainScreen
                {
                    Symbol = underlierId,
                    MonthCodes = "All",
                    Years = getYearsFilter(),
                };
                func = GetOptionalInfo;
            }
            else
            {
                screen = new OptionsChainNearMonthScreen
                {
                    Symbol = requestParameters.UnderlierId,
                    MonthCodes = "All",
                    Years = getYearsFilter(),
                    IncludeNonStandardOptions = "Y",
                };
                func = contract => contract.GetOptionalInfo();
            }

            var waiter = new ResponseWaiter<List<OptionChainMessage>>(Interlocked.Increment(ref requestCount)) { Response = new List<OptionChainMessage>() };
            responseWaiters[waiter.RequestId] = waiter;

            screen.RequestId = waiter.RequestId;
            parcer.Submit(screen);

            if (!waiter.WaitForResponse(TimeSpan.FromSeconds(30), requestParameters.CancellationToken))
                return optionSeries;

            if (waiter.Response == null)
                return optionSeries;

            var preferableUnderlierId = requestParameters.UnderlierId;
            // For indexes the requested id is compared with '/', '.' and '^' removed; for example,
            // 'A.B^' becomes 'AB'.
            if (symbolType == SymbolType.Indexes)
                preferableUnderlierId = preferableUnderlierId.Replace("/", string.Empty).Replace(".", string.Empty).Replace("^", string.Empty);

            // Series ids seen during this call, used to tell a series' first contract from later
            // ones.
            var hashSet = new HashSet<string>();

            foreach (var chain in waiter.Response)
            {
                var contracts = new List<string>();
                contracts.AddRange(chain.Calls);
                contracts.AddRange(chain.Puts);

                foreach (var contract in contracts)
                {
                    var optionalInfo = func(contract);

                    if (optionalInfo == null)
                        continue;

                    // The series id joins the underlier name and the expiration's text with '_'.
                    // GetStrikes receives it back as SerieId and uses it as the cache key.
                    var serieId = $"{optionalInfo.UnderlierName}_{optionalInfo.ExpirationDate}";

                    // A series seen for the first time in this call always gets a fresh list that
                    // replaces any cached one, and later contracts of the same series reuse it.
                    if (!hashSet.Contains(serieId) || !optionSeriesCache.TryGetValue(serieId, out var list))
                    {
                        list = new List<OptionInformation>();
                        optionSeriesCache[serieId] = list;
                    }

                    if (!hashSet.Contains(serieId))
                    {
                        hashSet.Add(serieId);

                        // Every series is cached, but only those whose underlier matches the
                        // requested id are returned.
                        if (optionalInfo.UnderlierName == preferableUnderlierId)
                        {
                            optionSeries.Add(new MessageOptionSerie
                            {
                                Id = serieId,
                                UnderlierId = requestParameters.UnderlierId,
                                ExpirationDate = optionalInfo.ExpirationDate
                            });
                        }
                    }

                    // The cached series list is rebuilt on its first contract in each call, so
                    // requesting the same chain again replaces its strikes.
                    list.Add(optionalInfo);
                }
            }

            return optionSeries;
        }

        // Return all available strikes for a given option serie.
        public override IList<MessageSymbolInfo> GetStrikes(GetStrikesRequestParameters requestParameters)
        {
            var optionSeries = GetMessageSymbolInfos(requestParameters);

            return optionSeries;
        }

        /// <summary>
        /// Reads the contracts GetOptionSeries cached for the series, and an unknown series gives
        /// an empty list. Each contract becomes an options symbol under the requested underlier. It
        /// gets the request's expiration and the underlier's cached exchange id, or '0' when the
        /// underlier is not cached.
        /// </summary>
        private List<MessageSymbolInfo> GetMessageSymbolInfos(GetStrikesRequestParameters strikesRequestParameters)
        {
            var messageSymbolInfos = new List<MessageSymbolInfo>();

            if (string.IsNullOrEmpty(strikesRequestParameters.SerieId))
                return messageSymbolInfos;

            if (string.IsNullOrEmpty(strikesRequestParameters.UnderlierId))
                return messageSymbolInfos;

            if (!optionSeriesCache.TryGetValue(strikesRequestParameters.SerieId, out var optionInfos))
                return messageSymbolInfos;

            var exchangeId = 0;

            if (symbolsDetailsCache.TryGetValue(strikesRequestParameters.UnderlierId, out var detailsMessage))
                exchangeId = detailsMessage.Exchange;

            foreach (var option in optionInfos)
            {
                var messageSymbolInfo = new MessageSymbol(option.FullName)
                {
                    Name = option.FullName,
                    SymbolType = SymbolType.Options,
                    UnderlierId = strikesRequestParameters.UnderlierId,
                    OptionType = option.OptionType,
                    StrikePrice = option.StrikePrice,
                    ExpirationDate = strikesRequestParameters.ExpirationDate,
                    ExchangeId = exchangeId.ToString(),
                };

                messageSymbolInfos.Add(messageSymbolInfo);
            }

            return messageSymbolInfos;
        }

        /// <summary>
        /// Returns details for one exact symbol, from cache or by a search filtered to likely type
        /// ids with a five-second wait. Every row of the reply is cached, but only the exact match
        /// is returned. No match gives null, and so does a failed wait, which caches nothing.
        /// </summary>
        private SymbolDetailsMessage GetSymbolDetailsCached(string symbol, CancellationToken cancellationToken = default)
        {
            // reading cache
            if (symbolsDetailsCache.TryGetValue(symbol, out var symbolDetailsMessage))
                return symbolDetailsMessage;

            // updating cache
            var preferableSymbolTypes = new List<int>(usedSymbolTypes);

            // A symbol that parses as an option, or as a future option, is searched under one
            // fixed type id only. The future option check runs second and wins when both parse.
            if (symbol.GetOptionalInfo() != null) //Case for options.
            {
                preferableSymbolTypes = new List<int> { 2 };
            }

            if (symbol.GetFutureOptionInfo() != null) //Case for futures options.
            {
                preferableSymbolTypes = new List<int> { 9 };
            }

            var waiter = new ResponseWaiter<List<SymbolDetailsMessage>>(Interlocked.Increment(ref requestCount)) { Response = new List<SymbolDetailsMessage>() };
            responseWaiters[waiter.RequestId] = waiter;

            parcer.Submit(new SearchFieldsMessage
            {
                RequestId = waiter.RequestId,
                FieldToSearch = "SYMBOL",
                SearchString = symbol,
                FilterType = "SYMBOLTYPEID",
                FilterValue = string.Join(", ", preferableSymbolTypes.ConvertAll(type => type.ToString()).ToArray())
            });

            if (!waiter.WaitForResponse(TimeSpan.FromSeconds(5), cancellationToken))
                return null;

            if (waiter.Response == null)
                return null;

            foreach (var message in waiter.Response)
            {
                symbolsDetailsCache[message.Symbol] = message;

                if (message.Symbol == symbol)
                    symbolDetailsMessage = message;
            }

            return symbolDetailsMessage;
        }

        /// <summary>
        /// Cached data is returned without a request, including the null stored for not-found
        /// symbols. Otherwise the symbol is watched, and this thread polls every 10 ms, for up to
        /// 30 seconds, for OnMessage to store its fundamental data. The watch is removed
        /// afterwards, and on timeout the result is null with nothing cached.
        /// </summary>
        private SymbolInfoMessage GetFundamentalData(string symbol)
        {
            if (updatedFundamentalData.TryGetValue(symbol, out var symbolInfo))
                return symbolInfo;

            parcer.Submit(new UpdateSymbolMessage { Symbol = symbol });

            var waitTime = TimeSpan.FromSeconds(30);
            var sw = new Stopwatch();

            sw.Start();
            while (!updatedFundamentalData.TryGetValue(symbol, out symbolInfo))
            {
                if (sw.Elapsed >= waitTime)
                {
                    Core.Instance.Loggers.Log("Underlier info proceed timeout on " + symbol + " request. The time limit has been exceeded.", LoggingLevel.System);
                    break;
                }

                Thread.Sleep(10);
            }

            sw.Stop();

            // The unwatch is sent whether or not data arrived.
            parcer.Submit(new UnSubscribeMessage { Symbol = symbol });

            return symbolInfo;
        }
    }
}
