/*
 * Implements the vendor's order history and report features on top of the shared _httpClient,
 * _accountsIds and _isSandbox state of the partial class. GetOrdersHistory queries each known
 * account's orders, keeps the filled ones updated inside the requested window and wraps them as
 * history messages. GetReportsMetaData advertises three account reports with account and date
 * settings, plus a set of symbol-only reports when _isSandbox is set. GenerateReport routes a
 * request by its integer Id to one builder, falling back to the base vendor for any other Id. The
 * execution and gain/loss builders page through account history 100 records at a time until the
 * response carries no list, a call throws, or cancellation is requested.
 */
using System.Text.Json;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace ElraZo;

public sealed partial class ElraZo : Vendor
{
    /// <summary>
    /// Returns filled orders across every account in _accountsIds, in account order, with no
    /// sorting or de-duplication across accounts. Orders come from the same GetOrders call the
    /// orders report uses, so the window filter runs on the client side after all of an account's
    /// orders are fetched.
    /// </summary>
    public override IList<MessageOrderHistory> GetOrdersHistory(OrdersHistoryRequestParameters parameters)
    {
        // Built up account by account so that a cancellation mid-way can still hand back what was
        // gathered for earlier accounts.
        var lst = new List<MessageOrderHistory>();
        foreach (var accountId in _accountsIds)
        {
            // Checked only between accounts, so a cancelled request returns the filled orders of
            // the accounts already processed, and an in-flight GetOrders call is left to honour
            // the token itself.
            if (parameters.CancellationToken.IsCancellationRequested)
                return lst;
            // The token is passed on as well, so cancellation can also cut a single account's
            // request short.
            var result = _httpClient.GetOrders(accountId, parameters.CancellationToken);
            // Any null step in the response chain skips this account quietly instead of failing
            // the whole history. The conversion may yield null, which the f?.Status check drops
            // before LastUpdateTime is read. Both window ends are inclusive: with From 09:00 and
            // To 17:00, an order last updated at exactly 17:00 is kept and one at 17:00:01 is not.
            if (result?.Orders?.Order != null)
                lst.AddRange(result
                    .Orders
                    .Order
                    .Select(z => BrokerageOrderToTPOpenOrder(z, accountId))
                    .Where(f => f?.Status == OrderStatus.Filled)
                    .Where(d => parameters.From <= d.LastUpdateTime && d.LastUpdateTime <= parameters.To)
                    .Select(s => new MessageOrderHistory(s)));
        }

        
        // Empty when _accountsIds is empty, when every response lacks an order list, or when no
        // order is filled inside the window.
        return lst;
    }

    /// <summary>
    /// Builds a new list on each call, so a change to _isSandbox shows up the next time the
    /// metadata is requested. The token parameter is not read here, because nothing in this method
    /// touches the network.
    /// </summary>
    public override IList<MessageReportType> GetReportsMetaData(CancellationToken token)
    {
        // The first three entries are the account reports, and each one declares the same account,
        // start date and end date settings. Their setting names must match the Resources keys the
        // builders pass to Settings.GetValue, or the builders read default values: a null account
        // gives an empty report, and default dates give DateTime.MinValue.
        var lst = new List<MessageReportType>
                {
                    new()
                    {
                        // Ids are the enum cast to int, the same cast GenerateReport switches on.
                        // Renumbering the enum therefore stays consistent, but an entry added here
                        // without a matching switch arm falls through to base.GenerateReport.
                        Id = (int)ReportTypeId.ExecutionHistoryReport,
                        Name = Resources.OrderExecutions,
                        Parameters = new List<SettingItem>
                                        {
                                            new SettingItemAccount(Resources.Account),
                                            new SettingItemDateTime(Resources.StartDate) { Format = default },
                                            new SettingItemDateTime(Resources.EndDate) { Format = default },
                                        }
                    }, 
                    new()
                    {
                        Id = (int)ReportTypeId.OrdersReport,
                        Name = Resources.AccountOrders,
                        Parameters = new List<SettingItem>
                                    {
                                        new SettingItemAccount(Resources.Account), 
                                        new SettingItemDateTime(Resources.StartDate) { Format = default }, 
                                        new SettingItemDateTime(Resources.EndDate) { Format = default }
                                    }
                    },
                    new()
                    {
                        Id = (int)ReportTypeId.GainLossHistory,
                        Name = Resources.GainLoss,
                        Parameters = new List<SettingItem>
                                    {
                                        new SettingItemAccount(Resources.Account),
                                        new SettingItemDateTime(Resources.StartDate) { Format = default },
                                        new SettingItemDateTime(Resources.EndDate) { Format = default }
                                    }
                    },
                };
        // The symbol-based reports are listed only when _isSandbox is true. Each one declares just
        // a SettingItemSymbol with no account or date range, so any date window those reports use
        // cannot come from settings declared here.
        if (_isSandbox)
            lst.AddRange([
                                new MessageReportType
                                    {
                                        // Every entry below follows the same shape: enum Id, a
                                        // localized name from Resources, and a single symbol
                                        // setting keyed by Resources.Symbol. A new report of this
                                        // kind needs an entry here and a matching arm in
                                        // GenerateReport.
                                        Id = (int)ReportTypeId.TickHistory, 
                                        Name = Resources.TickHistory, 
                                        Parameters = new List<SettingItem>
                                                    {
                                                        new SettingItemSymbol(Resources.Symbol), 
                                                     }
                                    }, 
                                new()
                                    {
                                        Id = (int)ReportTypeId.TimeSalesHistory, 
                                        Name = Resources.TimeSalesHistory, 
                                        Parameters = new List<SettingItem>
                                                    {
                                                        new SettingItemSymbol(Resources.Symbol)
                                                    }
                                    }, 
                                new()
                                    {
                                        Id = (int)ReportTypeId.LookUp, 
                                        Name = Resources.SymbolLookup, 
                                        Parameters = new List<SettingItem>
                                                    {
                                                        new SettingItemSymbol(Resources.Symbol)
                                                    }
                                    }, 
                                new()
                                    {
                                        Id = (int)ReportTypeId.ProductionType, 
                                        Name = Resources.ProductionType, 
                                        Parameters = new List<SettingItem>
                                                    {
                                                        new SettingItemSymbol(Resources.Symbol)
                                                    }
                                    }, 
                                new()
                                    {
                                        Id = (int)ReportTypeId.BooksQuote, 
                                        Name = Resources.BookQuote, 
                                        Parameters = new List<SettingItem>
                                                    {
                                                        new SettingItemSymbol(Resources.Symbol)
                                                    }
                                    }, 
                                new()
                                    {
                                        Id = (int)ReportTypeId.OptionsChain, 
                                        Name = Resources.OptionsChain, 
                                        Parameters = new List<SettingItem>
                                                    {
                                                        new SettingItemSymbol(Resources.Symbol)
                                                    }
                                    }, 
                                new()
                                    {
                                        Id = (int)ReportTypeId.OptionsStrikes, 
                                        Name = Resources.OptionStrikes, 
                                        Parameters = new List<SettingItem>
                                                    {
                                                        new SettingItemSymbol(Resources.Symbol)
                                                    }
                                    }, 
                                new()
                                    {
                                        Id = (int)ReportTypeId.OptionsExpirations, 
                                        Name = Resources.OptionsExpirations, 
                                        Parameters = new List<SettingItem>
                                                    {
                                                        new SettingItemSymbol(Resources.Symbol)
                                                    }
                                    }, 
                                new()
                                    {
                                        Id = (int)ReportTypeId.Status, 
                                        Name = Resources.Status, 
                                        Parameters = new List<SettingItem>
                                                    {
                                                        new SettingItemSymbol(Resources.Symbol)
                                                    }
                                    }, 
                                new()
                                    {
                                        Id = (int)ReportTypeId.Calendar, 
                                        Name = Resources.Calendar, 
                                        Parameters = new List<SettingItem>
                                                    {
                                                        new SettingItemSymbol(Resources.Symbol)
                                                    }
                                    }, 
                                new()
                                    {
                                        Id = (int)ReportTypeId.HistoricalPricingReport, 
                                        Name = Resources.HistoricalPricing, 
                                        Parameters = new List<SettingItem>
                                                    {
                                                        new SettingItemSymbol(Resources.Symbol)
                                                    }
                                    }, 
                                new()
                                    {
                                        Id = (int)ReportTypeId.CorporateCalendarReport, 
                                        Name = Resources.CorporateCalendar, 
                                        Parameters = new List<SettingItem>
                                                    {
                                                        new SettingItemSymbol(Resources.Symbol)
                                                    }
                                    }, 
                                new()
                                    {
                                        Id = (int)ReportTypeId.CorporateFundamentalsReport, 
                                        Name = Resources.CorporateFundamentals, 
                                        Parameters = new List<SettingItem>
                                                    {
                                                        new SettingItemSymbol(Resources.Symbol)
                                                    }
                                    }, 
                                new()
                                    {
                                        Id = (int)ReportTypeId.CorporateEventsReport, 
                                        Name = Resources.CorporateEvents, 
                                        Parameters = new List<SettingItem>
                                                    {
                                                        new SettingItemSymbol(Resources.Symbol)
                                                    }
                                    }, 
                                new()
                                    {
                                        Id = (int)ReportTypeId.CorporateCalendarIds, 
                                        Name = Resources.CorporateCalendarIds, 
                                        Parameters = new List<SettingItem>
                                                    {
                                                        new SettingItemSymbol(Resources.Symbol)
                                                    }
                                    }, 
                                new()
                                    {
                                        Id = (int)ReportTypeId.CorporateCalendarChanges, 
                                        Name = Resources.CorporateCalendarChanges, 
                                        Parameters = new List<SettingItem>
                                                    {
                                                        new SettingItemSymbol(Resources.Symbol)
                                                    }
                                    }, 
                                new()
                                    {
                                        Id = (int)ReportTypeId.CorporateFundamentalsId, 
                                        Name = Resources.CorporateFundamentalsId, 
                                        Parameters = new List<SettingItem>
                                                    {
                                                        new SettingItemSymbol(Resources.Symbol)
                                                    }
                                    }, 
                                new()
                                    {
                                        Id = (int)ReportTypeId.CorporateFundamentalsChanges, 
                                        Name = Resources.CorporateFundamentalsChanges, 
                                        Parameters = new List<SettingItem>
                                                    {
                                                        new SettingItemSymbol(Resources.Symbol)
                                                    }
                                    }, 
                                new()
                                    {
                                        Id = (int)ReportTypeId.CorporateEventsIds, 
                                        Name = Resources.CorporateEventsIds, 
                                        Parameters = new List<SettingItem>
                                                    {
                                                        new SettingItemSymbol(Resources.Symbol)
                                                    }
                                    }, 
                                new()
                                    {
                                        Id = (int)ReportTypeId.CorporateEventsChanges, 
                                        Name = Resources.CorporateEventsChanges, 
                                        Parameters = new List<SettingItem>
                                                    {
                                                        new SettingItemSymbol(Resources.Symbol)
                                                    }
                                    }, 
                                new()
                                    {
                                        Id = (int)ReportTypeId.HistoricalPriceReport, 
                                        Name = Resources.HistoricalPrice, 
                                        Parameters = new List<SettingItem>
                                                    {
                                                        new SettingItemSymbol(Resources.Symbol)
                                                    }
                                    }, 
                            ]);

        // Without the sandbox flag the caller sees only the three account reports.
        return lst;
    }

    /// <summary>
    /// Dispatch looks only at the requested Id and does not check _isSandbox. A sandbox-only Id
    /// received while _isSandbox is false still reaches its builder, because the flag controls
    /// which reports are advertised, not which are served.
    /// </summary>
    public override Report GenerateReport(ReportRequestParameters reportRequestParameters)
    {
        // Each arm passes the whole request through, so builders read their own settings and
        // cancellation token. Any Id without an arm, including zero or a value from another
        // vendor, is handed to base.GenerateReport.
        return reportRequestParameters.ReportType.Id switch
        {
            (int)ReportTypeId.ExecutionHistoryReport => GetExecutionReport(reportRequestParameters),
            (int)ReportTypeId.OrdersReport => GetOrdersReport(reportRequestParameters),
            (int)ReportTypeId.GainLossHistory => GetGainLossHistoryReport(reportRequestParameters),
            (int)ReportTypeId.TickHistory => GetTickHistoryReport(reportRequestParameters),
            (int)ReportTypeId.TimeSalesHistory => GetTimeSalesHistoryReport(reportRequestParameters),
            (int)ReportTypeId.LookUp => GetLookUpReport(reportRequestParameters),
            (int)ReportTypeId.ProductionType => GetProductionTypeReport(reportRequestParameters),
            (int)ReportTypeId.BooksQuote => GetBooksQuoteReport(reportRequestParameters),
            (int)ReportTypeId.OptionsChain => GetOptionsChainReport(reportRequestParameters),
            (int)ReportTypeId.OptionsStrikes => GetOptionsStrikesReport(reportRequestParameters),
            (int)ReportTypeId.OptionsExpirations => GetOptionsExpirationsReport(reportRequestParameters),
            (int)ReportTypeId.Status => GetStatusReport(reportRequestParameters),
            (int)ReportTypeId.Calendar => GetCalendarReport(reportRequestParameters),
            (int)ReportTypeId.HistoricalPricingReport => GetHistoricalPricingReport(reportRequestParameters),
            (int)ReportTypeId.CorporateCalendarReport => GetCorporateCalendarReport(reportRequestParameters),
            (int)ReportTypeId.CorporateFundamentalsReport => GetCorporateFundamentalsReport(reportRequestParameters),
            (int)ReportTypeId.CorporateEventsReport => GetCorporateEventsReport(reportRequestParameters),
            (int)ReportTypeId.CorporateCalendarIds => GetCorporateCalendarIdsReport(reportRequestParameters),
            (int)ReportTypeId.CorporateCalendarChanges => GetCorporateCalendarChangesReport(reportRequestParameters),
            (int)ReportTypeId.CorporateFundamentalsId => GetCorporateFundamentalsIdReport(reportRequestParameters),
            (int)ReportTypeId.CorporateFundamentalsChanges => GetCorporateFundamentalsChangesReport(reportRequestParameters),
            (int)ReportTypeId.CorporateEventsIds => GetCorporateEventsIdsReport(reportRequestParameters),
            (int)ReportTypeId.CorporateEventsChanges => GetCorporateEventsChangesReport(reportRequestParameters),
            (int)ReportTypeId.HistoricalPriceReport => GetHistoricalPriceReport(reportRequestParameters),
            _ => base.GenerateReport(reportRequestParameters)
        };
    }

    /// <summary>
    /// Lists trade events from an account's history between the chosen dates, reading them page by
    /// page. Non-trade events are discarded on the client side, so a page can add fewer than its
    /// size to the report, or none.
    /// </summary>
    private Report GetExecutionReport(ReportRequestParameters x)
    {
        var report = new Report();
        // Settings are looked up by the same Resources keys declared in GetReportsMetaData. With
        // no account chosen, the report comes back with neither columns nor rows.
        var account = x.ReportType.Settings.GetValue<Account>(Resources.Account);
        if (account == null) return report;
        // Read without validation: a start after the end, or default values, are passed straight
        // to the history request.
        var startTime = x.ReportType.Settings.GetValue<DateTime>(Resources.StartDate);
        var endTime = x.ReportType.Settings.GetValue<DateTime>(Resources.EndDate);
        // Columns are declared before any request, so the report keeps its headers even when the
        // first page fails or holds no events.
        report.AddColumn(Resources.Amount, ComparingType.Double);
        report.AddColumn(Resources.Type, ComparingType.String);
        report.AddColumn(Resources.Price, ComparingType.Double);
        report.AddColumn(Resources.Quantity, ComparingType.Double);
        report.AddColumn(Resources.Symbol, ComparingType.String);
        report.AddColumn(Resources.Parameters, ComparingType.String);
        report.AddColumn(Resources.Time, ComparingType.DateTime);
        // Pages are counted from 1 and advanced after each page that carried an event list.
        var page = 1;
        // The loop has no page cap. It ends only through cancellation, a response without an event
        // list, or an exception.
        while (true)
        {
            // Checked once per page, so cancellation returns the rows from the pages already read.
            if (x.CancellationToken.IsCancellationRequested)
                return report;

            try
            {
                // Page size is fixed at 100 and Resources.EventType is passed as the history
                // filter. For example, 250 matching records are read as pages 1, 2 and 3 holding
                // 100, 100 and 50. The loop then asks for page 4 and stops there only if that
                // response has no event list.
                var result = _httpClient.GetHistoryAccount(
                                                            account.Id,
                                                            Resources.EventType,
                                                            startTime,
                                                            endTime,
                                                            page,
                                                            100,
                                                            x.CancellationToken);
                // A missing History or Event is treated as the end of the data, not as an error.
                if (result?.History?.Event == null)
                    return report;
                // Only events whose Type equals Resources.Trade are kept, and each one becomes a
                // row through its own Get.
                report.Rows.AddRange(result.History.Event
                    .Where(f => f.Type == Resources.Trade)
                    .Select(z => z.Get()));
            }
            catch (Exception)
            {
                // Any failure, including one raised by the cancellation token inside the HTTP
                // call, ends paging and returns the rows gathered so far without surfacing the
                // error.
                return report;
            }

            page++;
        }
    }

    /// <summary>
    /// Lists every order the account's GetOrders call returns, with no date filter and no paging.
    /// This differs from GetOrdersHistory, which keeps only filled orders inside a window.
    /// </summary>
    private Report GetOrdersReport(ReportRequestParameters x)
    {
        var report = new Report();
        // A missing account returns an empty report before any network call is made.
        var account = x.ReportType.Settings.GetValue<Account>(Resources.Account);
        if (account == null) return report;
        // Unlike the paged builders, this call is not wrapped in a try block, so an exception
        // thrown here leaves the method.
        var json = _httpClient.GetOrders(account.Id, x.CancellationToken);
        // Columns are added only after orders are known to exist, so an empty or failed response
        // yields a report without headers.
        if (json?.Orders?.Order == null) return report;
        // Each order's Get supplies the row for these columns. A column added or removed here
        // changes the headers those rows are shown under.
        report.AddColumn(Resources.Id, ComparingType.String);
        report.AddColumn(Resources.OrderType, ComparingType.String);
        report.AddColumn(Resources.Symbol, ComparingType.String);
        report.AddColumn(Resources.Side, ComparingType.String);
        report.AddColumn(Resources.Quantity, ComparingType.Double);
        report.AddColumn(Resources.OrderStatus, ComparingType.String);
        report.AddColumn(Resources.Duration, ComparingType.String);
        report.AddColumn(Resources.Price, ComparingType.Double);
        report.AddColumn(Resources.AverageFillPrice, ComparingType.Double);
        report.AddColumn(Resources.ExecutedQuantity, ComparingType.Double);
        report.AddColumn(Resources.LastFillPrice, ComparingType.Double);
        report.AddColumn(Resources.LastFillQuantity, ComparingType.Double);
        report.AddColumn(Resources.RemainingQuantity, ComparingType.Double);
        report.AddColumn(Resources.CreateDate, ComparingType.DateTime);
        report.AddColumn(Resources.TransactionDate, ComparingType.DateTime);
        report.AddColumn(Resources.Class, ComparingType.String);
        report.AddColumn(Resources.Account, ComparingType.String);
        report.AddColumn(Resources.StopPrice, ComparingType.Double);
        report.AddColumn(Resources.Type, ComparingType.String);
        report.AddColumn(Resources.LocalStatus, ComparingType.String);
        report.AddColumn(Resources.Reason, ComparingType.Int);
        report.AddColumn(Resources.Iter, ComparingType.String);
        // Rows is replaced outright rather than appended to, so it holds exactly one row per
        // returned order, in the order the response lists them.
        report.Rows = json?.Orders?.Order
                            .Select(z => z.Get())
                            .ToList();
        // No cancellation check happens here beyond the token passed to GetOrders.
        return report;
    }

    /// <summary>
    /// Lists closed positions with their realized gain or loss between the chosen dates, paged the
    /// same way as the execution report. All closed positions are kept, with no client-side filter.
    /// </summary>
    private Report GetGainLossHistoryReport(ReportRequestParameters x)
    {
        var report = new Report();
        // As in the other account reports, a missing account returns a report with neither columns
        // nor rows.
        var account = x.ReportType.Settings.GetValue<Account>(Resources.Account);
        if (account == null) return report;
        // Both dates are sent to the request unchanged, so the server decides how the window is
        // applied to closed positions.
        var startTime = x.ReportType.Settings.GetValue<DateTime>(Resources.StartDate);
        var endTime = x.ReportType.Settings.GetValue<DateTime>(Resources.EndDate);
        // The headers are fixed before paging starts, so a report whose first page is empty still
        // shows them.
        report.AddColumn(Resources.CloseDate, ComparingType.DateTime);
        report.AddColumn(Resources.Cost, ComparingType.Double);
        report.AddColumn(Resources.Gain, ComparingType.Double);
        report.AddColumn(Resources.GainPercent, ComparingType.Double);
        report.AddColumn(Resources.OpenDate, ComparingType.DateTime);
        report.AddColumn(Resources.Proceeds, ComparingType.Double);
        report.AddColumn(Resources.Quantity, ComparingType.Double);
        report.AddColumn(Resources.Symbol, ComparingType.String);
        report.AddColumn(Resources.Term, ComparingType.Int);
        // Paging starts at page 1 and moves forward one page per successful response.
        var page = 1;
        while (true)
        {
            // Cancellation is checked before each page, so it returns whatever earlier pages
            // produced.
            if (x.CancellationToken.IsCancellationRequested)
                return report;

            try
            {
                // This GetHistoryAccount overload takes no event type and uses the same page size
                // of 100. Its result exposes GainLoss rather than History.
                var result = _httpClient.GetHistoryAccount(
                                                            account.Id,
                                                            startTime,
                                                            endTime,
                                                            page,
                                                            100,
                                                            x.CancellationToken);
                // A response with no closed-position list is taken as the last page.
                if (result?.GainLoss?.ClosedPosition == null)
                    return report;
                // Every closed position on the page becomes a row through its Get, with no
                // filtering.
                report.Rows.AddRange(result.GainLoss.ClosedPosition.Select(z => z.Get()));
            }
            catch (Exception)
            {
                // Errors end paging silently, so a failure on page 3 still returns the rows from
                // pages 1 and 2.
                return report;
            }

            // The next iteration requests the following page and keeps going until one of the
            // exits above is reached.
            page++;
        }
    }
}
