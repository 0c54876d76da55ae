/*
 * Static helpers shared by the vendor's symbol code. One turns a type name reported by the feed
 * into the platform's SymbolType. One sets whether futures and options lists are offered for a
 * mapped symbol. One builds the years filter sent with futures and option chain screens. The type
 * mapping is used once GetSymbolTypes has filled symbolTypesByIds, whenever search results, chain
 * lookups and symbol mapping turn numeric type ids back into names.
 */
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace IQFeedVendor
{
    public sealed partial class IQFeedVendor
    {
        /// <summary>
        /// Matching is exact and case-sensitive against the listed names, and any other name yields
        /// null. Callers either skip such entries or, in MaptSymbolInfo, read .Value and so require
        /// a recognised name.
        /// </summary>
        private static SymbolType? ParseToWorkspaceSymbolType(string textSymbolType)
        {
            switch (textSymbolType)
            {
                case "INDX":
                case "INDEX":
                case "INDICE":
                    return SymbolType.Indexes;
                case "NYSE":
                case "NASDAQ":
                case "OTC":
                case "CBOE":
                case "ECN":
                case "ANDQ":
                case "BATS":
                case "ARCA":
                case "CBO":
                case "XETR":
                case "ITN":
                case "BVL":
                case "AMEX":
                case "MTAA":
                case "MTAX":
                case "MTAU":
                case "MTAB":
                case "MTAM":
                case "MTA2":
                case "MTA3":
                case "MTAP":
                case "MTAG":
                case "MTX":
                case "LSIX":
                case "LSX":
                case "HK":
                case "HKSE":
                case "HEX":
                case "TSEJ":
                case "TYO":
                case "TYOF":
                case "TYOM":
                case "TSEO":
                case "EURNXT":
                case "NMR":
                case "TSE.1":
                case "TSEF.1":
                case "TSX":
                case "TSIX":
                case "TSOE.1":
                case "TSOF.1":
                case "EUREX":
                case "SGX":
                case "DSX":
                case "HOSE":
                case "XVTN":
                case "VSE":
                case "SGXFUTURES":
                case "FSX":
                case "MEXI":
                case "XSRV":
                case "BVM":
                case "XVSE":
                case "XPHS":
                case "XWAR":
                case "OSE.1":
                case "OSEF.1":
                case "BMF":
                case "ASX":
                case "TASE":
                    return SymbolType.Equities;
                case "REG_PRF":
                case "RWARR":
                    return SymbolType.ETF;
                case "FUTURE":
                case "FUT":
                case "CFE":
                case "CSX":
                case "MGE":
                case "COMEX":
                case "CME":
                case "CBOT":
                case "NYBOT":
                case "IPE":
                case "KCBT":
                case "NYBOT_BR":
                case "URNM":
                case "BMD":
                case "NYBOT_CTN":
                case "COMEX_BLACK":
                case "MONEYLINE":
                case "NYMEX_BLACK":
                case "YUANDR":
                case "IPE.1":
                    return SymbolType.Futures;
                case "OPT":
                case "CSOPT":
                case "OPTUS":
                case "OPTIQ":
                case "OPTOQX":
                case "OPTYIEDS":
                    return SymbolType.Options;
                case "FOREX":
                case "FX":
                case "FOREX_PRC":
                case "MYCURNCY":
                    return SymbolType.Forex;
                default:
                    return null;
            }
        }

        /// <summary>
        /// Options get neither futures nor options lists, and every other symbol type, indexes and
        /// forex included, is marked as having both. A null symbol is ignored, so callers need not
        /// check first.
        /// </summary>
        private static void ValidateSymbol(MessageSymbolInfo symbol)
        {
            if (symbol == null)
                return;

            if (symbol.SymbolType == SymbolType.Options)
            {
                symbol.AvailableFutures = AvailableDerivatives.NotPresent;
                symbol.AvailableOptions = AvailableDerivatives.NotPresent;
                return;
            }

            symbol.AvailableFutures = AvailableDerivatives.Present;
            symbol.AvailableOptions = AvailableDerivatives.Present;
        }

        /// <summary>
        /// Builds a comma followed by the last digit of each of ten consecutive years, starting
        /// with the current local year. When the year ends in 7 the result is ',7890123456'.
        /// Because only one digit is kept, the ten digits are all different and cover exactly one
        /// decade window from the current year.
        /// </summary>
        private static string getYearsFilter()
        {
            var nowYear = DateTime.Now.Year;
            var lastYearFilter = nowYear + 9;
            var yearsFilter = ",";

            for (var year = nowYear; year <= lastYearFilter; year++)
            {
                // Substring(Length - 1) keeps only the final digit of the year's text.
                yearsFilter += $"{year.ToString().Substring(year.ToString().Length - 1)}";
            }

            return yearsFilter;
        }
    }
}
