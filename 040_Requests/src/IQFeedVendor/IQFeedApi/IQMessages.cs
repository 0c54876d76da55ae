/*
 * Message types built from one line already split into fields, each constructor reading its own
 * layout. Most types use fixed positions, while the level 1 type maps positions to names through a
 * caller-supplied dictionary and assigns only names it recognises. Numbers, dates and times go
 * through IQParser into nullable values. The symbol lookup and tick types unwrap them with .Value,
 * so a field the parser reports as missing throws InvalidOperationException there, while the stats
 * and level 1 types keep the null.
 */
using IQFeedVendor.IQFeedApi;
using System;
using System.Collections.Generic;
using System.Linq;

namespace IQFeedVendor.IQFeedApi
{
    /// <summary>
    /// Server statistics from one admin line. Indexes 0 and 1 are the markers IQAdminStream checked
    /// before constructing this, so data starts at index 2; reading up to index 20 means a line
    /// needs at least 21 fields or an IndexOutOfRangeException is thrown.
    /// </summary>
    internal sealed class IQAdminStatsMessage : IQMessage
    {
        public readonly string ServerIp;
        public readonly string ServerPort;
        public readonly int? MaxSymbols;
        public readonly int? NumberOfSymbols;
        public readonly int? ClientsConnected;
        public readonly int? SecondsSinceLastUpdate;
        public readonly int? Reconnections;
        public readonly int? AttemptedReconnections;
        public readonly DateTime? StartTime;
        public readonly DateTime? MarketTime;
        public readonly string Status;
        public readonly Version FeedVersion;
        public readonly string LoginId;
        public readonly double? TotalKBsReceived;
        public readonly double? KBsPerSecReceived;
        public readonly double? AvgKBsPerSecReceived;
        public readonly double? TotalKBsSent;
        public readonly double? KBsPerSecSent;
        public readonly double? AvgKBsPerSecSent;

        public IQAdminStatsMessage(string[] fields)
        {
            // Address and port are kept as raw text, not parsed.
            ServerIp = fields[2];
            ServerPort = fields[3];
            // No .Value is taken on these parsed counts, so whatever null the parser returns for a
            // field is stored as is.
            MaxSymbols = IQParser.ParseInt(fields[4]);
            NumberOfSymbols = IQParser.ParseInt(fields[5]);
            ClientsConnected = IQParser.ParseInt(fields[6]);
            SecondsSinceLastUpdate = IQParser.ParseInt(fields[7]);
            Reconnections = IQParser.ParseInt(fields[8]);
            AttemptedReconnections = IQParser.ParseInt(fields[9]);
            StartTime = IQParser.ParseDateTime(fields[10]);
            MarketTime = IQParser.ParseDateTime(fields[11]);
            // Kept as raw text because IQAdminStream compares it with one expected status to set
            // its Connected flag.
            Status = fields[12];
            // System.Version needs two to four dot-separated numbers, e.g. "6.2" gives major 6 and
            // minor 2; an empty or malformed field throws here and the whole message is lost.
            FeedVersion = new Version(fields[13]);
            LoginId = fields[14];
            // Traffic figures are parsed as doubles, so fractional kilobyte values are kept.
            TotalKBsReceived = IQParser.ParseDouble(fields[15]);
            KBsPerSecReceived = IQParser.ParseDouble(fields[16]);
            AvgKBsPerSecReceived = IQParser.ParseDouble(fields[17]);
            TotalKBsSent = IQParser.ParseDouble(fields[18]);
            KBsPerSecSent = IQParser.ParseDouble(fields[19]);
            AvgKBsPerSecSent = IQParser.ParseDouble(fields[20]);
        }
    }

    /// <summary>
    /// Level 1 update whose layout is not fixed: the caller passes a map from field position to
    /// field name, and each position whose name matches a known name fills the matching property.
    /// Properties whose names are absent from the map, or are never matched, stay null.
    /// </summary>
    internal sealed class IQLevel1Message : IQMessage
    {
        public readonly double? SevenDayYield;
        public readonly double? Ask;
        public readonly double? AskChange;
        public readonly double? AskMarketCenter;
        public readonly double? AskSize;
        public readonly TimeSpan? AskTime;
        public readonly string AvailableRegions;
        public readonly double? AverageMaturity;
        public readonly double? Bid;
        public readonly double? BidChange;
        public readonly double? BidMarketCenter;
        public readonly double? BidSize;
        public readonly TimeSpan? BidTime;
        public readonly double? Change;
        public readonly double? ChangeFromOpen;
        public readonly double? Close;
        public readonly double? CloseRange1;
        public readonly double? CloseRange2;
        public readonly string DaysToExpiration;
        public readonly string DecimalPrecision;
        public readonly int? Delay;
        public readonly int? ExchangeId;
        public readonly double? ExtendedTrade;
        public DateTime? ExtendedTradeDate;
        public readonly int? ExtendedTradeMarketCenter;
        public readonly long? ExtendedTradeSize;
        public readonly TimeSpan? ExtendedTradeTime;
        public readonly double? ExtendedTradingChange;
        public double? ExtendedTradingDifference;
        public readonly string FinancialStatusIndicator;
        public readonly string FractionDisplayCode;
        public readonly double? High;
        public readonly double? Last;
        public readonly DateTime? LastDate;
        public readonly int? LastMarketCenter;
        public readonly long? LastSize;
        public readonly TimeSpan? LastTime;
        public readonly double? Low;
        public readonly double? MarketCapitalization;
        public readonly long? MarketOpen;
        public readonly string MessageContents;
        public readonly double? MostRecentTrade;
        public readonly int? MostRecentTradeAggressor;
        public readonly string MostRecentTradeConditions;
        public readonly DateTime? MostRecentTradeDate;
        public readonly int? MostRecentTradeDayCode;
        public readonly int? MostRecentTradeMarketCenter;
        public readonly long? MostRecentTradeSize;
        public readonly TimeSpan? MostRecentTradeTime;
        public readonly double? NetAssetValue;
        public readonly long? NumberOfTradesToday;
        public readonly double? Open;
        public readonly long? OpenInterest;
        public readonly double? OpenRange1;
        public readonly double? OpenRange2;
        public readonly double? PercentChange;
        public readonly double? PercentOffAverageVolume;
        public readonly long? PreviousDayVolume;
        public readonly double? PriceEarningsRatio;
        public readonly double? Range;
        public readonly string RestrictedCode;
        public readonly double? Settle;
        public readonly DateTime? SettlementDate;
        public readonly double? Spread;
        public readonly string Symbol;
        public readonly long? Tick;
        public readonly long? TickId;
        public readonly long? TotalVolume;
        public readonly string Type;
        public readonly double? Volatility;
        public readonly double? Vwap;

        public IQLevel1Message(string[] fields, Dictionary<int, string> fieldNames)
        {
            // Position 0 is never looked up, so a name mapped to key 0 is ignored.
            const int firstField = 1;

            // Without names no field could be placed, so a null or empty map throws instead of
            // yielding an all-null message.
            if ((fieldNames == null) || (fieldNames.Any() == false))
            {
                throw new Exception(a.g.낒낚());
            }

            // The bound stops one short of the array end, so the final element is never read; with
            // 10 fields, positions 1 through 8 are examined.
            for (var i = firstField; i < fields.Length - 1; i++)
            {
                // Positions with no entry in the map are skipped; the map does not need to cover
                // every position.
                if (fieldNames.ContainsKey(i) == false)
                {
                    continue;
                }

                // Assignments overwrite, so if two positions carry the same name the later
                // position's value is kept.
                var s = fieldNames[i];

                // Two-stage match: the name's length picks a group, one distinguishing character
                // narrows it to one or two candidates, and a full string comparison decides. A
                // null name has no length and falls to default. A name that passes the pre-filter
                // but fails the comparison is ignored like an unknown one.
                switch (s?.Length)
                {
                    case 11:
                    switch (s[0])
                    {
                        // Each continue advances the for loop to the next position rather than
                        // only leaving the switch, so no later case is reached.
                        case '7': if (s == a.g.낒냸()) { SevenDayYield = IQParser.ParseDouble(fields[i]); continue; } else continue;
                        case 'E': if (s == a.g.낒낸()) { ExchangeId = IQParser.ParseHexInt(fields[i]); continue; } else continue;
                        case 'M': if (s == a.g.낒낦()) { MarketOpen = IQParser.ParseLong(fields[i]); continue; } else continue;
                        default: continue;
                    }
                    case 3:
                    switch (s[0])
                    {
                        // For length 3 the first letter picks the candidate: a name beginning with
                        // 'B' is compared with only one string.
                        case 'A': if (s == a.g.낒낽()) { Ask = IQParser.ParseDouble(fields[i]); continue; } else continue;
                        case 'B': if (s == a.g.낒냵()) { Bid = IQParser.ParseDouble(fields[i]); continue; } else continue;
                        case 'L': if (s == a.g.낒냚()) { Low = IQParser.ParseDouble(fields[i]); continue; } else continue;
                        default: continue;
                    }
                    case 10:
                    switch (s[0])
                    {
                        case 'A': if (s == a.g.낒냇()) { AskChange = IQParser.ParseDouble(fields[i]); continue; } else continue;
                        case 'B': if (s == a.g.낒넁()) { BidChange = IQParser.ParseDouble(fields[i]); continue; } else continue;
                        case 'V': if (s == a.g.낒넏()) { Volatility = IQParser.ParseDouble(fields[i]); continue; } else continue;
                        default: continue;
                    }
                    case 17:
                    // Here the second character, not the first, separates the candidates of length
                    // 17.
                    switch (s[1])
                    {
                        case 'e': if (s == a.g.낒넑()) { DecimalPrecision = fields[i]; continue; } else continue;
                        case 'i': if (s == a.g.낒냟()) { BidMarketCenter = IQParser.ParseDouble(fields[i]); continue; } else continue;
                        case 'o': if (s == a.g.낒낵()) { MostRecentTrade = IQParser.ParseDouble(fields[i]); continue; } else continue;
                        case 's': if (s == a.g.낒냧()) { AskMarketCenter = IQParser.ParseInt(fields[i]); continue; } else continue;
                        case 'v': if (s == a.g.낒냪()) { AvailableRegions = fields[i]; continue; } else continue;
                        default: continue;
                    }
                    case 8:
                    switch (s[0])
                    {
                        // Two candidates share length 8 and first letter, so a second full
                        // comparison separates them; the 'B' case below works the same way.
                        case 'A': if (s == a.g.낒났()) { AskSize = IQParser.ParseLong(fields[i]); continue; } else if (s == a.g.낒낡()) { AskTime = IQParser.ParseTimeSpan(fields[i]); continue; } else continue;
                        case 'B': if (s == a.g.낒낲()) { BidSize = IQParser.ParseDouble(fields[i]); continue; } else if (s == a.g.낒낕()) { BidTime = IQParser.ParseTimeSpan(fields[i]); continue; } else continue;
                        default: continue;
                    }
                    case 16:
                    switch (s[0])
                    {
                        case 'A': if (s == a.g.낒낢()) { AverageMaturity = IQParser.ParseDouble(fields[i]); continue; } else continue;
                        case 'C': if (s == a.g.낒낶()) { ChangeFromOpen = IQParser.ParseDouble(fields[i]); continue; } else continue;
                        case 'M': if (s == a.g.낒낾()) { MessageContents = fields[i]; continue; } else continue;
                        default: continue;
                    }
                    case 6:
                    // Length-6 names are separated by their second character.
                    switch (s[1])
                    {
                        case 'e': if (s == a.g.낒낻()) { Settle = IQParser.ParseDouble(fields[i]); continue; } else continue;
                        case 'h': if (s == a.g.낒낓()) { Change = IQParser.ParseDouble(fields[i]); continue; } else continue;
                        case 'i': if (s == a.g.낒냜()) { TickId = IQParser.ParseLong(fields[i]); continue; } else continue;
                        case 'p': if (s == a.g.낒냐()) { Spread = IQParser.ParseDouble(fields[i]); continue; } else continue;
                        case 'y': if (s == a.g.낒냝()) { Symbol = fields[i]; continue; } else continue;
                        default: continue;
                    }
                    case 5:
                    switch (s[0])
                    {
                        case 'C': if (s == a.g.낒냻()) { Close = IQParser.ParseDouble(fields[i]); continue; } else continue;
                        case 'D': if (s == a.g.낒냁()) { Delay = IQParser.ParseInt(fields[i]); continue; } else continue;
                        case 'R': if (s == a.g.낒냱()) { Range = IQParser.ParseDouble(fields[i]); continue; } else continue;
                        default: continue;
                    }
                    case 13:
                    // Length-13 names are separated by their last character, index 12.
                    switch (s[12])
                    {
                        case '1': if (s == a.g.낒냠()) { CloseRange1 = IQParser.ParseDouble(fields[i]); continue; } else continue;
                        case '2': if (s == a.g.낒낔()) { CloseRange2 = IQParser.ParseDouble(fields[i]); continue; } else continue;
                        case 't': if (s == a.g.낒냩()) { OpenInterest = IQParser.ParseLong(fields[i]); continue; } else continue;
                        default: continue;
                    }
                    case 18:
                    switch (s[0])
                    {
                        case 'D': if (s == a.g.낒냗()) { DaysToExpiration = fields[i]; continue; } else continue;
                        case 'L': if (s == a.g.낒냿()) { LastMarketCenter = IQParser.ParseInt(fields[i]); continue; } else continue;
                        default: continue;
                    }
                    case 14:
                    switch (s[0])
                    {
                        case 'E': if (s == a.g.낒낫()) { ExtendedTrade = IQParser.ParseDouble(fields[i]); continue; } else continue;
                        case 'P': if (s == a.g.낒넊()) { PercentChange = IQParser.ParseDouble(fields[i]); continue; } else continue;
                        default: continue;
                    }
                    case 19:
                    // For length-19 names the character at index 15 picks the candidate.
                    switch (s[15])
                    {
                        case 'D': if (s == a.g.낒냃()) { ExtendedTradeDate = IQParser.ParseDateTime(fields[i]); continue; } else continue;
                        case 'S': if (s == a.g.낒냒()) { ExtendedTradeSize = IQParser.ParseLong(fields[i]); continue; } else continue;
                        case 'T': if (s == a.g.낒넇()) { ExtendedTradeTime = IQParser.ParseTimeSpan(fields[i]); continue; } else continue;
                        case 'l': if (s == a.g.낒냾()) { PreviousDayVolume = IQParser.ParseLong(fields[i]); continue; } else continue;
                        default: continue;
                    }
                    case 28:
                    switch (s[0])
                    {
                        // The case letters 'E' and 'M' split the length-28 names, and the
                        // length-27 group below, by first character alone.
                        case 'E': if (s == a.g.낒낖()) { ExtendedTradeMarketCenter = IQParser.ParseInt(fields[i]); continue; } else continue;
                        case 'M': if (s == a.g.낒넃()) { MostRecentTradeConditions = fields[i]; continue; } else continue;
                        default: continue;
                    }
                    case 27:
                    switch (s[0])
                    {
                        case 'E': if (s == a.g.낒냦()) { ExtendedTradingDifference = IQParser.ParseDouble(fields[i]); continue; } else continue;
                        case 'M': if (s == a.g.낒냳()) { MostRecentTradeAggressor = IQParser.ParseInt(fields[i]); continue; } else continue;
                        default: continue;
                    }
                    case 26:
                    switch (s[0])
                    {
                        case 'F': if (s == a.g.낒넋()) { FinancialStatusIndicator = fields[i]; continue; } else continue;
                        case 'P': if (s == a.g.낒냍()) { PercentOffAverageVolume = IQParser.ParseDouble(fields[i]); continue; } else continue;
                        // This candidate is written out in full: "Most Recent Trade Day Code" has
                        // 26 characters and starts with 'M', so it reaches this case and its field
                        // is parsed as an int into MostRecentTradeDayCode.
                        case 'M': if (s == "Most Recent Trade Day Code") { MostRecentTradeDayCode = IQParser.ParseInt(fields[i]); continue; } else continue;
                        default: continue;
                    }
                    case 21:
                    switch (s[0])
                    {
                        case 'F': if (s == a.g.낒냉()) { FractionDisplayCode = fields[i]; continue; } else continue;
                        case 'M': if (s == a.g.낒냰()) { MarketCapitalization = IQParser.ParseDouble(fields[i]); continue; } else continue;
                        default: continue;
                    }
                    case 4:
                    // For length-4 names the third character, index 2, picks among six candidates.
                    switch (s[2])
                    {
                        case 'A': if (s == a.g.낒냈()) { Vwap = IQParser.ParseDouble(fields[i]); continue; } else continue;
                        case 'c': if (s == a.g.냷()) { Tick = IQParser.ParseLong(fields[i]); continue; } else continue;
                        case 'e': if (s == a.g.낒냺()) { Open = IQParser.ParseDouble(fields[i]); continue; } else continue;
                        case 'g': if (s == a.g.낒넆()) { High = IQParser.ParseDouble(fields[i]); continue; } else continue;
                        case 'p': if (s == a.g.낒낳()) { Type = fields[i]; continue; } else continue;
                        case 's': if (s == a.g.낒냨()) { Last = IQParser.ParseDouble(fields[i]); continue; } else continue;
                        default: continue;
                    }
                    case 9:
                    // Length-9 names are separated at index 5, and length-22 names below at index
                    // 18.
                    switch (s[5])
                    {
                        case 'D': if (s == a.g.낒낛()) { LastDate = IQParser.ParseDateTime(fields[i]); continue; } else continue;
                        case 'S': if (s == a.g.낒냫()) { LastSize = IQParser.ParseLong(fields[i]); continue; } else continue;
                        case 'T': if (s == a.g.낒넀()) { LastTime = IQParser.ParseTimeSpan(fields[i]); continue; } else continue;
                        default: continue;
                    }
                    case 22:
                    switch (s[18])
                    {
                        case 'D': if (s == a.g.낒냹()) { MostRecentTradeDate = IQParser.ParseDateTime(fields[i]); continue; } else continue;
                        case 'S': if (s == a.g.낒넉()) { MostRecentTradeSize = IQParser.ParseLong(fields[i]); continue; } else continue;
                        case 'T': if (s == a.g.낒낥()) { MostRecentTradeTime = IQParser.ParseTimeSpan(fields[i]); continue; } else continue;
                        case 'o': if (s == a.g.낒낼()) { NumberOfTradesToday = IQParser.ParseLong(fields[i]); continue; } else continue;
                        default: continue;
                    }
                    case 15:
                    switch (s[0])
                    {
                        case 'N': if (s == a.g.낒냽()) { NetAssetValue = IQParser.ParseDouble(fields[i]); continue; } else continue;
                        case 'R': if (s == a.g.낒낝()) { RestrictedCode = fields[i]; continue; } else continue;
                        case 'S': if (s == a.g.낒낹()) { SettlementDate = IQParser.ParseDateTime(fields[i]); continue; } else continue;
                        default: continue;
                    }
                    case 12:
                    // As with length 13, the last character, index 11, decides for length-12
                    // names.
                    switch (s[11])
                    {
                        case '1': if (s == a.g.낒내()) { OpenRange1 = IQParser.ParseDouble(fields[i]); continue; } else continue;
                        case '2': if (s == a.g.낒낯()) { OpenRange2 = IQParser.ParseDouble(fields[i]); continue; } else continue;
                        case 'e': if (s == a.g.낒낪()) { TotalVolume = IQParser.ParseLong(fields[i]); continue; } else continue;
                        default: continue;
                    }
                    // Lengths 23, 31 and 20 have a single candidate each, so the full comparison
                    // is the only test.
                    case 23:
                    if (s == a.g.낒냔()) { ExtendedTradingChange = IQParser.ParseDouble(fields[i]); continue; } else continue;
                    case 31:
                    if (s == a.g.낒냥()) { MostRecentTradeMarketCenter = IQParser.ParseInt(fields[i]); continue; } else continue;
                    case 20:
                    if (s == a.g.낒낱()) { PriceEarningsRatio = IQParser.ParseDouble(fields[i]); continue; } else continue;
                    // A name of any other length leaves its position unassigned.
                    default: continue;
                }
            }
        }
    }

    /// <summary>
    /// One result row of a symbol lookup: index 0 is the request id, index 1 is not read, and
    /// indexes 2 to 5 hold symbol, listed market, security type and description, so at least 6
    /// fields are needed.
    /// </summary>
    internal sealed class IQSymbolLookupMessage : IQRequestMessage
    {
        public string Symbol;
        public int ListedMarket;
        public int SecurityType;
        public string Description;

        public IQSymbolLookupMessage(string[] fields)
        {
            // .Value throws when the parser yields no value, so a row with a missing id, market or
            // type aborts construction instead of storing a default.
            RequestId = IQParser.ParseLong(fields[0]).Value;
            // Upper-cased with the invariant culture, e.g. "abc" becomes "ABC" regardless of the
            // thread's current culture.
            Symbol = fields[2].ToUpperInvariant();
            ListedMarket = IQParser.ParseInt(fields[3]).Value;
            SecurityType = IQParser.ParseInt(fields[4]).Value;
            Description = fields[5];
        }

        /// <summary>
        /// Appends the request id and each field to the base text, joined by fixed separators.
        /// </summary>
        public override string ToString() => $"{base.ToString()}{a.g.낭낙()}{RequestId}{a.g.낭낦()}{Symbol}{a.g.낭낽()}{ListedMarket}{a.g.낭냵()}{SecurityType}{a.g.낭낸()}{Description}";
    }

    /// <summary>
    /// Keeps only index 2; a line with fewer than three fields throws IndexOutOfRangeException.
    /// </summary>
    internal sealed class IQSystemMessage : IQMessage
    {
        public string Value;

        public IQSystemMessage(string[] fields)
        {
            Value = fields[2];
        }
    }

    /// <summary>
    /// Keeps only index 1, so at least two fields are needed.
    /// </summary>
    internal sealed class IQErrorMessage : IQMessage
    {
        public string Error;

        public IQErrorMessage(string[] fields)
        {
            Error = fields[1];
        }
    }

    /// <summary>
    /// Carries no fields; only its type tells receivers which kind of line arrived.
    /// </summary>
    internal sealed class IQEndOfDataMessage : IQMessage
    {
        public IQEndOfDataMessage() { }
    }

    /// <summary>
    /// One tick tied to a request, with fields at fixed positions 0 to 13. Every numeric field is
    /// required, so 14 fields are needed and any value the parser reports as missing throws.
    /// </summary>
    internal sealed class IQTickMessage : IQRequestMessage
    {
        public DateTime Time;
        public double Last;
        public long LastSize;
        public long TotalVolume;
        public double Bid;
        public double Ask;
        public long TickId;
        public string BasisForLast;
        public int MarketCenter;
        public string TradeConditions;
        public int TradeAggressor;
        public int DayCode;

        public IQTickMessage(string[] fields)
        {
            // RequestId comes from index 0, as in the symbol lookup message; index 1 is not read.
            RequestId = IQParser.ParseLong(fields[0]).Value;
            // The parsed time is passed through IQParser.ConvertTime and both steps are unwrapped
            // with .Value, so a missing or unconvertible time throws rather than leaving Time
            // unset.
            Time = IQParser.ConvertTime(IQParser.ParseDateTime(fields[2]).Value).Value;
            Last = IQParser.ParseDouble(fields[3]).Value;
            LastSize = IQParser.ParseLong(fields[4]).Value;
            TotalVolume = IQParser.ParseLong(fields[5]).Value;
            Bid = IQParser.ParseDouble(fields[6]).Value;
            Ask = IQParser.ParseDouble(fields[7]).Value;
            TickId = IQParser.ParseLong(fields[8]).Value;
            // BasisForLast and TradeConditions are stored as raw text without parsing.
            BasisForLast = fields[9];
            MarketCenter = IQParser.ParseInt(fields[10]).Value;
            TradeConditions = fields[11];
            TradeAggressor = IQParser.ParseInt(fields[12]).Value;
            DayCode = IQParser.ParseInt(fields[13]).Value;
        }

        /// <summary>
        /// Only the fields up to TickId are printed; basis, market center, conditions, aggressor
        /// and day code do not appear.
        /// </summary>
        public override string ToString() => $"{base.ToString()}{a.g.낭낙()}{RequestId}{a.g.낭낗()}{Time}{a.g.낭냚()}{Last}{a.g.낭냇()}{LastSize}{a.g.낭냖()}{TotalVolume}{a.g.낭넁()}{Bid}{a.g.낭넏()}{Ask}{a.g.낭냧()}{TickId}";
    }
}
