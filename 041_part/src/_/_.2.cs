/*
 * Turns account, contract and order queries into POST calls. Every method asks Build for a URL
 * from the HTTP method, a path string taken from S and the current UTC time. It then passes that
 * URL to a generic base-class helper, together with a parameter dictionary or a request object
 * where one is needed. Failures come back through an out error string or a result's Error field.
 * History and order-list queries come in pairs: a protected method fetches one page, and an
 * override runs a base paging helper on a task with that method as the page callback, 50 rows per
 * page.
 */
#nullable  enable
using 낰;

using System.Threading;
using System.Threading.Tasks;

using HuobiGlobalFullVendor.API;
using TradingPlatform.BusinessLayer;

using static 냝냹;

using S = a.az;

namespace 낣;

/// <summary>
/// The primary constructor passes context straight to the base client and declares no fields, so
/// each call depends only on its arguments and on the base.
/// </summary>
class 낣냸(낣냜 context) : 낰.SwapRestClient(context)
{
    #region Methods

    /// <summary>
    /// Sends no parameters; only the path and the current time go into the URL.
    /// </summary>
    internal override 낰.낰냏[] 냎(CancellationToken ct, out string? error)
    {
        var url = Build(System.Net.Http.HttpMethod.Post, S.낭낛(), Core.Instance.TimeUtils.DateTimeUtcNow);

        return 낒<낰.낰냏[]>(url, ct, out error);
    }

    /// <summary>
    /// The leverage rate is sent exactly as given, next to the symbol's ContractCode, with no range
    /// check in this method.
    /// </summary>
    internal override 낰.낰냌 낿(낣냗 symbol, int leverageRate, CancellationToken ct, out string? error)
    {
        var parameters = new System.Collections.Generic.Dictionary<string, object>
        {
            [S.낭냴()] = symbol.ContractCode,
            [S.낭냖()] = leverageRate,
        };

        var url = Build(System.Net.Http.HttpMethod.Post, S.낭냫(), Core.Instance.TimeUtils.DateTimeUtcNow);

        return 낿<낰.낰냌>(url, parameters, ct, out error);
    }

    internal override 낣넏[] 넌(CancellationToken ct, out string? error)
    {
        var url = Build(System.Net.Http.HttpMethod.Post, S.낭넀(), Core.Instance.TimeUtils.DateTimeUtcNow);

        return 낒<낣넏[]>(url, ct, out error);
    }

    internal override 낰.낰냙[] 냶(CancellationToken ct, out string? error)
    {
        var url = Build(System.Net.Http.HttpMethod.Post, S.낭냹(), Core.Instance.TimeUtils.DateTimeUtcNow);

        return 낒<낰.낰냙[]>(url, ct, out error);
    }

    /// <summary>
    /// Fetches a single page. Page size, contract code and page number travel in the dictionary,
    /// and both page values are short, so numbers above 32767 can't be requested.
    /// </summary>
    protected 낣넑<낰.낰냊<낰.낰넀>> 낿(
        낣냗 symbol, short page, short pageSize, CancellationToken ct)
    {
        var parameters = new System.Collections.Generic.Dictionary<string, object>
        {
            [S.낭남()] = pageSize,
            [S.낭냴()] = symbol.ContractCode,
            [S.낭낺()] = page,
        };

        var url = Build(System.Net.Http.HttpMethod.Post, S.낭넉(), Core.Instance.TimeUtils.DateTimeUtcNow);

        return 낿<낰.낰냊<낰.낰넀>>(url, parameters, ct);
    }

    /// <summary>
    /// The error and limits out values are local to the lambda and are copied into the result, so
    /// the caller gets items, error and limits together from one awaited task.
    /// </summary>
    internal override Task<낰.낰낯<낰.낰넀[]>> 낿(
        낣냗 symbol, CancellationToken ct)
    {
        return Task.Run(() =>
        {
            // The callback captures symbol and ct, so only the page number changes between calls;
            // each call asks for 50 rows.
            var items = 낿<낰.낰넀, 낰.낰냊<낰.낰넀>>(
                (short page) => 낿(symbol, page, 50, ct),

                ct,
                out var error, out var limits);

            return new 낰.낰낯<낰.낰넀[]> { Error = error, Items = items, Limits = limits };
        });
    }

    /// <summary>
    /// Same shape as the page method above but with its own path and the 낰넉 row type.
    /// </summary>
    protected 낣넑<낰.낰냊<낰.낰넉>> 낒(
        낣냗 symbol, short page, short pageSize, CancellationToken ct)
    {
        var parameters = new System.Collections.Generic.Dictionary<string, object>
        {
            [S.낭남()] = pageSize,
            [S.낭냴()] = symbol.ContractCode,
            [S.낭낺()] = page,
        };

        var url = Build(System.Net.Http.HttpMethod.Post, S.낭낥(), Core.Instance.TimeUtils.DateTimeUtcNow);

        return 낿<낰.낰냊<낰.낰넉>>(url, parameters, ct);
    }

    internal override Task<낰.낰낯<낰.낰넉[]>> 낒(
        낣냗 symbol, CancellationToken ct)
    {
        return Task.Run(() =>
        {
            var items = 낿<낰.낰넉, 낰.낰냊<낰.낰넉>>(
                (short page) => 낒(symbol, page, 50, ct),

                ct,
                out var error, out var limits);

            return new 낰.낰낯<낰.낰넉[]> { Error = error, Items = items, Limits = limits };
        });
    }

    /// <summary>
    /// (int)type sends the enum's numeric value rather than its name; days and the page values are
    /// passed without checks.
    /// </summary>
    protected 낣넑<낰.낰냛<낣냮>> 낿(
        낣냗 symbol, HoubiGlobalDirevativeTradeTransactionType type, int days, short page, short pageSize, CancellationToken ct)
    {
        var parameters = new System.Collections.Generic.Dictionary<string, object>
        {
            [S.낭남()] = pageSize,
            [S.낭낽()] = (int)type,
            [S.낭냵()] = days,
            [S.낭냴()] = symbol.ContractCode,
            [S.낭낺()] = page,
        };

        var url = Build(System.Net.Http.HttpMethod.Post, S.낭낼(), Core.Instance.TimeUtils.DateTimeUtcNow);

        return 낿<낰.낰냛<낣냮>>(url, parameters, ct);
    }

    internal override Task<낰.낰낯<낣냮[]>> 낿(
        낣냗 symbol, HoubiGlobalDirevativeTradeTransactionType type, int days, CancellationToken ct)
    {
        return Task.Run(() =>
        {
            // Row and page types differ from the other wrappers (낣냮 inside 낰냛), but the 50-row
            // callback pattern is the same.
            var items = 낿<낣냮, 낰.낰냛<낣냮>>(
                (short page) => 낿(symbol, type, days, page, 50, ct),

                ct,
                out var error, out var limits);

            return new 낰.낰낯<낣냮[]> { Error = error, Items = items, Limits = limits };
        });
    }

    /// <summary>
    /// Two fields are fixed at 0 and one at a constant from S, so callers choose only the symbol,
    /// days and page. For example, days 7 and page 2 send page size, 0, 0, the constant, 7, the
    /// contract code and 2.
    /// </summary>
    protected 낣넑<낰.낰냊<낰.낰넀>> 낿(
        낣냗 symbol, int days, short page, short pageSize, CancellationToken ct)
    {
        var parameters = new System.Collections.Generic.Dictionary<string, object>
        {
            [S.낭남()] = pageSize,
            [S.낭낽()] = 0,
            [S.낭넁()] = 0,
            [S.낭넏()] = S.낭냧(),
            [S.낭냵()] = days,
            [S.낭냴()] = symbol.ContractCode,
            [S.낭낺()] = page,
        };

        var url = Build(System.Net.Http.HttpMethod.Post, S.낭냥(), Core.Instance.TimeUtils.DateTimeUtcNow);

        return 낿<낰.낰냊<낰.낰넀>>(url, parameters, ct);
    }

    internal override Task<낰.낰낯<낰.낰넀[]>> 낿(
        낣냗 symbol, int days, CancellationToken ct)
    {
        return Task.Run(() =>
        {
            var items = 낿<낰.낰넀, 낰.낰냊<낰.낰넀>>(
                (short page) => 낿(symbol, days, page, 50, ct),

                ct,
                out var error, out var limits);

            return new 낰.낰낯<낰.낰넀[]> { Error = error, Items = items, Limits = limits };
        });
    }

    /// <summary>
    /// Differs from the overload above by omitting the 낭넁 zero field, using S.낭넑() as the constant,
    /// and calling its own path with 낰넉 rows.
    /// </summary>
    protected 낣넑<낰.낰냊<낰.낰넉>> 낒(
        낣냗 symbol, int days, short page, short pageSize, CancellationToken ct)
    {
        var parameters = new System.Collections.Generic.Dictionary<string, object>
        {
            [S.낭남()] = pageSize,
            [S.낭낽()] = 0,
            [S.낭넏()] = S.낭넑(),
            [S.낭냵()] = days,
            [S.낭냴()] = symbol.ContractCode,
            [S.낭낺()] = page,
        };

        var url = Build(System.Net.Http.HttpMethod.Post, S.낭냽(), Core.Instance.TimeUtils.DateTimeUtcNow);

        return 낿<낰.낰냊<낰.낰넉>>(url, parameters, ct);
    }

    internal override Task<낰.낰낯<낰.낰넉[]>> 낒(
        낣냗 symbol, int days, CancellationToken ct)
    {
        return Task.Run(() =>
        {
            var items = 낿<낰.낰넉, 낰.낰냊<낰.낰넉>>(
                (short page) => 낒(symbol, days, page, 50, ct),

                ct,
                out var error, out var limits);

            return new 낰.낰낯<낰.낰넉[]> { Error = error, Items = items, Limits = limits };
        });
    }

    /// <summary>
    /// The request object itself is passed to the helper instead of a dictionary; 낒 and 낭 below do
    /// the same with their own paths.
    /// </summary>
    internal override 낰.낰나 낿(낰.낰냢 request, CancellationToken ct, out string? error)
    {
        var url = Build(System.Net.Http.HttpMethod.Post, S.낭낝(), Core.Instance.TimeUtils.DateTimeUtcNow);

        return 낿<낰.낰나>(url, request, ct, out error);
    }

    /// <summary>
    /// Both overloads send only the order's ContractCode and OrderId; the order's type picks the
    /// overload, and each overload has its own path.
    /// </summary>
    internal override 낰.낰냑 낿(낰.낰넀 order, CancellationToken ct, out string? error)
    {
        var parameters = new System.Collections.Generic.Dictionary<string, object>
        {
            [S.낭냴()] = order.ContractCode,
            [S.낭낕()] = order.OrderId,
        };

        var url = Build(System.Net.Http.HttpMethod.Post, S.낭낹(), Core.Instance.TimeUtils.DateTimeUtcNow);

        return 낿<낰.낰냑>(url, parameters, ct, out error);
    }

    internal override 낰.낰냑 낿(낰.낰넉 order, CancellationToken ct, out string? error)
    {
        var parameters = new System.Collections.Generic.Dictionary<string, object>
        {
            [S.낭냴()] = order.ContractCode,
            [S.낭낕()] = order.OrderId,
        };

        var url = Build(System.Net.Http.HttpMethod.Post, S.낭내(), Core.Instance.TimeUtils.DateTimeUtcNow);

        return 낿<낰.낰냑>(url, parameters, ct, out error);
    }

    internal override 낰.낰나 낒(낰.낰냢 request, CancellationToken ct, out string? error)
    {
        var url = Build(System.Net.Http.HttpMethod.Post, S.낭낯(), Core.Instance.TimeUtils.DateTimeUtcNow);

        return 낿<낰.낰나>(url, request, ct, out error);
    }

    internal override 낰.낰나 낭(낰.낰냢 request, CancellationToken ct, out string? error)
    {
        var url = Build(System.Net.Http.HttpMethod.Post, S.낭낪(), Core.Instance.TimeUtils.DateTimeUtcNow);

        return 낿<낰.낰나>(url, request, ct, out error);
    }

    #endregion
}
