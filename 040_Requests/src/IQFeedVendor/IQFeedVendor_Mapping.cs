/*
 * Turns service symbol data into platform symbol objects. MaptSymbolInfo fills the fields shared
 * by search results and full symbols from a details message. MaptSymbol adds tick sizes, option
 * fields, currencies, trading sessions and extra statistics from fundamental data, pushing new
 * assets and session containers as it goes. The instance GetOptionalInfo parses a future option
 * symbol and takes its expiration from the underlier's fundamental data. All of them depend on
 * symbolTypesByIds having been loaded by GetSymbolTypes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using IQFeedVendor.DerivativeInfoParcer;
using IQFeedVendor.IQFeedApi;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace IQFeedVendor
{
    public sealed partial class IQFeedVendor
    {
        /// <summary>
        /// The details' type id must be in symbolTypesByIds and its name must be recognised by
        /// ParseToWorkspaceSymbolType. Otherwise the lookup or .Value throws.
        /// </summary>
        private void MaptSymbolInfo(MessageSymbolInfo symbolInfo, SymbolDetailsMessage symbolDetailsMessage)
        {
            var symbolTypeStr = symbolTypesByIds[symbolDetailsMessage.SymbolType];
            var symbolType = ParseToWorkspaceSymbolType(symbolTypeStr);

            symbolInfo.Name = symbolDetailsMessage.Symbol;
            symbolInfo.ExchangeId = symbolDetailsMessage.Exchange.ToString();
            symbolInfo.SymbolType = symbolType.Value;
            symbolInfo.Description = symbolDetailsMessage.Type;

            if (symbolInfo.SymbolType == SymbolType.Futures)
            {
                // Futures names drop a leading '@', so '@ABC' is shown as 'ABC'.
                symbolInfo.Name = symbolInfo.Name.TrimStart('@');
                var futureInformation = symbolDetailsMessage.Symbol.GetFutureInfo();
                if (futureInformation != null)
                {
                    // A parsed expiration is used only when its year is after 2000; otherwise the
                    // symbol keeps whatever expiration it had.
                    if (futureInformation.ExpirationDate.Year > 2000) 
                        symbolInfo.ExpirationDate = futureInformation.ExpirationDate;

                    if (symbolTypeStr == "INDEX" || symbolTypeStr == "INDX" || symbolTypeStr == "INDICE") 
                    {
                        symbolInfo.Root = futureInformation.ShortName.ParseRootFromShortName(symbolTypeStr);
                        symbolInfo.FutureContractType = FutureContractType.CalendarRelated;
                    }
                    else
                    {
                        symbolInfo.Root = futureInformation.ShortName.GetFutureRoot();
                        symbolInfo.FutureContractType = FutureContractType.RegularDates;
                    }
                }
                else
                {
                    // A future symbol that does not parse takes its root from the whole symbol. It
                    // also gets an expiration one day from now and the monthly contract type.
                    symbolInfo.Root = symbolDetailsMessage.Symbol.GetFutureRoot();
                    symbolInfo.ExpirationDate = Core.Instance.TimeUtils.DateTimeUtcNow.AddDays(1);
                    symbolInfo.FutureContractType = FutureContractType.Monthly;
                }
            }

            // Applied last, so futures and options availability follows the final symbol type.
            ValidateSymbol(symbolInfo);
        }

        /// <summary>
        /// Fills a full symbol: first the shared fields, then pricing and derived data from
        /// fundamental data. Assets and a session container are pushed as side effects, so mapping
        /// the same symbol twice pushes them twice, with a new session id each time.
        /// </summary>
        private void MaptSymbol(MessageSymbol messageSymbol, SymbolDetailsMessage symbolDetailsMessage, SymbolInfoMessage symbolInfoMessage)
        {
            MaptSymbolInfo(messageSymbol, symbolDetailsMessage);

            // primary
            messageSymbol.HistoryType = HistoryType.Last;
            messageSymbol.AllowCalculateRealtimeTicks = false;
            messageSymbol.QuotingCurrencyAssetID = "USD";

            // The minimum tick is MinTick when given. Otherwise it is 0.01 for equities and ten to
            // the minus Precision for others, with 5 digits when Precision is missing. Precision 4
            // gives 0.0001, and no Precision gives 0.00001.
            var minTick = symbolInfoMessage.MinTick
                             ?? Math.Pow(10.0, -(messageSymbol.SymbolType == SymbolType.Equities ? 2 : symbolInfoMessage.Precision ?? 5));
            double tickSize = 1;

            // A given TickSize counts minimum ticks, so TickSize 5 with a minimum tick of 0.01
            // gives 0.05, and quoting switches to full price. Without it the value stays 1.
            if (symbolInfoMessage.TickSize != null)
            {
                messageSymbol.QuotingType = SymbolQuotingType.FullPrice;
                tickSize = symbolInfoMessage.TickSize.Value * minTick;
            }

            messageSymbol.VariableTickList = new List<VariableTick>
            {
                new(minTick, tickSize, null),
            };

            // Option fields come from parsing the symbol, with the OPT or CSOPT parser chosen by
            // the service type name; other option type names leave them unset. A strike in
            // fundamental data overrides the parsed one.
            if (messageSymbol.SymbolType == SymbolType.Options)
            {
                var symbolType = symbolTypesByIds[symbolDetailsMessage.SymbolType];

                OptionInformation optionInfo = null;

                if (symbolType == "OPT")
                {
                    optionInfo = symbolDetailsMessage.Symbol.GetOptionalInfo();
                }
                else if (symbolType == "CSOPT")
                {
                    optionInfo = symbolDetailsMessage.Symbol.GetFutureOptionInfo();
                }

                if (optionInfo != null)
                {
                    messageSymbol.UnderlierId = optionInfo.UnderlierName;
                    messageSymbol.ExpirationDate = optionInfo.ExpirationDate;
                    messageSymbol.StrikePrice = optionInfo.StrikePrice;
                    messageSymbol.OptionType = optionInfo.OptionType;
                }

                if (symbolInfoMessage.StrikePrice != null)
                {
                    messageSymbol.StrikePrice = symbolInfoMessage.StrikePrice.Value;
                }
            }

            // A fundamental expiration overrides any earlier one, keeping the date part only.
            if (symbolInfoMessage.ExpirationDate != null)
            {
                messageSymbol.ExpirationDate = symbolInfoMessage.ExpirationDate.Value.Date;
            }

            // A reported currency becomes both an asset and the quoting currency, replacing the
            // USD set above. Otherwise forex names are split into two three-letter assets, so
            // 'EURUSD' gives product EUR quoted in USD. That split needs a name of at least six
            // characters, or Substring throws.
            if (!string.IsNullOrEmpty(symbolInfoMessage.CurrencyCode))
            {
                PushMessage(new MessageAsset
                {
                    Id = symbolInfoMessage.CurrencyCode,
                    Name = symbolInfoMessage.CurrencyCode,
                    MinimumChange = 0.01
                });

                messageSymbol.QuotingCurrencyAssetID = symbolInfoMessage.CurrencyCode;
            }
            else if (messageSymbol.SymbolType == SymbolType.Forex)
            {
                var priorFrom = messageSymbol.Name.Substring(0, 3);
                var priorTo = messageSymbol.Name.Substring(3, 3);

                PushMessage(new MessageAsset
                {
                    Id = priorFrom,
                    Name = priorFrom,
                    MinimumChange = 0.01
                });

                PushMessage(new MessageAsset
                {
                    Id = priorTo,
                    Name = priorTo,
                    MinimumChange = 0.01
                });

                messageSymbol.ProductAssetId = priorFrom;
                messageSymbol.QuotingCurrencyAssetID = priorTo;
            }

            // When both session times are known, a single main session spanning them is defined
            // for all seven days under a new random id. The container is pushed and the symbol
            // carries its id.
            if (symbolInfoMessage.TimeZoneStartTime != null && symbolInfoMessage.TimeZoneEndTime != null)
            {
                messageSymbol.SessionsContainerId = Guid.NewGuid().ToString();

                var messageSymbolSession = new MessageSessionsContainer
                {
                    Id = messageSymbol.SessionsContainerId,
                    SessionsSets = new[]
                    {
                        new SessionsSet
                        {
                            // Enum.GetValues yields all seven days, Sunday through Saturday.
                            Days = Enum.GetValues(typeof(DayOfWeek)).Cast<DayOfWeek>().ToArray(),
                            Sessions = new[] { new Session("NY session", symbolInfoMessage.TimeZoneStartTime.Value, symbolInfoMessage.TimeZoneEndTime.Value, SessionType.Main, false) }
                        }
                    }
                };

                PushMessage(messageSymbolSession);
            }

            // Each fundamental value that is present becomes one statistics row, with SortIndex
            // giving its position; null values are left out.
            var additionalInfoList = new List<AdditionalInfoItem>();

            if (symbolInfoMessage.Volume != null)
            {
                additionalInfoList.Add(new AdditionalInfoItem
                {
                    GroupInfo = "Statistics",
                    Id = "Volume",
                    NameKey = "Volume",
                    DataType = ComparingType.Integer,
                    Value = symbolInfoMessage.Volume,
                    SortIndex = 100
                });
            }

            if (symbolInfoMessage.AverageVolume != null)
            {
                additionalInfoList.Add(new AdditionalInfoItem
                {
                    GroupInfo = "Statistics",
                    Id = "Average volume",
                    NameKey = "Average volume",
                    DataType = ComparingType.Integer,
                    Value = symbolInfoMessage.AverageVolume,
                    SortIndex = 110
                });
            }

            if (symbolInfoMessage.PercentOff != null)
            {
                additionalInfoList.Add(new AdditionalInfoItem
                {
                    GroupInfo = "Statistics",
                    Id = "Percent off",
                    NameKey = "Percent off",
                    DataType = ComparingType.Double,
                    Value = symbolInfoMessage.PercentOff,
                    SortIndex = 100
                });
            }

            if (symbolInfoMessage.Open != null)
            {
                additionalInfoList.Add(new AdditionalInfoItem
                {
                    GroupInfo = "Statistics",
                    Id = "Open interest",
                    NameKey = "Open interest",
                    DataType = ComparingType.Double,
                    Value = symbolInfoMessage.Open,
                    SortIndex = 110
                });
            }

            if (symbolInfoMessage.PreviousVolume != null)
            {
                additionalInfoList.Add(new AdditionalInfoItem
                {
                    GroupInfo = "Statistics",
                    Id = "Previous volume",
                    NameKey = "Previous volume",
                    DataType = ComparingType.Double,
                    Value = symbolInfoMessage.PreviousVolume,
                    SortIndex = 120
                });
            }

            if (symbolInfoMessage.NetChange != null)
            {
                additionalInfoList.Add(new AdditionalInfoItem
                {
                    GroupInfo = "Statistics",
                    Id = "Last change",
                    NameKey = "Last change",
                    DataType = ComparingType.Double,
                    Value = symbolInfoMessage.NetChange,
                    SortIndex = 130
                });
            }

            if (symbolInfoMessage.PriceEarningsRatio != null)
            {
                additionalInfoList.Add(new AdditionalInfoItem
                {
                    GroupInfo = "Statistics",
                    Id = "Price earnings",
                    NameKey = "Price earnings",
                    DataType = ComparingType.Double,
                    Value = symbolInfoMessage.PriceEarningsRatio,
                    SortIndex = 140
                });
            }

            if (symbolInfoMessage.HumanEarningsRatio != null)
            {
                additionalInfoList.Add(new AdditionalInfoItem
                {
                    GroupInfo = "Statistics",
                    Id = "Human earnings",
                    NameKey = "Human earnings",
                    DataType = ComparingType.Double,
                    Value = symbolInfoMessage.HumanEarningsRatio,
                    SortIndex = 150
                });
            }

            if (symbolInfoMessage.OptionExpDate != null)
            {
                additionalInfoList.Add(new AdditionalInfoItem
                {
                    GroupInfo = "Statistics",
                    Id = "Option Exp. Date",
                    NameKey = "Option Exp.Date",
                    DataType = ComparingType.Double,
                    Value = symbolInfoMessage.OptionExpDate,
                    SortIndex = 160
                });
            }

            if (symbolInfoMessage.FutureExpirationDate != null)
            {
                additionalInfoList.Add(new AdditionalInfoItem
                {
                    GroupInfo = "Statistics",
                    Id = "Future Exp. Date",
                    NameKey = "Future Exp. Date",
                    DataType = ComparingType.DateTime,
                    Value = symbolInfoMessage.FutureExpirationDate,
                    SortIndex = 170
                });
            }

            if (symbolInfoMessage.FractionDisplayCode != null)
            {
                additionalInfoList.Add(new AdditionalInfoItem
                {
                    GroupInfo = "Statistics",
                    Id = "Fraction code",
                    NameKey = "Fraction code",
                    DataType = ComparingType.Double,
                    Value = symbolInfoMessage.FractionDisplayCode,
                    SortIndex = 180
                });
            }

            if (symbolInfoMessage.PriceFormatCode != null)
            {
                additionalInfoList.Add(new AdditionalInfoItem
                {
                    GroupInfo = "Statistics",
                    Id = "Price format code",
                    NameKey = "Price format code",
                    DataType = ComparingType.Double,
                    Value = symbolInfoMessage.PriceFormatCode,
                    SortIndex = 190
                });
            }

            if (symbolInfoMessage.SymbolRoot != null)
            {
                additionalInfoList.Add(new AdditionalInfoItem
                {
                    GroupInfo = "Statistics",
                    Id = "Symbol root",
                    NameKey = "Symbol root",
                    DataType = ComparingType.Double,
                    Value = symbolInfoMessage.SymbolRoot,
                    SortIndex = 200
                });
            }

            if (symbolInfoMessage.UnknownLongValueOne != null)
            {
                additionalInfoList.Add(new AdditionalInfoItem
                {
                    GroupInfo = "Statistics",
                    Id = "Component feed time",
                    NameKey = "Component feed time",
                    DataType = ComparingType.Double,
                    Value = symbolInfoMessage.UnknownLongValueOne,
                    SortIndex = 210
                });
            }

            if (symbolInfoMessage.FundamentalAvailable != null)
            {
                additionalInfoList.Add(new AdditionalInfoItem
                {
                    GroupInfo = "Statistics",
                    Id = "Fundamental available",
                    NameKey = "Fundamental available",
                    DataType = ComparingType.Double,
                    Value = symbolInfoMessage.FundamentalAvailable,
                    SortIndex = 220
                });
            }

            if (symbolInfoMessage.Currency != null)
            {
                additionalInfoList.Add(new AdditionalInfoItem
                {
                    GroupInfo = "Statistics",
                    Id = "Currency",
                    NameKey = "Currency",
                    DataType = ComparingType.Double,
                    Value = symbolInfoMessage.Currency,
                    SortIndex = 230
                });
            }

            if (symbolInfoMessage.Delay != null)
            {
                additionalInfoList.Add(new AdditionalInfoItem
                {
                    GroupInfo = "Statistics",
                    Id = "Delay",
                    NameKey = "Delay",
                    DataType = ComparingType.DateTime,
                    Value = symbolInfoMessage.Delay,
                    SortIndex = 240
                });
            }

            if (symbolInfoMessage.UnknownDoubleValueOne != null)
            {
                additionalInfoList.Add(new AdditionalInfoItem
                {
                    GroupInfo = "Statistics",
                    Id = "C++ Date higher precision",
                    NameKey = "C++ Date higher ...",
                    DataType = ComparingType.Double,
                    Value = symbolInfoMessage.UnknownDoubleValueOne,
                    SortIndex = 250
                });
            }

            if (symbolInfoMessage.DateTimeValueOne != null)
            {
                additionalInfoList.Add(new AdditionalInfoItem
                {
                    GroupInfo = "Statistics",
                    Id = "Public symbol date",
                    NameKey = "Public symbol date",
                    DataType = ComparingType.Double,
                    Value = symbolInfoMessage.DateTimeValueOne,
                    SortIndex = 260
                });
            }

            if (symbolInfoMessage.DateTimeValueTwo != null)
            {
                additionalInfoList.Add(new AdditionalInfoItem
                { 
                    GroupInfo = "Statistics",
                    Id = "Site exchange date",
                    NameKey = "Site exchange date",
                    DataType = ComparingType.DateTime,
                    Value = symbolInfoMessage.DateTimeValueTwo,
                    SortIndex = 270
                });
            }

            if (symbolInfoMessage.UnknownDoubleValueTwo != null)
            {
                additionalInfoList.Add(new AdditionalInfoItem
                {
                    GroupInfo = "Statistics",
                    Id = "C++ Date higher precision two",
                    NameKey = "C++ Date higher ...two",
                    DataType = ComparingType.Double,
                    Value = symbolInfoMessage.UnknownDoubleValueTwo,
                    SortIndex = 280
                });
            }

            if (symbolInfoMessage.UnknownLongValueTwo != null)
            {
                additionalInfoList.Add(new AdditionalInfoItem
                {
                    GroupInfo = "Statistics",
                    Id = "Other data feed time",
                    NameKey = "Other data feed time",
                    DataType = ComparingType.DateTime,
                    Value = symbolInfoMessage.UnknownLongValueTwo,
                    SortIndex = 290
                });
            }

            if (symbolInfoMessage.RecentDailyVolume != null)
            {
                additionalInfoList.Add(new AdditionalInfoItem
                {
                    GroupInfo = "Statistics",
                    Id = "Recent daily volume",
                    NameKey = "Recent daily volume",
                    DataType = ComparingType.Double,
                    Value = symbolInfoMessage.RecentDailyVolume,
                    SortIndex = 300
                });
            }

            if (symbolInfoMessage.UnknownLongValueThree != null)
            {
                additionalInfoList.Add(new AdditionalInfoItem
                {
                    GroupInfo = "Statistics",
                    Id = "Server time",
                    NameKey = "Server time",
                    DataType = ComparingType.DateTime,
                    Value = symbolInfoMessage.UnknownLongValueThree.Value,
                    SortIndex = 310
                });
            }

            if (symbolInfoMessage.UnknownBooleanValueOne != null)
            {
                additionalInfoList.Add(new AdditionalInfoItem
                {
                    GroupInfo = "Statistics",
                    Id = "Derivative",
                    NameKey = "Derivative",
                    DataType = ComparingType.Double,
                    Value = symbolInfoMessage.UnknownBooleanValueOne,
                    SortIndex = 320
                });
            }

            if (symbolInfoMessage.Exchange != null)
            {
                additionalInfoList.Add(new AdditionalInfoItem
                {
                    GroupInfo = "Statistics",
                    Id = "Exchange",
                    NameKey = "Exchange",
                    DataType = ComparingType.DateTime,
                    Value = symbolInfoMessage.Exchange,
                    SortIndex = 330
                });
            }

            messageSymbol.SymbolAdditionalInfo = additionalInfoList;
        }

        /// <summary>
        /// Used as the per-contract parser for futures option chains. A symbol that does not parse
        /// as a future option gives null, which the caller skips. Otherwise the underlier's details
        /// and fundamental data are looked up, which can take up to 5 and 30 seconds per contract
        /// when not cached. The underlier's expiration date then replaces the parsed one.
        /// </summary>
        private OptionInformation GetOptionalInfo(string symbol)
        {
            var option = symbol.GetFutureOptionInfo();

            if (option == null)
                return null;

            var symbolInfo = GetSymbolDetailsCached(option.UnderlierName);
            if (symbolInfo != null)
            {
                var fundamentalAndTableMessage = GetFundamentalData(symbolInfo.Symbol);
                if (fundamentalAndTableMessage?.ExpirationDate != null)
                    option.ExpirationDate = fundamentalAndTableMessage.ExpirationDate.Value.Date;
            }

            return option;
        }
    }
}
