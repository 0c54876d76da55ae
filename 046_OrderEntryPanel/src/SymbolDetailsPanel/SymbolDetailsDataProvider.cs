/*
 * Supplies the rows and cell values for a vertical table that shows the details of one symbol.
 * Populate builds the row set for that symbol. It copies a static template of rows and hides some
 * by the symbol's state, type, trading permission and netting type, then adds a Holidays row, one
 * row per session today and one row per additional-info item. GetValue then works out, for a row
 * key, the raw value and its display text from the stored symbol at the time of the call. GetGroup
 * and GetSortIndex read from the rows of the last Populate, so Populate must run first.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins.VerticalTable;

namespace SymbolDetailsPanel
{
    /// <summary>
    /// Keeps one symbol and a keyed row set built from it; every query method reads this state, and
    /// each Populate call replaces it.
    /// </summary>
    class SymbolDetailsDataProvider : ITableItemDataProvider
    {
        /// <summary>
        /// The group names are written to the GroupName of rows; a key that is not in the current
        /// rows is reported under the general group by GetGroup.
        /// </summary>
        public const string GENERAL_GROUP = "#10.General";
        public const string TRADING_INFO_GROUP = "#20.Trading info";
        private const string TRADING_SESSION_GROUP = "#30.Trading session";
        /// <summary>
        /// Tick cost has no matching symbol property, so this constant is used both as its row key
        /// and as its case label in GetValue, which keeps the two in step.
        /// </summary>
        private const string TICK_COST = "Tick cost";

        /// <summary>
        /// The symbol from the last Populate; null makes Populate stop after clearing and makes
        /// GetValue return a pair of nulls.
        /// </summary>
        private Symbol symbol;
        /// <summary>
        /// Rows for the current symbol, keyed by row key; Populate fills it and the GetGroup and
        /// GetSortIndex lookups read it.
        /// </summary>
        private readonly Dictionary<string, VerticalTableInfoItem> currentSymbolDetails = new();

        /// <summary>
        /// Template rows shared by all instances. Populate works only on copies, so the hiding it
        /// does for one symbol never reaches this template or a later symbol. Each key here must
        /// match a case label in GetValue, or the row falls through to the additional-info and
        /// session lookup.
        /// </summary>
        private static readonly Dictionary<string, VerticalTableInfoItem> DefaultSymbolDetails = new()
        {
            {
                "Id",
                new()
                {
                    Key = "Id",
                    ItemName = loc.key("ID"),
                    Visible = true,
                    GroupName = GENERAL_GROUP,
                    SortIndex = 0,
                    ToolTip = loc.key("Symbol’s ID")
                }
            },
            {
                "Name",
                new()
                {
                    Key = "Name",
                    ItemName = loc.key("Symbol"),
                    Visible = true,
                    GroupName = GENERAL_GROUP,
                    SortIndex = 1,
                    ToolTip = loc.key("Symbol's name")
                }
            },
            {
                "Description",
                new()
                {
                    Key = "Description",
                    ItemName = loc.key("Description"),
                    Visible = true,
                    GroupName = GENERAL_GROUP,
                    SortIndex = 2,
                    ToolTip = loc.key("The description of the symbol")
                }
            },
            {
                "SymbolType",
                new()
                {
                    Key = "SymbolType",
                    ItemName = loc.key("Symbol type"),
                    Visible = true,
                    GroupName = GENERAL_GROUP,
                    SortIndex = 4,
                    ToolTip = loc.key("Symbol’s asset class")
                }
            },
            {
                "Exchange",
                new()
                {
                    Key = "Exchange",
                    ItemName = loc.key("Exchange"),
                    Visible = true,
                    GroupName = GENERAL_GROUP,
                    SortIndex = 5,
                    ToolTip = loc.key("The exchange of the symbol")
                }
            },
            {
                "Product",
                new()
                {
                    Key = "Product",
                    ItemName = loc.key("Product currency"),
                    Visible = true,
                    GroupName = TRADING_INFO_GROUP,
                    SortIndex = 6,
                    ToolTip = loc.key("The product of the symbol")
                }
            },
            {
                "QuotingCurrency",
                new()
                {
                    Key = "QuotingCurrency",
                    ItemName = loc.key("Quoting currency"),
                    Visible = true,
                    GroupName = TRADING_INFO_GROUP,
                    SortIndex = 7,
                    ToolTip = loc.key("The quoting currency of the symbol")
                }
            },
            {
                "QuoteDelay",
                new()
                {
                    Key = "QuoteDelay",
                    ItemName = loc.key("Quote delay"),
                    Visible = true,
                    GroupName = TRADING_INFO_GROUP,
                    SortIndex = 8,
                    ToolTip = loc.key("The quotes delay")
                }
            },
            {
                "MinLot",
                new()
                {
                    Key = "MinLot",
                    ItemName = loc.key("Min lot"),
                    Visible = true,
                    GroupName = TRADING_INFO_GROUP,
                    SortIndex = 9,
                    ToolTip = loc.key("Minimal tradable lot of symbol")
                }
            },
            {
                "MaxLot",
                new()
                {
                    Key = "MaxLot",
                    ItemName = loc.key("Max lot"),
                    Visible = true,
                    GroupName = TRADING_INFO_GROUP,
                    SortIndex = 10,
                    ToolTip = loc.key("Maximal tradable lot of symbol")
                }
            },
            {
                "NettingType",
                new()
                {
                    Key = "NettingType",
                    ItemName = loc.key("Netting type"),
                    Visible = true,
                    GroupName = TRADING_INFO_GROUP,
                    SortIndex = 11,
                    ToolTip = loc.key("Symbol’s nettinig type, possible values: One position, Multiple positions, Multiple positions per side")
                }
            },
            {
                "LotSize",
                new()
                {
                    Key = "LotSize",
                    ItemName = loc.key("Lot size"),
                    Visible = true,
                    GroupName = TRADING_INFO_GROUP,
                    SortIndex = 13,
                    ToolTip = loc.key("Symbol’s lot size")
                }
            },
            {
                "LotStep",
                new()
                {
                    Key = "LotStep",
                    ItemName = loc.key("Lot step"),
                    Visible = true,
                    GroupName = TRADING_INFO_GROUP,
                    SortIndex = 14,
                    ToolTip = loc.key("Symbol’s lot step")
                }
            },
            {
                "TickSize",
                new()
                {
                    Key = "TickSize",
                    ItemName = loc.key("Tick size"),
                    Visible = true,
                    GroupName = TRADING_INFO_GROUP,
                    SortIndex = 16,
                    ToolTip = loc.key("Tick size")
                }
            },
            {
                TICK_COST,
                new()
                {
                    Key = TICK_COST,
                    ItemName = loc.key("Tick cost"),
                    Visible = true,
                    GroupName = TRADING_INFO_GROUP,
                    SortIndex = 17,
                    ToolTip = loc.key("Tick cost")
                }
            },
            {
                "ExpirationDate",
                new()
                {
                    Key = "ExpirationDate",
                    ItemName = loc.key("Expiration date"),
                    Visible = true,
                    GroupName = TRADING_INFO_GROUP,
                    SortIndex = 18,
                    ToolTip = loc.key("Expiration date of the symbol")
                }
            },
            {
                "LastTradingDate",
                new()
                {
                    Key = "LastTradingDate",
                    ItemName = loc.key("Last trading date"),
                    Visible = true,
                    GroupName = TRADING_INFO_GROUP,
                    SortIndex = 19,
                    ToolTip = loc.key("Last trading date of the symbol")
                }
            },
            {
                "MaturityDate",
                new()
                {
                    Key = "MaturityDate",
                    ItemName = loc.key("Maturity date"),
                    Visible = true,
                    GroupName = TRADING_INFO_GROUP,
                    SortIndex = 20,
                    ToolTip = loc.key("Maturity date of the symbol")
                }
            },
            {
                "StrikePrice",
                new()
                {
                    Key = "StrikePrice",
                    ItemName = loc.key("Strike price"),
                    Visible = true,
                    GroupName = TRADING_INFO_GROUP,
                    SortIndex = 21,
                    ToolTip = loc.key("Option’s strike price")
                }
            },
            {
                "OptionStyle",
                new()
                {
                    Key = "OptionStyle",
                    ItemName = loc.key("Option style"),
                    Visible = true,
                    GroupName = TRADING_INFO_GROUP,
                    SortIndex = 22,
                    ToolTip = loc.key("The style of the option: American, European ")
                }
            },
            {
                "OptionSerie",
                new()
                {
                    Key = "OptionSerie",
                    ItemName = loc.key("Option serie"),
                    Visible = true,
                    GroupName = TRADING_INFO_GROUP,
                    SortIndex = 23,
                    ToolTip = ""
                }
            },
            {
                "Underlier",
                new()
                {
                    Key = "Underlier",
                    ItemName = loc.key("Underlier"),
                    Visible = true,
                    GroupName = TRADING_INFO_GROUP,
                    SortIndex = 24,
                    ToolTip = loc.key("The name of underlying symbol")
                }
            }
        };

        /// <summary>
        /// Keys treated as futures fields; CheckVisibilityBySymbolType hides them for most symbol
        /// types.
        /// </summary>
        private static readonly List<string> FuturesData = new()
        {
            "ExpirationDate",
            "Underlier",
            "LastTradingDate",
            "MaturityDate"
        };

        /// <summary>
        /// Keys treated as option fields; the four entries shared with FuturesData decide what
        /// Index and Equity symbols still show.
        /// </summary>
        private static readonly List<string> OptionsData = new()
        {
            "ExpirationDate",
            "Underlier",
            "StrikePrice",
            "OptionStyle",
            "OptionSerie",
            "LastTradingDate",
            "MaturityDate"
        };

        /// <summary>
        /// Keys hidden when the rules manager does not allow trading on the symbol.
        /// </summary>
        private static readonly List<string> TradingData = new()
        {
            "MaxLot",
            "MinLot",
            "NettingType",
            "QuotingType",
            "LotStep",
            "VariableTickList"
        };

        /// <summary>
        /// The only keys left visible when the symbol's state is Fake; every other template row is
        /// hidden for it.
        /// </summary>
        private static readonly List<string> FakeData = new()
        {
            "Id",
            "Name"
        };

        /// <summary>
        /// Extra keys hidden for Synthetic symbols, on top of the futures and option keys.
        /// </summary>
        private static readonly List<string> NotAllowedForSynthetic = new()
        {
            "Id",
            "NettingType",
            "QuotingType",
            "LotSize",
            "Exchange",
            "QuotingCurrency"
        };

        /// <summary>
        /// Keys shown again for Bond symbols after the default branch has hidden futures and option
        /// keys.
        /// </summary>
        private static readonly List<string> BondsData = new()
        {
            "ExpirationDate"
        };

        /// <summary>
        /// Builds a new list on each read, so callers can change the list without touching the
        /// stored rows.
        /// </summary>
        public List<VerticalTableInfoItem> SymbolDetails => currentSymbolDetails.Values.ToList();

        /// <summary>
        /// Rebuilds the row set for the given symbol. Template rows come first, then Holidays and
        /// the session rows, then additional-info rows. Additional-info rows are written through
        /// the indexer, so one whose Id matches an earlier key updates that row and does not throw.
        /// The Add calls, by contrast, rely on keys that are unique within one run.
        /// </summary>
        public void Populate(Symbol symbol)
        {
            this.symbol = symbol;
            // Clearing first means a null symbol leaves an empty table and not the rows of the
            // symbol shown before.
            currentSymbolDetails.Clear();

            if (symbol == null)
                return;

            foreach (var item in DefaultSymbolDetails)
            {
                // Copy is needed because the Hidden flags set below would otherwise change the
                // shared static template.
                currentSymbolDetails.Add(item.Key, item.Value.Copy());

                // A Fake symbol skips all the other visibility checks; only Id and Name stay
                // visible.
                if (symbol.State == BusinessObjectState.Fake)
                {
                    currentSymbolDetails[item.Key].Hidden = !FakeData.Contains(item.Key);
                }
                else
                {
                    // Resets Hidden before the checks. The checks below only hide rows, except the
                    // Bond case that shows ExpirationDate again, so the result depends only on the
                    // current symbol.
                    currentSymbolDetails[item.Key].Hidden = false;
                    CheckVisibilityBySymbolType(symbol, currentSymbolDetails[item.Key]);
                    CheckVisibilityByTradingAllowed(symbol, currentSymbolDetails[item.Key]);

                    // NettingType is hidden when its value is Netting, so the row only appears for
                    // the other netting modes.
                    if (symbol.NettingType == NettingType.Netting && item.Key == nameof(Symbol.NettingType))
                        currentSymbolDetails[item.Key].Hidden = true;
                }
            }

            // The Holidays and session rows are added only when the symbol has session info, and
            // regardless of its Fake state.
            var sessionsContainer = this.symbol.CurrentSessionsInfo;

            if (sessionsContainer != null)
            {
                // Holidays has no SortIndex set here, unlike the template rows.
                var holidays = new VerticalTableInfoItem()
                {
                    Key = "Holidays",
                    ItemName = "Holidays",
                    GroupName = TRADING_SESSION_GROUP,
                    ToolTip = "Holidays",
                    Visible = true
                };
                currentSymbolDetails.Add(holidays.Key, holidays);

                // Sessions are taken for the current UTC date and ordered by open time. GetValue
                // repeats the same query and ordering, so the index in a session key picks the
                // same session, provided the set of sessions for the date has not changed between
                // the two calls.
                var sessions = sessionsContainer.GetSessionsForDate(Core.Instance.TimeUtils.DateTimeUtcNow)
                                                .OrderBy(x => x.OpenTime)
                                                .ToArray();

                for (var i = 0; i < sessions.Length; i++)
                {
                    var session = sessions[i];

                    var name = session.Name;

                    // Builds the label from the session name plus markers. For example, a primary
                    // pre-market session named "Day" becomes "Day (Primary) (Pre)".
                    if (session.IsPrimary)
                        name += " (Primary)";

                    // Other session types get no type marker.
                    switch (session.Type)
                    {
                        case SessionType.PreMarket:
                            name += " (Pre)";
                            break;
                        case SessionType.PostMarket:
                            name += " (Post)";
                            break;
                    }

                    // The key holds only the position in the ordered list. The label is kept only
                    // in ItemName, and GetValue finds the times again by index.
                    var info = new VerticalTableInfoItem()
                    {
                        Key = GetSessionKey(i),
                        ItemName = name,
                        GroupName = TRADING_SESSION_GROUP,
                        Visible = true
                    };

                    currentSymbolDetails.Add(info.Key, info);
                }
            }

            // Additional-info rows can add new keys or update template rows with the same Id,
            // because UpdateBy is applied to whichever row is found or created.
            if (symbol.AdditionalInfo != null)
            {
                foreach (var infoItem in symbol.AdditionalInfo)
                {
                    // A new row starts empty and takes its fields from the info item through
                    // UpdateBy.
                    if (!currentSymbolDetails.TryGetValue(infoItem.Id, out var info))
                    {
                        currentSymbolDetails[infoItem.Id] = info = new VerticalTableInfoItem();
                    }

                    info.UpdateBy(infoItem);
                }
            }
        }

        /// <summary>
        /// Returns the raw value and display text for a row key, read from the stored symbol at
        /// call time. Each case may set either part. At the end, a missing display text is filled
        /// from value.ToString() when RequireFormattedValue is true. A case that sets string.Empty
        /// thereby shows a blank cell even when a value is present. The showUnit parameter is not
        /// read here.
        /// </summary>
        public (object, string) GetValue(string key, bool RequireFormattedValue = true, bool showUnit = true)
        {
            string formattedValue = null;
            object value = null;

            // With no symbol, every key gives a pair of nulls, whatever RequireFormattedValue
            // says.
            if (symbol == null)
                return (value, formattedValue);

            switch (key)
            {
                case nameof(symbol.Id):
                    value = symbol.Id;
                    break;
                case nameof(symbol.Name):
                    value = symbol.Name;
                    break;
                case nameof(symbol.Description):
                    value = symbol.Description;
                    break;
                case nameof(symbol.SymbolType):
                    value = symbol.SymbolType;
                    break;
                case nameof(symbol.Product):
                    value = symbol.Product;
                    break;
                case nameof(symbol.QuotingCurrency):
                    value = symbol.QuotingCurrency;
                    break;
                case nameof(symbol.Exchange):
                    // A symbol without an exchange gives a null value and, through the fallback, a
                    // null display text.
                    value = symbol.Exchange?.ExchangeName;
                    break;
                case nameof(symbol.QuoteDelay):
                    // A zero delay is shown as a blank cell while the raw TimeSpan is still
                    // returned.
                    if (symbol.QuoteDelay == default)
                    {
                        formattedValue = string.Empty;
                    }

                    value = symbol.QuoteDelay;
                    break;
                case nameof(symbol.MaxLot):
                    value = symbol.MaxLot;
                    break;
                case nameof(symbol.MinLot):
                    {
                        value = symbol.MinLot;
                        // The display text uses max-precision formatting, while the raw double
                        // stays as the value.
                        formattedValue = symbol.MinLot.FormatPriceWithMaxPrecision();
                    }
                    break;
                case nameof(symbol.LotStep):
                    // LotStep and TickSize store the formatted string as the value itself, so the
                    // final fallback copies that string into the display text.
                    value = symbol.LotStep.FormatPriceWithMaxPrecision();
                    break;
                case nameof(symbol.NettingType):
                    value = symbol.NettingType;
                    // The display text is the enum's description, not its member name.
                    formattedValue = symbol.NettingType.GetDescription();
                    break;
                case nameof(symbol.QuotingType):
                    value = symbol.QuotingType;
                    switch (symbol.QuotingType)
                    {
                        case SymbolQuotingType.LotSize:
                            formattedValue = "Lot size";
                            break;
                        case SymbolQuotingType.TickSize:
                            formattedValue = "Tick size tick cost";
                            break;
                    }
                    break;
                case nameof(symbol.LotSize):
                    // CFD and Forex lot sizes are shown as an amount of the product asset, or
                    // "N/A" when the symbol has no product. Other types show the plain number.
                    formattedValue = symbol.SymbolType is SymbolType.CFD or SymbolType.Forex
                                        ? symbol.Product?.FormatPriceWithCurrency(symbol.LotSize) ?? "N/A"
                                        : symbol.LotSize.ToString();
                    value = symbol.LotSize;
                    break;
                case nameof(symbol.VariableTickList):
                    // With tick-size quoting, each list entry's ToString is joined with a trailing
                    // space after each. The StringBuilder becomes the value, and the final
                    // fallback turns it into the display text. With any other quoting type the
                    // cell is blank and the value is the list itself.
                    if (symbol.QuotingType == SymbolQuotingType.TickSize)
                    {
                        var sb = new StringBuilder();
                        foreach (var item in symbol.VariableTickList)
                        {
                            sb.Append($"{item} ");
                        }
                        value = sb;
                    }
                    else
                    {
                        formattedValue = string.Empty;
                        value = symbol.VariableTickList;
                    }
                    break;
                case nameof(symbol.TickSize):
                    value = symbol.TickSize.FormatPriceWithMaxPrecision();
                    break;
                case TICK_COST:
                    // Takes the cost of the first variable tick entry. A null or empty list gives
                    // a null value and a blank cell, which avoids the fallback.
                    var tickCost = symbol.VariableTickList?.FirstOrDefault()?.TickCost;
                    value = tickCost;
                    formattedValue = tickCost?.FormatPriceWithMaxPrecision() ?? string.Empty;
                    break;
                case nameof(symbol.ExpirationDate):
                    // The three date cases share one rule: a default DateTime shows as blank, and
                    // any other date is formatted through the platform time utilities. The raw
                    // DateTime is always returned as the value.
                    if (symbol.ExpirationDate == default)
                    {
                        formattedValue = string.Empty;
                    }
                    else
                    {
                        formattedValue = Core.Instance.TimeUtils.GetFormatedDate(symbol.ExpirationDate);
                    }

                    value = symbol.ExpirationDate;
                    break;
                case nameof(symbol.LastTradingDate):
                    if (symbol.LastTradingDate == default)
                    {
                        formattedValue = string.Empty;
                    }
                    else
                    {
                        formattedValue = Core.Instance.TimeUtils.GetFormatedDate(symbol.LastTradingDate);
                    }

                    value = symbol.LastTradingDate;
                    break;
                case nameof(symbol.MaturityDate):
                    if (symbol.MaturityDate == default)
                    {
                        formattedValue = string.Empty;
                    }
                    else
                    {
                        formattedValue = Core.Instance.TimeUtils.GetFormatedDate(symbol.MaturityDate);
                    }

                    value = symbol.MaturityDate;
                    break;
                case nameof(symbol.StrikePrice):
                    // A zero strike is blanked for every type but Synthetic. For a Synthetic
                    // symbol a zero strike falls through to the fallback and is shown as its
                    // ToString.
                    if (symbol.StrikePrice == 0 && symbol.SymbolType != SymbolType.Synthetic)
                    {
                        formattedValue = string.Empty;
                    }

                    value = symbol.StrikePrice;
                    break;
                case nameof(symbol.OptionStyle):
                    // Any value other than American or European is shown as "Unspecified".
                    switch (symbol.OptionStyle)
                    {
                        case OptionCodingStyle.American:
                            formattedValue = "American";
                            break;
                        case OptionCodingStyle.European:
                            formattedValue = "European";
                            break;
                        case OptionCodingStyle.Unspecified:
                        default:
                            formattedValue = "Unspecified";
                            break;
                    }

                    value = symbol.OptionStyle;
                    break;
                case nameof(symbol.OptionSerie):
                    value = symbol.OptionSerie;
                    break;
                case nameof(symbol.Underlier):
                    // Falls back to the symbol's Root when there is no underlier, while the value
                    // stays null in that case.
                    formattedValue = symbol.Underlier?.Name ?? symbol.Root;
                    value = symbol.Underlier;
                    break;
                case "Holidays":
                    var sessionsContainer = symbol.CurrentSessionsInfo;

                    // With no container or no holiday list both parts stay null, and the fallback
                    // has no value to format.
                    if (sessionsContainer?.Holidays is null)
                        break;

                    var holidays = sessionsContainer.Holidays.Select(x => x.ToString());
                    // Value and display text are the same comma-separated string of each holiday's
                    // ToString.
                    value = formattedValue = string.Join(", ", holidays);
                    break;
                default:
                    {
                        // Keys not matched above are looked up first in the symbol's additional
                        // info, and only then among today's session rows.
                        if (symbol.AdditionalInfo != null && symbol.AdditionalInfo.TryGetItem(key, out var infoItem))
                        {
                            // A formatting description wins: only the display text is set and the
                            // value stays null. The break leaves the outer switch on key.
                            if (infoItem.FormattingDescription != null)
                            {
                                formattedValue = infoItem.FormattingDescription.GetFormattedData();
                                break;
                            }

                            // The value is set before the type switch, so data types other than
                            // Integer and Double reach the fallback with their raw value.
                            value = infoItem.Value;

                            switch (infoItem.DataType)
                            {
                                case ComparingType.Integer:
                                    var numberValue = (int)infoItem.Value;

                                    // Integer values get custom-asset formatting only when a
                                    // custom asset id is given. The asset is searched among the
                                    // assets of the symbol's connection. If it is not found the
                                    // display text is null, and the fallback shows the plain
                                    // number.
                                    if (infoItem.FormatingType == AdditionalInfoItemFormatingType.CustomAsset && !string.IsNullOrEmpty(infoItem.CustomAssetID))
                                    {
                                        formattedValue = Core.Instance.Connections[symbol.ConnectionId]?.BusinessObjects.Assets.FirstOrDefault(x => x.Id == infoItem.CustomAssetID) is Asset asset
                                            ? asset.FormatWithCurrency(numberValue)
                                            : null;
                                    }

                                    break;
                                case ComparingType.Double:
                                    var doubleValue = (double)infoItem.Value;

                                    if (infoItem.FormatingType == AdditionalInfoItemFormatingType.CustomAsset && !string.IsNullOrEmpty(infoItem.CustomAssetID))
                                    {
                                        // Double values with a custom asset that is not found fall
                                        // back to max-precision formatting, not to the plain
                                        // ToString.
                                        formattedValue = Core.Instance.Connections[symbol.ConnectionId]?.BusinessObjects.Assets.FirstOrDefault(x => x.Id == infoItem.CustomAssetID) is Asset asset
                                            ? asset.FormatPriceWithCurrency((double)infoItem.Value)
                                            : doubleValue.FormatPriceWithMaxPrecision();
                                    }
                                    else
                                    {
                                        // Percent values use two decimals in "N2" format with a "
                                        // %" suffix, for example 12.345 becomes "12.35 %". Any
                                        // other formatting type uses max precision.
                                        formattedValue = infoItem.FormatingType == AdditionalInfoItemFormatingType.Percent
                                                            ? doubleValue.ToString("N2") + " %"
                                                            : doubleValue.FormatPriceWithMaxPrecision();
                                    }

                                    break;
                            }
                        }
                        else
                        {
                            // Session rows are matched by rebuilding today's ordered session list
                            // and comparing each index's key with the requested key. A key that
                            // matches nothing leaves both parts null.
                            var sessionInfo = symbol.CurrentSessionsInfo;

                            if (sessionInfo == null)
                                break;

                            var sessions = sessionInfo.GetSessionsForDate(Core.Instance.TimeUtils.DateTimeUtcNow)
                                                      .OrderBy(x => x.OpenTime)
                                                      .ToArray();

                            for (var i = 0; i < sessions.Length; i++)
                            {
                                // Builds the key for each index in turn and skips until it equals
                                // the requested key, for example "SessionItem_1" is matched at
                                // index 1.
                                if (GetSessionKey(i) != key)
                                    continue;

                                var session = sessions[i];

                                // Session times are stored in UTC and converted to the user's
                                // selected time zone before formatting.
                                var openTime = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(session.OpenTime);
                                var closeTime = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(session.CloseTime);

                                // Value and display text are the same "open-close" string.
                                value = formattedValue = Core.Instance.TimeUtils.GetFormatedLongTime(openTime) + "-" + Core.Instance.TimeUtils.GetFormatedLongTime(closeTime);

                                // This break leaves only the loop; the break after it leaves the
                                // outer switch.
                                break;
                            }
                        }

                        break;
                    }

            }

            // An empty string counts as already formatted, so only a null display text is replaced
            // here.
            if (RequireFormattedValue && formattedValue == null && value != null)
            {
                formattedValue = value.ToString();
            }

            return (value, formattedValue);
        }

        /// <summary>
        /// Keys without a current row, including those before any Populate, are placed in the
        /// general group.
        /// </summary>
        public string GetGroup(string key)
        {
            if (currentSymbolDetails.ContainsKey(key))
            {
                return currentSymbolDetails[key].GroupName;
            }
            return GENERAL_GROUP;
        }

        /// <summary>
        /// Reads the SortIndex of the current row for the key.
        /// </summary>
        public int GetSortIndex(string key)
        {
            if (currentSymbolDetails.ContainsKey(key))
            {
                return currentSymbolDetails[key].SortIndex;
            }
            // A missing key gets 1000, which is above every template SortIndex, which run from 0
            // to 24. Such keys therefore sort after the template rows.
            return 1000;
        }

        /// <summary>
        /// Hides rows that do not fit the symbol's type, then applies rules for single keys that
        /// hold for every type. Apart from showing ExpirationDate again for Bond, it only sets
        /// Hidden to true.
        /// </summary>
        private void CheckVisibilityBySymbolType(Symbol symbol, VerticalTableInfoItem info)
        {
            switch (symbol.SymbolType)
            {
                case SymbolType.Index:
                case SymbolType.Equity:
                    {
                        // Index and Equity hide only the option-only keys StrikePrice, OptionStyle
                        // and OptionSerie. The keys shared with FuturesData, such as
                        // ExpirationDate and Underlier, stay visible.
                        if (!FuturesData.Contains(info.Key) && OptionsData.Contains(info.Key))
                        {
                            info.Hidden = true;
                        }
                    }
                    break;
                // Synthetic hides futures and option keys and also the keys in
                // NotAllowedForSynthetic.
                case SymbolType.Synthetic:
                    {
                        if (FuturesData.Contains(info.Key) || OptionsData.Contains(info.Key))
                        {
                            info.Hidden = true;
                        }
                        else if (NotAllowedForSynthetic.Contains(info.Key))
                        {
                            info.Hidden = true;
                        }
                    }
                    break;
                // These types hide every futures and option key.
                case SymbolType.Crypto:
                case SymbolType.Forex:
                case SymbolType.Other:
                case SymbolType.Bitcoin:
                case SymbolType.Fund:
                    if (FuturesData.Contains(info.Key) || OptionsData.Contains(info.Key))
                    {
                        info.Hidden = true;
                    }
                    break;
                // Future hides nothing by type, so futures and option keys both stay visible.
                case SymbolType.Future:
                    break;
                // Any type not listed above hides futures and option keys.
                default:
                    if (FuturesData.Contains(info.Key) || OptionsData.Contains(info.Key))
                    {
                        info.Hidden = true;
                    }

                    // For Bond, ExpirationDate is shown again after the line above hid it, because
                    // it is in FuturesData.
                    if (symbol.SymbolType == SymbolType.Bond && BondsData.Contains(info.Key))
                        info.Hidden = false;
                    break;
            }

            // These checks run after the type switch for every type. Tick cost is hidden under
            // lot-size quoting, a zero quote delay is hidden, and Product is hidden when the
            // symbol has none.
            if (info.Key == TICK_COST && symbol.QuotingType == SymbolQuotingType.LotSize)
            {
                info.Hidden = true;
            }

            if (info.Key == nameof(Symbol.QuoteDelay) && symbol.QuoteDelay == TimeSpan.Zero)
            {
                info.Hidden = true;
            }

            if (info.Key == nameof(Symbol.Product) && symbol.Product == null)
                info.Hidden = true;
        }

        /// <summary>
        /// Hides trading-related rows when trading is not allowed. It is called once per template
        /// row, so the rules manager is asked once per row.
        /// </summary>
        private void CheckVisibilityByTradingAllowed(Symbol symbol, VerticalTableInfoItem info)
        {
            // Only an Allow status keeps the trading rows; any other status falls through to
            // hiding them.
            if (Core.Instance.RulesManager.IsAllowed("Allow trading", symbol).Status == TradingOperationStatus.Allow)
            {
                return;
            }

            if (TradingData.Contains(info.Key))
            {
                info.Hidden = true;
            }
        }

        /// <summary>
        /// Builds a session row key from an index, for example 2 gives "SessionItem_2"; Populate
        /// and GetValue both use it, so the key format stays the same in both.
        /// </summary>
        private string GetSessionKey(int i) => $"SessionItem_{i}";
    }
}
