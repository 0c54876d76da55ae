// What the reports of ElraZo.Reports.cs (GetReportsMetaData, GenerateReport and its account builders) use and nothing in the
// repository defines: the report ids, the Resources names (the part's resource table is absent: setting, report and
// column names are markers made from their names; the history event type asked for and kept is the brokerage's "trade"), the REST
// names the account builders call, the rows their models give, and the 21 builders GenerateReport names that stand
// nowhere. Those whose name and the part's REST calls tell the work are written: symbol look-up, book quote, option
// expirations, chain and strikes, market calendar, time and sales (one-minute) and ticks over the connection's
// intraday window, historical pricing (daily bars) and price (daily closes) of the past year, and from the
// fundamentals the corporate calendar (rows as ElraZo.StreamingRequests's calendar closure builds them), fundamentals (valuation
// ratios), events (corporate actions: stock splits, mergers) and the Ids reports of the three (the ids each reply gives
// the symbol). The others call nothing the part has and refuse with NotSupportedException: production type and status
// (no call of the part answers either) and the three Changes reports (the part's fundamentals calls answer the current
// tables only, no changes).
using ElraZo.RestApi.Models.Account.GainLoss;
using ElraZo.RestApi.Models.Account.History;
using ElraZo.RestApi.Models.Fundamentals;
using ElraZo.RestApi.Models.MarketData.History.HistoricalQuotes;
using TradingPlatform.BusinessLayer;
using ClosedPosition = ElraZo.RestApi.Models.Account.GainLoss.ClosedPosition;
using Order = ElraZo.RestApi.Models.Account.Orders.Order;

namespace ElraZo
{
    internal enum ReportTypeId
    {
        ExecutionHistoryReport = 1, OrdersReport, GainLossHistory, TickHistory, TimeSalesHistory, LookUp, ProductionType,
        BooksQuote, OptionsChain, OptionsStrikes, OptionsExpirations, Status, Calendar, HistoricalPricingReport,
        CorporateCalendarReport, CorporateFundamentalsReport, CorporateEventsReport, CorporateCalendarIds,
        CorporateCalendarChanges, CorporateFundamentalsId, CorporateFundamentalsChanges, CorporateEventsIds,
        CorporateEventsChanges, HistoricalPriceReport
    }

    internal static class Resources
    {
        internal const string Account = "{Account}", StartDate = "{StartDate}", EndDate = "{EndDate}", Symbol = "{Symbol}";
        internal const string OrderExecutions = "{OrderExecutions}", AccountOrders = "{AccountOrders}", GainLoss = "{GainLoss}";
        internal const string TickHistory = "{TickHistory}", TimeSalesHistory = "{TimeSalesHistory}", SymbolLookup = "{SymbolLookup}";
        internal const string ProductionType = "{ProductionType}", BookQuote = "{BookQuote}", OptionsChain = "{OptionsChain}";
        internal const string OptionStrikes = "{OptionStrikes}", OptionsExpirations = "{OptionsExpirations}", Status = "{Status}";
        internal const string Calendar = "{Calendar}", HistoricalPricing = "{HistoricalPricing}", HistoricalPrice = "{HistoricalPrice}";
        internal const string CorporateCalendar = "{CorporateCalendar}", CorporateFundamentals = "{CorporateFundamentals}";
        internal const string CorporateEvents = "{CorporateEvents}", CorporateCalendarIds = "{CorporateCalendarIds}";
        internal const string CorporateCalendarChanges = "{CorporateCalendarChanges}", CorporateFundamentalsId = "{CorporateFundamentalsId}";
        internal const string CorporateFundamentalsChanges = "{CorporateFundamentalsChanges}", CorporateEventsIds = "{CorporateEventsIds}";
        internal const string CorporateEventsChanges = "{CorporateEventsChanges}";
        internal const string Amount = "{Amount}", Type = "{Type}", Price = "{Price}", Quantity = "{Quantity}", Parameters = "{Parameters}", Time = "{Time}";
        internal const string Id = "{Id}", OrderType = "{OrderType}", Side = "{Side}", OrderStatus = "{OrderStatus}", Duration = "{Duration}";
        internal const string AverageFillPrice = "{AverageFillPrice}", ExecutedQuantity = "{ExecutedQuantity}", LastFillPrice = "{LastFillPrice}";
        internal const string LastFillQuantity = "{LastFillQuantity}", RemainingQuantity = "{RemainingQuantity}", CreateDate = "{CreateDate}";
        internal const string TransactionDate = "{TransactionDate}", Class = "{Class}", StopPrice = "{StopPrice}", LocalStatus = "{LocalStatus}";
        internal const string Reason = "{Reason}", Iter = "{Iter}", CloseDate = "{CloseDate}", Cost = "{Cost}", Gain = "{Gain}", GainPercent = "{GainPercent}";
        internal const string OpenDate = "{OpenDate}", Proceeds = "{Proceeds}", Term = "{Term}";
        internal const string Trade = Brokerage.Symbol.Constants.Trade, EventType = Brokerage.Symbol.Constants.Trade;
    }

    public sealed partial class ElraZo
    {
        /// <summary>The name ElraZo.Reports gives the profile's account numbers.</summary>
        private HashSet<string> _accountsIds => accountNumbers;

        /// <summary>A report of the request's symbol: no columns without one; else the columns and the rows read.</summary>
        private static Report SymbolReport(ReportRequestParameters x, Func<Symbol, IEnumerable<object[]>> rows, params (string Name, ComparingType Type)[] columns)
        {
            var report = new Report();
            var symbol = x.ReportType.Settings.GetValue<Symbol>(Resources.Symbol);
            if (symbol == null) return report;
            foreach (var (name, type) in columns)
                report.AddColumn(name, type);
            report.Rows.AddRange((rows(symbol) ?? []).Select(v => new ReportRow { Values = v }));
            return report;
        }

        private Report GetLookUpReport(ReportRequestParameters x) => SymbolReport(x,
            s => _httpClient.LookupSymbols(string.Empty, string.Empty, s.Name, x.CancellationToken)?.Securities?.Security?
                .Select(z => new object[] { z.Symbol, z.Exchange, z.Type, z.Description }),
            (Resources.Symbol, ComparingType.String), ("Exchange", ComparingType.String), (Resources.Type, ComparingType.String), ("Description", ComparingType.String));

        private Report GetBooksQuoteReport(ReportRequestParameters x) => SymbolReport(x,
            s => _httpClient.GetQuotes([s.Id], false, x.CancellationToken)?.Quotes?.Quote?
                .Select(z => new object[] { z.Symbol, z.Bid ?? double.NaN, z.BidSize, z.Ask ?? double.NaN, z.AskSize, z.Last ?? double.NaN, z.Volume }),
            (Resources.Symbol, ComparingType.String), ("Bid", ComparingType.Double), ("Bid size", ComparingType.Double),
            ("Ask", ComparingType.Double), ("Ask size", ComparingType.Double), ("Last", ComparingType.Double), ("Volume", ComparingType.Double));

        private Report GetOptionsExpirationsReport(ReportRequestParameters x) => SymbolReport(x,
            s => Expirations(s, x).Select(d => new object[] { d }),
            ("Expiration", ComparingType.DateTime));

        private Report GetOptionsChainReport(ReportRequestParameters x) => SymbolReport(x,
            s => Chains(s, x).Select(o => new object[] { o.Symbol, o.ExpirationDate, o.Strike, o.OptionType, o.Description }),
            (Resources.Symbol, ComparingType.String), ("Expiration", ComparingType.DateTime), ("Strike", ComparingType.Double),
            ("Option type", ComparingType.String), ("Description", ComparingType.String));

        private Report GetOptionsStrikesReport(ReportRequestParameters x) => SymbolReport(x,
            s => Chains(s, x).Select(o => (o.ExpirationDate, o.Strike)).Distinct().Select(o => new object[] { o.ExpirationDate, o.Strike }),
            ("Expiration", ComparingType.DateTime), ("Strike", ComparingType.Double));

        private IEnumerable<DateTime> Expirations(Symbol s, ReportRequestParameters x)
            => _httpClient.GetOptionExpirations(s.Id, token: x.CancellationToken)?.Expirations?.Date ?? [];

        private IEnumerable<RestApi.Models.MarketData.Symbols.Option> Chains(Symbol s, ReportRequestParameters x)
            => Expirations(s, x).SelectMany(d => _httpClient.GetOptionChain(s.Id, d, token: x.CancellationToken)?.Options?.Option ?? []);

        /// <summary>The market's days of the current month (the symbol chooses nothing: the calendar is the market's).</summary>
        private Report GetCalendarReport(ReportRequestParameters x) => SymbolReport(x,
            _ => _httpClient.GetMarketCalendar(DateTime.UtcNow.Year, DateTime.UtcNow.Month, x.CancellationToken)?.Calendar?.Days?.Day?
                .Select(d => new object[] { d.Date, d.Status, d.Description }),
            ("Date", ComparingType.String), (Resources.Status, ComparingType.String), ("Description", ComparingType.String));

        private Report GetTimeSalesHistoryReport(ReportRequestParameters x) => TimeSalesReport(x, Period.MIN1);

        private Report GetTickHistoryReport(ReportRequestParameters x) => TimeSalesReport(x, Period.TICK1);

        /// <summary>Time and sales of the symbol at the period's interval, back as far as the mode allows one-minute data.</summary>
        private Report TimeSalesReport(ReportRequestParameters x, Period period) => SymbolReport(x,
            s => RestClient.GetTimeSales(restClient, s.Id, GetPeriod(period),
                    TimeZoneInfo.ConvertTimeFromUtc(DateTime.UtcNow - GetPeriod(Period.MIN1, timeSalesSessionFilter), exchangeTimeZone),
                    TimeZoneInfo.ConvertTimeFromUtc(DateTime.UtcNow, exchangeTimeZone), timeSalesSessionFilter, x.CancellationToken)?.Series?.Data?
                .Select(d => new object[] { DateTimeOffset.FromUnixTimeMilliseconds(d.TimeStamp).UtcDateTime, period == Period.TICK1 ? d.Price : d.Close, d.Volume }),
            (Resources.Time, ComparingType.DateTime), (Resources.Price, ComparingType.Double), ("Volume", ComparingType.Double));

        private Report GetCorporateCalendarReport(ReportRequestParameters x) => SymbolReport(x,
            s => _httpClient.GetCorporateCalendars([s.Id], x.CancellationToken)?.SelectMany(r => r.Results ?? [])
                .SelectMany(r => (r.Tables?.CorporateCalendars ?? []).Select(c => new object[]
                {
                    r.Type, r.Id, c.CompanyId, c.BeginDateTime, c.EndFateTime, c.EventType, c.EstimatedDateForNextEvent, c.Event,
                    c.EventFiscalYear, c.EventStatus, c.TimeZone
                })),
            (Resources.Type, ComparingType.String), (Resources.Id, ComparingType.String), ("Company id", ComparingType.String),
            ("Begin", ComparingType.String), ("End", ComparingType.String), ("Event type", ComparingType.Int),
            ("Estimated date for next event", ComparingType.String), ("Event", ComparingType.String), ("Fiscal year", ComparingType.Int),
            ("Event status", ComparingType.String), ("Time zone", ComparingType.String));

        /// <summary>The symbol's daily bars of the past year (the part's daily history call).</summary>
        private Report HistoricalReport(ReportRequestParameters x, Func<Day, object[]> row, params (string Name, ComparingType Type)[] columns) => SymbolReport(x,
            s => _httpClient.GetHistoricalQuotes(s.Id, GetPeriod(Period.DAY1), DateTime.UtcNow.Date.AddYears(-1), DateTime.UtcNow.Date, x.CancellationToken)?.History?.Day?
                .Select(row), columns);

        private Report GetHistoricalPricingReport(ReportRequestParameters x) => HistoricalReport(x,
            d => [d.Date, d.Open, d.High, d.Low, d.Close, d.Volume],
            ("Date", ComparingType.DateTime), ("Open", ComparingType.Double), ("High", ComparingType.Double), ("Low", ComparingType.Double),
            ("Close", ComparingType.Double), ("Volume", ComparingType.Double));

        /// <summary>The symbol's closing price of each day.</summary>
        private Report GetHistoricalPriceReport(ReportRequestParameters x) => HistoricalReport(x,
            d => [d.Date, d.Close],
            ("Date", ComparingType.DateTime), (Resources.Price, ComparingType.Double));

        /// <summary>The valuation ratios of each result of the fundamentals ratios reply.</summary>
        private Report GetCorporateFundamentalsReport(ReportRequestParameters x) => SymbolReport(x,
            s => _httpClient.GetRatios([s.Id], x.CancellationToken)?.SelectMany(r => r.Results ?? [])
                .Where(r => r.Tables?.ValuationRatios != null)
                .Select(r => (r, v: r.Tables.ValuationRatios))
                .Select(z => new object[]
                {
                    z.r.Type, z.r.Id, z.v.share_class_id, z.v.as_of_date, (double)z.v.p_e_ratio, (double)z.v.forward_p_e_ratio, (double)z.v.p_b_ratio,
                    (double)z.v.p_s_ratio, (double)z.v.p_c_f_ratio, (double)z.v.dividend_yield, (double)z.v.earning_yield, (double)z.v.payout_ratio,
                    (double)z.v.book_value_per_share, (double)z.v.sales_per_share
                }),
            (Resources.Type, ComparingType.String), (Resources.Id, ComparingType.String), ("Share class id", ComparingType.String),
            ("As of date", ComparingType.String), ("P/E ratio", ComparingType.Double), ("Forward P/E ratio", ComparingType.Double),
            ("P/B ratio", ComparingType.Double), ("P/S ratio", ComparingType.Double), ("P/CF ratio", ComparingType.Double),
            ("Dividend yield", ComparingType.Double), ("Earning yield", ComparingType.Double), ("Payout ratio", ComparingType.Double),
            ("Book value per share", ComparingType.Double), ("Sales per share", ComparingType.Double));

        /// <summary>The corporate actions of each result: its stock splits, then its merger or acquisition.</summary>
        private Report GetCorporateEventsReport(ReportRequestParameters x) => SymbolReport(x,
            s => _httpClient.GetCorporateActions([s.Id], x.CancellationToken)?.SelectMany(r => r.Results ?? [])
                .Where(r => r.Tables != null)
                .SelectMany(r => (r.Tables.StockSplits?.Values ?? Enumerable.Empty<StockSplit>())
                    .Select(p => new object[] { "stock_splits", p.ShareClassId, p.ExDate, p.SplitFrom, p.SplitTo, p.AdjustmentFactor, null, null, null, p.SplitType })
                    .Concat(r.Tables.MergersAndAcquisitions is { } m
                        ? [new object[] { "mergers_and_acquisitions", m.AcquiredCompanyId, m.EffectiveDate, null, null, null, m.ParentCompanyId, m.CashAmount, m.CurrencyId, m.Notes }]
                        : [])),
            (Resources.Type, ComparingType.String), (Resources.Id, ComparingType.String), ("Date", ComparingType.String),
            ("Split from", ComparingType.Double), ("Split to", ComparingType.Double), ("Adjustment factor", ComparingType.Double),
            ("Parent company id", ComparingType.String), ("Cash amount", ComparingType.Double), ("Currency", ComparingType.String),
            ("Description", ComparingType.String));

        /// <summary>The ids the fundamentals reply gives the symbol: the type and id of each result.</summary>
        private static Report IdsReport<T>(ReportRequestParameters x, Func<Symbol, FundamentalReportRootObject<T>[]> reply) => SymbolReport(x,
            s => reply(s)?.SelectMany(r => (r.Results ?? []).Select(z => new object[] { r.Request, z.Type, z.Id })),
            (Resources.Symbol, ComparingType.String), (Resources.Type, ComparingType.String), (Resources.Id, ComparingType.String));

        private Report GetCorporateCalendarIdsReport(ReportRequestParameters x) => IdsReport(x, s => _httpClient.GetCorporateCalendars([s.Id], x.CancellationToken));
        private Report GetCorporateFundamentalsIdReport(ReportRequestParameters x) => IdsReport(x, s => _httpClient.GetRatios([s.Id], x.CancellationToken));
        private Report GetCorporateEventsIdsReport(ReportRequestParameters x) => IdsReport(x, s => _httpClient.GetCorporateActions([s.Id], x.CancellationToken));

        private static Report Absent(string name) => throw new NotSupportedException("{" + name + "}: this report's builder is not in this build");

        private Report GetProductionTypeReport(ReportRequestParameters x) => Absent(nameof(GetProductionTypeReport));
        private Report GetStatusReport(ReportRequestParameters x) => Absent(nameof(GetStatusReport));
        private Report GetCorporateCalendarChangesReport(ReportRequestParameters x) => Absent(nameof(GetCorporateCalendarChangesReport));
        private Report GetCorporateFundamentalsChangesReport(ReportRequestParameters x) => Absent(nameof(GetCorporateFundamentalsChangesReport));
        private Report GetCorporateEventsChangesReport(ReportRequestParameters x) => Absent(nameof(GetCorporateEventsChangesReport));
    }
}

namespace ElraZo.RestApi
{
    /// <summary>The account calls and rows the account reports of ElraZo.Reports name (the part's REST calls under them).</summary>
    internal static class AccountReportCalls
    {
        /// <summary>A page of the account's history events of the type.</summary>
        internal static HistoryRootObject GetHistoryAccount(this HttpClient client, string accountId, string eventType, DateTime start, DateTime end, int page, int limit, CancellationToken token)
            => client.GetHistory(accountId, eventType, start, end, limit, page, token);

        /// <summary>A page of the account's closed positions (gain/loss).</summary>
        internal static GainLossRootObject GetHistoryAccount(this HttpClient client, string accountId, DateTime start, DateTime end, int page, int limit, CancellationToken token)
            => client.GetGainLoss(accountId, start, end, limit, page, token);

        /// <summary>An execution row: amount, type, price, quantity, symbol, description, time.</summary>
        internal static ReportRow Get(this Event e)
            => new() { Values = [e.Amount, e.Type, e.Trade?.Price, e.Trade?.Quantity, e.Trade?.Symbol, e.Trade?.Description, e.Date] };

        /// <summary>An order row in the columns of the orders report (the reply names no account, type, local status, reason or iteration).</summary>
        internal static ReportRow Get(this Order o) => new()
        {
            Values = [o.Id.ToString(), o.Type, o.Symbol, o.Side, o.Quantity, o.Status, o.Duration, o.Price, o.AvgFillPrice, o.ExecQuantity,
                o.LastFillPrice, o.LastFillQuantity, o.RemainingQuantity, o.CreateDate, o.TransactionDate, o.Class, null, o.StopPrice,
                null, null, null, null]
        };

        internal static ReportRow Get(this ClosedPosition p) => new()
        {
            Values = [p.CloseDate, p.Cost, p.GainLoss, p.GainLossPercent, p.OpenDate, p.Proceeds, p.Quantity, p.Symbol, p.Term]
        };
    }
}
