/*
 * Resolves a symbol identifier into a MessageSymbol by querying AmeritradeRestClient, choosing one
 * of four paths from the identifier's shape. An underscore means an option contract found through
 * an option chain request. A leading slash, or a slash anywhere else, means an instrument found by
 * symbol search. Any other identifier is found by a search that also returns fundamentals. Every
 * path converts the reported exchange with CorrectExchange, records it with AddUnknownExchange and
 * gives up when ExchangeContainment lacks it, and otherwise passes the new symbol to a
 * PrepareSymbolInfo overload. The three search paths also store the instrument in the Instruments
 * map, keyed by the symbol the service returned.
 */
namespace TDAmeritradeVendor;

using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading;
using System.Text.Json;
using RestApi;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using Timer = System.Timers.Timer;

public sealed partial class TDAmeritradeVendor : Vendor
{
    /// <summary>
    /// Returns null when a parse step fails, the service returns nothing usable, or the exchange is
    /// not contained, so callers must treat null as "no such symbol". Each REST call is passed
    /// CancellationToken.None, so nothing here can cancel a lookup once it has started. The order
    /// of the shape checks decides which path runs: underscore first, then leading slash, then any
    /// slash, then the fundamental search.
    /// </summary>
    public override MessageSymbol GetNonFixedSymbol(GetSymbolRequestParameters requestParameters)
    {
        // The underscore test comes first, so an identifier holding both an underscore and a slash
        // is parsed as an option and never reaches the slash paths.
        if (requestParameters.SymbolId.Contains('_'))
        {
            // Only the first two parts are read. Part 0 is sent as the underlying to the chain
            // request, and part 1 packs expiration, option type and strike; any text after a
            // second underscore is ignored.
            var opt_values = requestParameters.SymbolId.Split('_');

            // Eight characters is the least that holds six date digits, one type character and at
            // least one strike character, so the Substring calls below stay inside the string.
            if (opt_values[1].Length < 8)
                return null;

            // The character at index 6, right after the date, is the option type. It is passed to
            // GetOptionChain as it stands, without being checked here.
            var typeOption = opt_values[1].Substring(6, 1);

            // With the exact format "yyMMdd" and the invariant culture, only six digits forming a
            // real calendar date are accepted; anything else ends the lookup with null.
            if (!DateTime.TryParseExact(opt_values[1].Substring(0, 6), "yyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, out var expirationDate))
                return null;

            var strikeString = opt_values[1];

            // The strike is everything from index 7 to the end, parsed as a float in the invariant
            // culture, so a dot is the decimal separator. For example, six date digits followed by
            // "C150.5" give type "C" and strike 150.5, while a non-numeric tail returns null.
            if (!double.TryParse(strikeString.Substring(7,strikeString.Length-7), NumberStyles.Float, CultureInfo.InvariantCulture, out var strik))
                return null;

            // Asks for the chain narrowed by underlying, expiration, strike and type, so the
            // response should hold few contracts to search below.
            var response = AmeritradeRestClient.GetOptionChain(opt_values[0], Host, expirationDate, strik, typeOption, CancellationToken.None);

            if (response == null)
                return null;

            // The status must equal "SUCCESS" exactly; the comparison is ordinal and
            // case-sensitive, and any other status returns null.
            if (response.status != "SUCCESS")
                return null;

            // Both maps are flattened in three steps: their values are merged with Union, each
            // merged value's own Values are expanded, and each of those is expanded into single
            // contracts. Union keeps the call entries ahead of the put entries, so a call wins
            // when both match. The first contract whose expirationDate equals the request's
            // Exchange string is taken.
            var strikeInfo = response.callExpDateMap.Values.Union(response.putExpDateMap.Values).SelectMany(x => x.Values).SelectMany(x => x).FirstOrDefault(x => x.expirationDate == requestParameters.Exchange);

            // If no contract matches that string, the lookup fails even though the chain request
            // succeeded.
            if (strikeInfo == null)
                return null;

            // Both the containment check and AddUnknownExchange receive the converted value, not
            // the exchange name from the service.
            var exchangeOpt = strikeInfo.exchangeName.CorrectExchange();

            if (!ExchangeContainment.Contains(exchangeOpt))
            {
                // The unknown exchange is recorded before null is returned; all four paths handle
                // an unknown exchange this way.
                AddUnknownExchange(exchangeOpt);
                return null;
            }

            // The symbol takes the contract's own symbol from the chain, not the request
            // identifier, and its quoting currency is fixed to USD. Unlike the other paths, this
            // one neither stores anything in Instruments nor sets a tick list here.
            var symbolInfo = new MessageSymbol(strikeInfo.symbol)
            {
                QuotingCurrencyAssetID = "USD"
            };

            // This overload also receives the whole chain response, so the preparation step can
            // read data beyond the single contract.
            PrepareSymbolInfo(symbolInfo, strikeInfo, response);

            return symbolInfo;
        }

        // This check must come before the Contains('/') check. An identifier that starts with a
        // slash also contains one, and without this order it would be split as a pair of assets.
        if (requestParameters.SymbolId.StartsWith("/"))
        {
            // Only the first search result is used; an empty result gives null through
            // FirstOrDefault and ends the lookup.
            var instr = AmeritradeRestClient.SearchInstruments(requestParameters.SymbolId, "symbol-search", Host, CancellationToken.None).FirstOrDefault();

            if (instr == null)
                return null;

            var exchangeFutures = instr.exchange.CorrectExchange();

            if (!ExchangeContainment.Contains(exchangeFutures))
            {
                AddUnknownExchange(exchangeFutures);
                return null;
            }

            // The indexer replaces any earlier entry for the same symbol, so repeating a lookup
            // refreshes the stored instrument instead of failing on a duplicate key.
            Instruments[instr.symbol] = instr;

            // USD quoting and a single VariableTick(0.01, 1) entry are fixed here rather than
            // taken from the search result.
            var symbolInfo = new MessageSymbol(instr.symbol)
            {
                QuotingCurrencyAssetID = "USD", 
                VariableTickList = new List<VariableTick>
                {
                    new (0.01, 1)
                }
            };

            PrepareSymbolInfo(symbolInfo, instr);

            return symbolInfo;
        }

        // This path takes any remaining identifier that contains a slash and treats the text on
        // either side of it as two assets.
        if (requestParameters.SymbolId.Contains('/'))
        {
            var instr = AmeritradeRestClient.SearchInstruments(requestParameters.SymbolId, "symbol-search", Host, CancellationToken.None).FirstOrDefault();

            if (instr == null)
                return null;

            var exchangeForex = instr.exchange.CorrectExchange();

            if (!ExchangeContainment.Contains(exchangeForex))
            {
                AddUnknownExchange(exchangeForex);
                return null;
            }

            // The instrument is stored under the symbol the service returned, which can differ
            // from the request identifier.
            Instruments[instr.symbol] = instr;

            // The split uses the returned symbol, not the request identifier. For "EUR/USD", part
            // 0 gives ProductAssetId EUR and part 1 gives QuotingCurrencyAssetID USD.
            var assetValues = instr.symbol.Split('/');

            // A single tick of 0.00001 is used for every symbol on this path, whatever its assets.
            var symbolInfo = new MessageSymbol(instr.symbol)
            {
                QuotingCurrencyAssetID = assetValues[1],
                ProductAssetId = assetValues[0],
                VariableTickList = new List<VariableTick> { new VariableTick(0.00001, 1) }
            };

            PrepareSymbolInfo(symbolInfo, instr);

            return symbolInfo;
        }

        // Identifiers with no underscore or slash use the "fundamental" search, whose result
        // carries the fundamental block read further down.
        var instrument = AmeritradeRestClient.SearchInstruments(requestParameters.SymbolId, "fundamental", Host, CancellationToken.None).FirstOrDefault();

        if (instrument == null)
            return null;

        var exchange = instrument.exchange.CorrectExchange();

        if (!ExchangeContainment.Contains(exchange))
        {
            AddUnknownExchange(exchange);
            return null;
        }

        // The instrument is cached here as on the slash paths, before the symbol is built.
        Instruments[instrument.symbol] = instrument;

        var symbol = new MessageSymbol(instrument.symbol)
        {
            QuotingCurrencyAssetID = "USD"
        };

        // Preparation has to run before the tick choice, because that choice reads
        // symbol.ExchangeId as this call leaves it.
        PrepareSymbolInfo(symbol, instrument);

        // The pattern compares exact strings. For example, ExchangeId "XNAS" gives a 0.0001 tick,
        // while "ARCX" or a null ExchangeId gives 0.01.
        symbol.VariableTickList = symbol.ExchangeId is "XNAS" or "OTCM" or "XNYS"
            ? new List<VariableTick> { new(0.0001, 1) }
            : new List<VariableTick> { new(0.01, 1) };

        // The key uses the raw exchange from the service, not the converted one. For example,
        // assetType "EQUITY" and exchange "NASDAQ" give "EQUITY_NASDAQ_EXCHANGE_ID".
        var search = instrument.assetType + "_" + instrument.exchange + "_EXCHANGE_ID";

        if (SessionKeys.Contains(search))
            symbol.SessionsContainerId = search;
        else
        {
            // The fallback for that example is "EQUITY_DEFAULT". If neither key is in SessionKeys,
            // SessionsContainerId keeps whatever value PrepareSymbolInfo left.
            search = instrument.assetType + "_DEFAULT";

            if (SessionKeys.Contains(search))
                symbol.SessionsContainerId = search;
        }

        // n starts at 100, and each n++ hands out the current value before adding one. The 45
        // entries below therefore get SortIndex 100 to 144 in list order, and inserting an entry
        // shifts the indexes of all later ones.
        var n = 100;

        // Every entry is in the FUNDAMENTAL group and copies its value unchanged from
        // instrument.fundamental. NameKey comes from loc.key. DIVIDEND_DATE and DIVIDEND_PAY_DATE
        // use ComparingType.Text and all the others use ComparingType.Double, so a new entry must
        // pick the DataType that matches its value.
        symbol.SymbolAdditionalInfo = new List<AdditionalInfoItem>
        {
            new()
            {
                // Each entry follows the same shape. To add a field, copy an entry and keep
                // SortIndex = n++ so the numbering stays continuous.
                GroupInfo = "FUNDAMENTAL", 
                SortIndex = n++, 
                Id = "HIGH_52", 
                NameKey = loc.key("High 52"), 
                DataType = ComparingType.Double, 
                Value = instrument.fundamental.high52 
            },
            new()
            {
                GroupInfo = "FUNDAMENTAL", 
                SortIndex = n++, 
                Id = "LOW_52", 
                NameKey = loc.key("Low 52"), 
                DataType = ComparingType.Double, 
                Value = instrument.fundamental.low52 
            },
            new()
            { 
                GroupInfo = "FUNDAMENTAL", 
                SortIndex = n++, 
                Id = "DIVIDEND_AMOUNT", 
                NameKey = loc.key("Dividend amount"), 
                DataType = ComparingType.Double, 
                Value = instrument.fundamental.dividendAmount
            },
            new()
            {
                GroupInfo = "FUNDAMENTAL", 
                SortIndex = n++, 
                Id = "DIVIDEND_YIELD", 
                NameKey = loc.key("Dividend yield"), 
                DataType = ComparingType.Double, 
                Value = instrument.fundamental.dividendYield
            },
            new()
            { 
                GroupInfo = "FUNDAMENTAL", 
                SortIndex = n++, 
                Id = "DIVIDEND_DATE", 
                NameKey = loc.key("Dividend date"), 
                DataType = ComparingType.Text, 
                Value = instrument.fundamental.dividendDate
            },
            new()
            {
                GroupInfo = "FUNDAMENTAL", 
                SortIndex = n++, 
                Id = "PE_RATIO", 
                NameKey = loc.key("PE ratio"), 
                DataType = ComparingType.Double, 
                Value = instrument.fundamental.peRatio
            },
            new()
            {
                GroupInfo = "FUNDAMENTAL", 
                SortIndex = n++, 
                Id = "PEG_RATIO", 
                NameKey = loc.key("PEG ratio"), 
                DataType = ComparingType.Double, 
                Value = instrument.fundamental.pegRatio
            },
            new()
            {
                GroupInfo = "FUNDAMENTAL", 
                SortIndex = n++, 
                Id = "PB_RATIO", 
                NameKey = loc.key("PB ratio"), 
                DataType = ComparingType.Double, 
                Value = instrument.fundamental.pbRatio
            },
            new()
            {
                GroupInfo = "FUNDAMENTAL", 
                SortIndex = n++, 
                Id = "PR_RATIO", 
                NameKey = loc.key("PR ratio"), 
                DataType = ComparingType.Double, 
                Value = instrument.fundamental.prRatio
            },
            new()
            {
                GroupInfo = "FUNDAMENTAL", 
                SortIndex = n++, 
                Id = "PCF_RATIO", 
                NameKey = loc.key("PCF ratio"), 
                DataType = ComparingType.Double, 
                Value = instrument.fundamental.pcfRatio
            },
            new()
            { 
                GroupInfo = "FUNDAMENTAL", 
                SortIndex = n++, 
                Id = "GROSS_MARGIN_TTM", 
                NameKey = loc.key("Gross margin TTM"), 
                DataType = ComparingType.Double, 
                Value = instrument.fundamental.grossMarginTTM
            },
            new()
            { 
                GroupInfo = "FUNDAMENTAL", 
                SortIndex = n++, 
                Id = "GROSS_MARGIN_MRQ", 
                NameKey = loc.key("Gross margin MRQ"), 
                DataType = ComparingType.Double, 
                Value = instrument.fundamental.grossMarginMRQ
            },
            new()
            {
                GroupInfo = "FUNDAMENTAL", 
                SortIndex = n++, 
                Id = "NET_PROFIT_MARGIN_TTM", 
                NameKey = loc.key("Net profit margin TTM"), 
                DataType = ComparingType.Double, 
                Value = instrument.fundamental.netProfitMarginTTM
            },
            new()
            {
                GroupInfo = "FUNDAMENTAL", 
                SortIndex = n++, 
                Id = "NET_PROFIT_MARGIN_MRQ", 
                NameKey = loc.key("Net profit margin MRQ"), 
                DataType = ComparingType.Double, 
                Value = instrument.fundamental.netProfitMarginMRQ
            },
            new()
            {
                GroupInfo = "FUNDAMENTAL", 
                SortIndex = n++, 
                Id = "OPERATING_MARGIN_TTM", 
                NameKey = loc.key("Operating margin TTM"), 
                DataType = ComparingType.Double, 
                Value = instrument.fundamental.operatingMarginTTM
            },
            new()
            { 
                GroupInfo = "FUNDAMENTAL", 
                SortIndex = n++, 
                Id = "OPERATING_MARGIN_MRQ", 
                NameKey = loc.key("Operating margin MRQ"), 
                DataType = ComparingType.Double, 
                Value = instrument.fundamental.operatingMarginMRQ
            },
            new()
            {
                GroupInfo = "FUNDAMENTAL", 
                SortIndex = n++, 
                Id = "ROE", 
                NameKey = loc.key("Return on equity"), 
                DataType = ComparingType.Double, 
                Value = instrument.fundamental.returnOnEquity
            },
            new()
            {
                GroupInfo = "FUNDAMENTAL", 
                SortIndex = n++, 
                Id = "ROA", 
                NameKey = loc.key("Return on assets"), 
                DataType = ComparingType.Double, 
                Value = instrument.fundamental.returnOnAssets
            },
            new()
            { 
                GroupInfo = "FUNDAMENTAL", 
                SortIndex = n++, 
                Id = "ROI", 
                NameKey = loc.key("Return on investment"), 
                DataType = ComparingType.Double, 
                Value = instrument.fundamental.returnOnInvestment
            },
            new()
            {
                GroupInfo = "FUNDAMENTAL", 
                SortIndex = n++, 
                Id = "QUICK_RATIO", 
                NameKey = loc.key("Quick ratio"), 
                DataType = ComparingType.Double, 
                Value = instrument.fundamental.quickRatio
            },
            new()
            { 
                GroupInfo = "FUNDAMENTAL", 
                SortIndex = n++, 
                Id = "CURRENT_RATIO", 
                NameKey = loc.key("Current ratio"), 
                DataType = ComparingType.Double, 
                Value = instrument.fundamental.currentRatio
            },
            new()
            {
                GroupInfo = "FUNDAMENTAL", 
                SortIndex = n++, 
                Id = "INTEREST_COVERAGE", 
                NameKey = loc.key("Interest coverage"), 
                DataType = ComparingType.Double, 
                Value = instrument.fundamental.interestCoverage
            },
            new()
            { 
                GroupInfo = "FUNDAMENTAL", 
                SortIndex = n++, 
                Id = "TOTAL_DEBT_TO_CAPITAL", 
                NameKey = loc.key("Total debt to capital"), 
                DataType = ComparingType.Double, 
                Value = instrument.fundamental.totalDebtToCapital
            },
            new()
            {
                GroupInfo = "FUNDAMENTAL", 
                SortIndex = n++, 
                Id = "LT_DEBT_TO_EQUITY", 
                NameKey = loc.key("LT debt to equity"), 
                DataType = ComparingType.Double, 
                Value = instrument.fundamental.ltDebtToEquity
            },
            new()
            {
                GroupInfo = "FUNDAMENTAL", 
                SortIndex = n++, 
                Id = "TOTAL_DEBT_TO_EQUITY", 
                NameKey = loc.key("Total debt to equity"), 
                DataType = ComparingType.Double, 
                Value = instrument.fundamental.totalDebtToEquity
            },
            new()
            {
                GroupInfo = "FUNDAMENTAL", 
                SortIndex = n++, 
                Id = "EPS_TTM", 
                NameKey = loc.key("EPS TTM"), 
                DataType = ComparingType.Double, 
                Value = instrument.fundamental.epsTTM
            },
            new()
            {
                GroupInfo = "FUNDAMENTAL", 
                SortIndex = n++, 
                Id = "EPS_CHANGE_PERCENT_TTM", 
                NameKey = loc.key("EPS change percent TTM"), 
                DataType = ComparingType.Double, 
                Value = instrument.fundamental.epsChangePercentTTM
            },
            new()
            {
                GroupInfo = "FUNDAMENTAL", 
                SortIndex = n++, 
                Id = "EPS_CHANGE_YEAR", 
                NameKey = loc.key("EPS change Year"), 
                DataType = ComparingType.Double, 
                Value = instrument.fundamental.epsChangeYear
            },
            new()
            {
                GroupInfo = "FUNDAMENTAL", 
                SortIndex = n++, 
                Id = "EPS_CHANGE", 
                NameKey = loc.key("EPS change "), 
                DataType = ComparingType.Double, 
                Value = instrument.fundamental.epsChange
            },
            new()
            {
                GroupInfo = "FUNDAMENTAL", 
                SortIndex = n++, 
                Id = "REV_CHANGE_YEAR", 
                NameKey = loc.key("Rev change Year"), 
                DataType = ComparingType.Double, 
                Value = instrument.fundamental.revChangeYear
            },
            new()
            {
                GroupInfo = "FUNDAMENTAL", 
                SortIndex = n++, 
                Id = "REV_CHANGE_TTM", 
                NameKey = loc.key("Rev change TTM"), 
                DataType = ComparingType.Double, 
                Value = instrument.fundamental.revChangeTTM
            },
            new()
            {
                GroupInfo = "FUNDAMENTAL", 
                SortIndex = n++, 
                Id = "REV_CHANGE_IN", 
                NameKey = loc.key("Rev change IN"), 
                DataType = ComparingType.Double, 
                Value = instrument.fundamental.revChangeIn
            },
            new()
            {
                GroupInfo = "FUNDAMENTAL", 
                SortIndex = n++, 
                Id = "SHARES_OUTSTANDING", 
                NameKey = loc.key("Shares outstanding"), 
                DataType = ComparingType.Double, 
                Value = instrument.fundamental.sharesOutstanding
            },
            new()
            {
                GroupInfo = "FUNDAMENTAL", 
                SortIndex = n++, 
                Id = "MARKET_CAP_FLOAT", 
                NameKey = loc.key("Market cap float"), 
                DataType = ComparingType.Double, 
                Value = instrument.fundamental.marketCapFloat
            },
            new()
            {
                GroupInfo = "FUNDAMENTAL", 
                SortIndex = n++, 
                Id = "MARKET_CAP", 
                NameKey = loc.key("Market cap"), 
                DataType = ComparingType.Double, 
                Value = instrument.fundamental.marketCap
            },
            new()
            {
                GroupInfo = "FUNDAMENTAL", 
                SortIndex = n++, 
                Id = "BOOK_VALUE_PER_SHARE", 
                NameKey = loc.key("Book value per share"), 
                DataType = ComparingType.Double, 
                Value = instrument.fundamental.bookValuePerShare
            },
            new()
            {
                GroupInfo = "FUNDAMENTAL", 
                SortIndex = n++, 
                Id = "SHORT_INT_TO_FLOAT", 
                NameKey = loc.key("Short int to float"), 
                DataType = ComparingType.Double, 
                Value = instrument.fundamental.shortIntToFloat
            },
            new()
            {
                GroupInfo = "FUNDAMENTAL", 
                SortIndex = n++, 
                Id = "SHORT_INT_DAY_TO_COVER", 
                NameKey = loc.key("Short int day to cover"), 
                DataType = ComparingType.Double, 
                Value = instrument.fundamental.shortIntDayToCover
            },
            new()
            {
                GroupInfo = "FUNDAMENTAL", 
                SortIndex = n++, 
                Id = "DIV_GROWTH_RATE_3_YEAR", 
                NameKey = loc.key("Div growth rate 3 year"), 
                DataType = ComparingType.Double, 
                Value = instrument.fundamental.divGrowthRate3Year
            },
            new()
            {
                GroupInfo = "FUNDAMENTAL", 
                SortIndex = n++, 
                Id = "DIVIDEND_PAY_AMOUNT", 
                NameKey = loc.key("Dividend pay amount"), 
                DataType = ComparingType.Double, 
                Value = instrument.fundamental.dividendPayAmount
            },
            new()
            { 
                GroupInfo = "FUNDAMENTAL", 
                SortIndex = n++, 
                Id = "DIVIDEND_PAY_DATE", 
                NameKey = loc.key("Dividend pay date"), 
                DataType = ComparingType.Text, 
                Value = instrument.fundamental.dividendPayDate
            },
            new()
            { 
                GroupInfo = "FUNDAMENTAL", 
                SortIndex = n++, 
                Id = "BETA", 
                NameKey = loc.key("Beta"), 
                DataType = ComparingType.Double, 
                Value = instrument.fundamental.beta, 
            },
            new() 
            {
                GroupInfo = "FUNDAMENTAL", 
                SortIndex = n++, 
                Id = "1_DAY_VOLAVG", 
                NameKey = loc.key("1 day volatility average"), 
                DataType = ComparingType.Double, 
                Value = instrument.fundamental.vol1DayAvg
            },
            new()
            { 
                GroupInfo = "FUNDAMENTAL", 
                SortIndex = n++, 
                Id = "10_DAY_VOLAVG", 
                NameKey = loc.key("10 day volatility average"), 
                DataType = ComparingType.Double, 
                Value = instrument.fundamental.vol10DayAvg
            },
            new()
            { 
                GroupInfo = "FUNDAMENTAL", 
                SortIndex = n++, 
                Id = "3M_VOLAVG", 
                NameKey = loc.key("3 month volatility average"), 
                DataType = ComparingType.Double, 
                Value = instrument.fundamental.vol3MonthAvg
            },
        };

        // Only this path attaches additional info, so option symbols and slash-path symbols carry
        // none.
        return symbol;
    }
}
