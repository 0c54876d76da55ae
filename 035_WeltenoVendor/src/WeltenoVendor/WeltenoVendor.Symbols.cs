/*
 * Builds platform symbol, option-series and strike messages from the exchange's reference data,
 * and keeps every instrument it learns about in rSymbolsCache under a "symbol@exchange" id. Each
 * request to oEngine follows the same pattern: a ResponseWaiter gets a fresh id, is registered in
 * responcesCache, the request is sent, and the thread blocks for up to 15 seconds until the reply
 * arrives. Option series and strikes begin with an underlier already in the cache. For a generic
 * future, that underlier is first swapped for its current trading contract. FillMsgSymbol turns
 * one RefDataInfo and its price-increment table into a MessageSymbol with tick sizes, currency and
 * extra info fields.
 */
using System;
using System.Collections;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading;
using com.prideren.omne.com;
using com.prideren.omne.om;
using com.prideren.omne.shared;
using com.prideren.rapi;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;

namespace WeltenoVendor
{
    public sealed partial class WeltenoVendor : Vendor
    {
        /// <summary>
        /// Builds one series per distinct product code per expiration. An empty list is returned
        /// when the underlier is not cached or the first lookup fails.
        /// </summary>
        public override IList<MessageOptionSerie> GetOptionSeries(GetOptionSeriesRequestParameters requestParameters)
        {
            var result = new List<MessageOptionSerie>();
            if (!rSymbolsCache.TryGetValue(requestParameters.UnderlierId, out var rsymbol))
                return result;
            // Option chains hang off the current trading contract, not the generic future, so the
            // underlier is resolved before anything is asked of the engine.
            rsymbol = GetCurrentSymbolForFuture(rsymbol);
            var instrumentsInfo = GetInstrumentByUnderlying(rsymbol.Symbol, rsymbol.Exchange, string.Empty);
            if (instrumentsInfo == null)
                return result;
            // Fetched once per call and reused for every product to decide Binary versus Standard.
            // If it is null, every series is marked Standard.
            var binaryContracts = GetBinaryContractListInfo(rsymbol.Exchange, string.Empty);
            // DistinctBy removes repeated expiration strings, so each date is queried only once.
            foreach (var item in instrumentsInfo.Expirations.DistinctBy(x => x))
            {


                // Expirations that do not match R_DATE_FORMAT are skipped rather than failing the
                // whole list.
                if (!DateTime.TryParseExact(item, R_DATE_FORMAT, CultureInfo.InvariantCulture, DateTimeStyles.None, out var dt))
                    continue;
                var info = GetInstrumentByUnderlying(rsymbol.Symbol, rsymbol.Exchange, item);
                // A failed lookup for one expiration ends the loop and returns only the series
                // collected so far.
                if (info == null)
                    return result;
                var items = info.Instruments.GroupBy(x => x.ProductCode).Select(g => g.Key);

                // The id has the form product@exchange@expiration, which is the layout GetStrikes
                // splits on '@'.
                result.AddRange(items.Select(product => new MessageOptionSerie
                {
                    Id = $"{product}@{rsymbol.Exchange}@{item}",
                    Name = product,
                    ExchangeId = requestParameters.ExchangeId,
                    UnderlierId = requestParameters.UnderlierId,
                    ExpirationDate = dt,
                    SerieType = binaryContracts != null && binaryContracts.Products.Contains(product) ? OptionSerieType.Binary : OptionSerieType.Standard
                }));
            }
            return result;
        }

        /// <summary>
        /// Returns every instrument of the requested product and expiration as a symbol info, and
        /// caches each one so later lookups by id find it.
        /// </summary>
        public override IList<MessageSymbolInfo> GetStrikes(GetStrikesRequestParameters requestParameters)
        {
            var result = new List<MessageSymbolInfo>();

            if (!rSymbolsCache.TryGetValue(requestParameters.UnderlierId, out var rsymbol))
                return result;

            rsymbol = GetCurrentSymbolForFuture(rsymbol);

            //Id@exchange > product@exchange@date
            var sSplit = requestParameters.SerieId.Split('@');
            // An id with fewer than three '@' parts, such as one built outside GetOptionSeries,
            // yields an empty list. Only part 0, the product code, is used below; the expiration
            // comes from requestParameters.ExpirationDate.
            if (sSplit.Length < 3)
                return result;

            var instrumentsInfo = GetInstrumentByUnderlying(rsymbol.Symbol, rsymbol.Exchange, requestParameters.ExpirationDate.ToString(R_DATE_FORMAT));
            if (instrumentsInfo == null)
                return result;

            foreach (var instrument in instrumentsInfo.Instruments)
            {
                // The underlying query returns all products for that expiration, so instruments of
                // other products are filtered out here.
                if (sSplit[0] != instrument.ProductCode)
                    continue;

                var symbolInfo = new MessageSymbolInfo(GenerateSymbolId(instrument));
                FillSymbolInfo(symbolInfo, instrument);

                // Stores each strike under its symbol@exchange id, overwriting any earlier entry,
                // so orders and quotes can later resolve it from the cache.
                rSymbolsCache[symbolInfo.Id] = instrument;

                result.Add(symbolInfo);
            }

            return result;
        }

        /// <summary>
        /// Returns null for exchanges outside allowedExchanges, for timeouts, for an empty reply
        /// and for a non-zero RpCode. Only the RpCode case is logged.
        /// </summary>
        private RefDataInfo RequestRSymbol(string symbol, string exchange)
        {
            if (!allowedExchanges.Contains(exchange))
                return null;

            // In this mode no engine call is made: a RefDataInfo holding only symbol and exchange
            // is cached and returned.
            if (generateFakeSymbols)
            {
                var instrument = new RefDataInfo()
                {
                    Symbol = symbol,
                    Exchange = exchange
                };
                rSymbolsCache[GenerateSymbolId(instrument)] = instrument;
                return instrument;
            }

            var waiter = new ResponseWaiter<RefDataInfo>(Interlocked.Increment(ref this.requestId));
            // The waiter must be registered before the request is sent, so the response callback
            // can find it by RequestId even when the reply comes back at once.
            responcesCache[waiter.RequestId] = waiter;
            this.oEngine.getRefData(exchange, symbol, waiter.RequestId);
            var gotResp = waiter.WaitForResponse(TimeSpan.FromSeconds(15));
            // Removed whether or not a reply arrived, so timed-out waiters do not pile up in
            // responcesCache.
            this.responcesCache.TryRemove(waiter.RequestId, out var rm);

            if (!gotResp)
                return null;

            var respInstrument = waiter.Response;
            if (respInstrument == null)
                return null;

            if (respInstrument.RpCode != 0)
            {
                Core.Instance.Loggers.Log("Get symbol error: " + OMErrors.OMgetErrorDesc(respInstrument.RpCode), LoggingLevel.Error);
                return null;
            }

            rSymbolsCache[GenerateSymbolId(respInstrument)] = respInstrument;

            return respInstrument;
        }

        /// <summary>
        /// priceIncrIngo is dereferenced without a check, so the caller must pass a non-null table.
        /// </summary>
        private void FillMsgSymbol(MessageSymbol messageSymbol, RefDataInfo rSymbol, PriceIncrInfo priceIncrIngo)
        {
            FillSymbolInfo(messageSymbol, rSymbol);

            // Instruments that allow hedging are mapped to Hedging netting, and all others to
            // Combined.
            messageSymbol.NettingType = rSymbol.AllowHedging == Trilean.True ? NettingType.Hedging : NettingType.Combined;
            // Instruments without an option expiry date are quoted in nominal prices; those with
            // one are quoted as Percentage.
            messageSymbol.QuotingType = rSymbol.OptionExpiryDate == default ? SymbolQuotingType.Nominal : SymbolQuotingType.Percentage;

            // A single row gives one tick size for all prices. For example, PriceIncr 0.25 with
            // SinglePointValue 50 gives a tick cost of 12.5.
            if (priceIncrIngo.Rows.Count == 1)
            {
                var vt = priceIncrIngo.Rows.First();
                messageSymbol.VariableTickList = new List<VariableTick>
                {
                    new VariableTick(vt.PriceIncr, rSymbol.SinglePointValue * vt.PriceIncr)
                };
            }
            else
            {
                var vtList = new List<VariableTick>();
                foreach (var row in priceIncrIngo.Rows)
                {
                    // Defaults cover operators not listed below: such a row starts at negative
                    // infinity, inclusive.
                    var left = Double.NegativeInfinity;
                    bool includeLeft = true;
                    switch (row.FirstOperator)
                    {
                        case CmpOperator.None:
                        case CmpOperator.EqualTo:
                            left = Double.NegativeInfinity;
                            includeLeft = true;
                            break;
                        // Strictly greater-than excludes the border price itself. For example, ">
                        // 10" puts 10 in the previous band.
                        case CmpOperator.GreaterThan:
                            left = row.FirstPrice;
                            includeLeft = false;
                            break;
                        case CmpOperator.GreaterThanOrEqualTo:
                            left = row.FirstPrice;
                            includeLeft = true;
                            break;
                    }

                    var right = Double.PositiveInfinity;
                    switch (row.LastOperator)
                    {
                        case CmpOperator.None:
                            right = Double.PositiveInfinity;
                            break;
                        // Both less-than forms set the same right border. The right edge carries
                        // no inclusive flag, so the difference between them is not kept.
                        case CmpOperator.LessThan:
                        case CmpOperator.LessThanOrEqualTo:
                            right = row.LastPrice;
                            break;
                    }
                    vtList.Add(new VariableTick(left, right, includeLeft, row.PriceIncr, rSymbol.SinglePointValue * row.PriceIncr));
                }
                // Rows that produce identical ticks, compared by their string form, are reduced to
                // the first one, then sorted by left border. For example, rows ">=0 <10 step 0.05"
                // and ">=10 step 0.1" give the bands [0,10) and [10,+inf).
                messageSymbol.VariableTickList = vtList.GroupBy(x => x.ToString(), (key, x) => x.FirstOrDefault()).OrderBy(x => x.LeftBorder).ToList();
            }

            if (!string.IsNullOrEmpty(rSymbol.Currency))
            {
                // An asset message is pushed every time a symbol with a currency is filled, with a
                // fixed minimum change of 0.01.
                PushMessage(new MessageAsset
                {
                    Id = rSymbol.Currency,
                    Name = rSymbol.Currency,
                    MinimumChange = 0.01
                });

                messageSymbol.QuotingCurrencyAssetID = rSymbol.Currency;
            }

            messageSymbol.SymbolAdditionalInfo = new List<AdditionalInfoItem>
            {
                new AdditionalInfoItem
                {
                    GroupInfo = KEY_GENERAL_GROUP,
                    Id = "SinglePointValue",
                    NameKey = loc.key("Single point value"),
                    ToolTipKey = loc.key("Single point value of the instrument's trading price."),
                    DataType = ComparingType.Double,
                    Value = rSymbol.SinglePointValue,
                    SortIndex = 100
                },
                new AdditionalInfoItem
                {
                    GroupInfo = KEY_GENERAL_GROUP,
                    Id = "CapPrice",
                    NameKey = loc.key("Cap price"),
                    ToolTipKey = loc.key("If applicable, the binary contract type of the instrument."),
                    DataType = ComparingType.Double,
                    Value = rSymbol.CapPrice,
                    SortIndex = 120
                },
                new AdditionalInfoItem
                {
                    GroupInfo = KEY_GENERAL_GROUP,
                    Id = "FloorPrice",
                    NameKey = loc.key("Floor price"),
                    ToolTipKey = loc.key("If applicable, the floor price of the instrument."),
                    DataType = ComparingType.Double,
                    Value = rSymbol.FloorPrice,
                    SortIndex = 130
                },
                new AdditionalInfoItem
                {
                    GroupInfo = KEY_GENERAL_GROUP,
                    Id = "IsTradable",
                    NameKey = loc.key("Is tradable"),
                    ToolTipKey = loc.key("If specified, indicates whether this instrument is tradable or not."),
                    DataType = ComparingType.String,
                    Value = rSymbol.IsTradable,
                    SortIndex = 140
                },
                new AdditionalInfoItem
                {
                    GroupInfo = KEY_GENERAL_GROUP,
                    Id = "MaxPriceVariation",
                    NameKey = loc.key("Max price variation"),
                    ToolTipKey = loc.key("If applicable, the differential static value for price banding."),
                    DataType = ComparingType.Double,
                    Value = rSymbol.MaxPriceVariation,
                    SortIndex = 150
                },
                new AdditionalInfoItem
                {
                    GroupInfo = KEY_GENERAL_GROUP,
                    Id = "OpenTime",
                    NameKey = loc.key("Open time"),
                    ToolTipKey = loc.key("If applicable, the open time of the instrument."),
                    DataType = ComparingType.String,
                    Value = rSymbol.OpenTime,
                    SortIndex = 160
                },
                new AdditionalInfoItem
                {
                    GroupInfo = KEY_GENERAL_GROUP,
                    Id = "PeriodCode",
                    NameKey = loc.key("Period code"),
                    ToolTipKey = loc.key("If applicable, the period code of the instrument."),
                    DataType = ComparingType.String,
                    Value = rSymbol.PeriodCode,
                    SortIndex = 170
                }
            };

            // The strike operator is shown only for symbols whose SymbolType is already Options,
            // which FillSymbolInfo has to set before this point.
            if (messageSymbol.SymbolType == SymbolType.Options)
            {
                messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                {
                    GroupInfo = KEY_GENERAL_GROUP,
                    Id = "StrikeOperator",
                    NameKey = loc.key("Strike operator"),
                    ToolTipKey = loc.key("If applicable, the strike price operator of the instrument."),
                    DataType = ComparingType.String,
                    Value = rSymbol.StrikeOperator,
                    SortIndex = 180
                });


            }

            if (!string.IsNullOrEmpty(rSymbol.TradingSymbol) && !string.IsNullOrEmpty(rSymbol.TradingExchange))
            {
                // Hidden entry holding the trading contract's id in the same symbol@exchange form
                // that GetCurrentSymbolForFuture looks up in rSymbolsCache.
                messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                {
                    GroupInfo = KEY_GENERAL_GROUP,
                    Id = "TradingSymbol",
                    DataType = ComparingType.String,
                    Value = GenerateSymbolId(rSymbol.TradingSymbol, rSymbol.TradingExchange),
                    Visible = false,
                    Hidden = true,
                    SortIndex = 190
                });
            }
        }

        /// <summary>
        /// Returns null only on timeout. Unlike the other requests, the reply's RpCode is not
        /// checked here.
        /// </summary>
        private PriceIncrInfo RequestPriceIncrInfo(string exchange, string symbol)
        {
            var waiter = new ResponseWaiter<PriceIncrInfo>(Interlocked.Increment(ref this.requestId));
            responcesCache[waiter.RequestId] = waiter;
            this.oEngine.getPriceIncrInfo(exchange, symbol, waiter.RequestId);
            var gotResp = waiter.WaitForResponse(TimeSpan.FromSeconds(15));
            this.responcesCache.TryRemove(waiter.RequestId, out var rm);

            if (!gotResp)
                return null;
            return waiter.Response;
        }

        /// <summary>
        /// Only a future whose ProductCode equals its Symbol, and which names a TradingSymbol, is
        /// replaced. Any other symbol is returned unchanged.
        /// </summary>
        private RefDataInfo GetCurrentSymbolForFuture(RefDataInfo rSymbol)
        {
            if (rSymbol.InstrumentType != "Future")
                return rSymbol;

            if (rSymbol.ProductCode != rSymbol.Symbol)
                return rSymbol;

            if (string.IsNullOrEmpty(rSymbol.TradingSymbol))
                return rSymbol;

            var id = GenerateSymbolId(rSymbol.TradingSymbol, rSymbol.TradingExchange);
            // The trading contract comes from the cache when it is there; otherwise it is
            // requested, which also caches it. If the request fails, the original symbol is
            // returned.
            if (!rSymbolsCache.TryGetValue(id, out var respSymbol))
            {
                respSymbol = RequestRSymbol(rSymbol.TradingSymbol, rSymbol.TradingExchange);
                if (respSymbol == null)
                    return rSymbol;
            }
            return respSymbol;
        }

        /// <summary>
        /// Returns null on timeout or a non-zero RpCode, so callers treat both the same way as "no
        /// instruments".
        /// </summary>
        private InstrumentByUnderlyingInfo GetInstrumentByUnderlying(string sUnderlying, string sExchange, string sExpiration)
        {
            var waiter = new ResponseWaiter<InstrumentByUnderlyingInfo>(Interlocked.Increment(ref this.requestId));
            responcesCache[waiter.RequestId] = waiter;
            this.oEngine.getInstrumentByUnderlying(sUnderlying, sExchange, sExpiration, waiter.RequestId);
            var gotResp = waiter.WaitForResponse(TimeSpan.FromSeconds(15));
            this.responcesCache.TryRemove(waiter.RequestId, out var rm);

            if (!gotResp)
                return null;

            if (waiter.Response.RpCode != 0)
                return null;

            return waiter.Response;
        }

        /// <summary>
        /// Same request and wait pattern as GetInstrumentByUnderlying, with null meaning either a
        /// timeout or an error code.
        /// </summary>
        private BinaryContractListInfo GetBinaryContractListInfo(string sExchange, string sProductCode)
        {
            var waiter = new ResponseWaiter<BinaryContractListInfo>(Interlocked.Increment(ref this.requestId));
            responcesCache[waiter.RequestId] = waiter;
            this.oEngine.listBinaryContracts(sExchange, sProductCode, waiter.RequestId);
            var gotResp = waiter.WaitForResponse(TimeSpan.FromSeconds(15));
            this.responcesCache.TryRemove(waiter.RequestId, out var rm);

            if (!gotResp)
                return null;

            if (waiter.Response.RpCode != 0)
                return null;

            return waiter.Response;
        }

        private static string GenerateSymbolId(RefDataInfo rSymbol)
        {
            return GenerateSymbolId(rSymbol.Symbol, rSymbol.Exchange);
        }

        /// <summary>
        /// Ids are parts joined with '@', and GetStrikes splits them on '@'. A symbol or exchange
        /// that itself contains '@' would shift the parts.
        /// </summary>
        private static string GenerateSymbolId(string symbol, string exchange)
        {
            return symbol + "@" + exchange;
        }

        private static string GenerateOptionsUnderlyingId(string underlying, string expiration)
        {
            return underlying + "@" + expiration;
        }

        /// <summary>
        /// Position ids add the account to a symbol id, for example "SYM@EXCH" plus "ACC" gives
        /// "SYM@EXCH@ACC".
        /// </summary>
        private static string GeneratePositionId(string symbolId, string accountId)
        {
            return symbolId + "@" + accountId;
        }

        /// <summary>
        /// Maps the engine's instrument-type text to a platform symbol type. "Binary Contract" maps
        /// to Unknown without logging. Unrecognised non-empty strings are logged and also give
        /// Unknown, while null or empty gives Unknown silently.
        /// </summary>
        private static SymbolType GetSymbolType(string typeString)
        {
            switch (typeString)
            {
                case "Future":
                case "Spread":
                case "Future Strategy":
                case "Future Hybrid Strategy":
                    return SymbolType.Futures;
                case "Option":
                case "Future Option Strategy":
                case "Equity Option Strategy":
                case "Future Option":
                case "Equity Option":
                    return SymbolType.Options;
                case "Spot":
                    return SymbolType.Spot;
                case "Equity":
                    return SymbolType.Equities;
                case "Equity Hybrid Strategy":
                    return SymbolType.Synthetic;
                case "Binary Contract":
                    return SymbolType.Unknown;
                default:
                    if (!string.IsNullOrEmpty(typeString))
                        Core.Instance.Loggers.Log("Rythmic new symbol type \"" + typeString + "\"");
                    return SymbolType.Unknown;
            }
        }

        /// <summary>
        /// Matches the multi-leg futures types from GetSymbolType, that is, every Futures type
        /// except plain "Future".
        /// </summary>
        private static bool IsFutureSpread(string typeString)
        {
            return typeString == "Future Strategy" || typeString == "Future Hybrid Strategy" || typeString == "Spread";
        }
    }
}
