/*
 * Base class for algorithms that mirror a parent's trading onto follower connections. It bundles
 * the bot context, its logger, a buffered request processor and a one-second timer, and it runs
 * the processor and timer only while the context is active. Shared helpers cancel orders by
 * symbol, account or both, round prices to the tick size, carry over extra order settings and
 * format requests for logs. A per-dependency cache of closed position ids, kept under a lock,
 * hides those positions from TryFindPosition until the bot is deactivated, which clears the cache.
 */
using System.Text;
using LocalCopyTradingPanel.BusinessLayer.Logging;
using LocalCopyTradingPanel.Misc.Extensions;
using LocalCopyTradingPanel.Misc.Utils;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace LocalCopyTradingPanel.BusinessLayer.Algorithms;

internal abstract class CopyTradingAlgorithm : IDisposable
{
    /// <summary>
    /// Period in milliseconds, so while active the timer first fires one second after starting and
    /// then once a second.
    /// </summary>
    private const long TIMER_PERIOD = 1000;

    protected readonly ICopyTradingBotContext Context;
    protected readonly ILocalCopyLogger Logger;
    protected readonly ActionBufferedProcessor RequestProcessor;
    protected readonly ParallelOptions ParallelOptions;

    private readonly Timer timer;
    /// <summary>
    /// Setting names treated as core order fields and left out when extra order settings are
    /// carried over; matching is by exact, case-sensitive name.
    /// </summary>
    private static readonly string[] mainOrderProperties =
    {
        "Time in force",
        "Expiration",
        "Side",
        "Quantity",
        "Price",
        "TriggerPrice",
        "TrailOffset",
        "Comment",
        "Total",
        "Balance percent"
    };

    /// <summary>
    /// Maps each dependency to the UniqueIds of positions this algorithm has already closed; every
    /// read, write and clear takes closedPositionsCacheLocker.
    /// </summary>
    private readonly Dictionary<LocalCopyTradingDependency, HashSet<string>> closedPositionsCache = new();
    private readonly Lock closedPositionsCacheLocker = new();

    public virtual Connection ParentConnection { get; set; }

    internal event EventHandler DeactivationRequired;

    protected CopyTradingAlgorithm(ICopyTradingBotContext context)
    {
        Context = context;
        Logger = context.Logger;

        RequestProcessor = new ActionBufferedProcessor();
        // Limits parallel work to the number of logical processors; the field is protected so
        // derived algorithms can use it.
        ParallelOptions = new ParallelOptions { MaxDegreeOfParallelism = Environment.ProcessorCount };

        // A Timer built with only a callback does not start, so no callback runs until Initialize
        // or OnActiveChanged sets its period.
        timer = new Timer(OnTimerCallback!);
    }

    public virtual void Initialize()
    {
        // Starts nothing if the context is inactive; OnActiveChanged starts the processor and
        // timer when activation comes later.
        if (Context.IsActive)
        {
            RequestProcessor.Start();
            timer.Change(TIMER_PERIOD, TIMER_PERIOD);
        }
    }

    public virtual void OnActiveChanged()
    {
        if (Context.IsActive)
        {
            RequestProcessor.Start();
            timer.Change(TIMER_PERIOD, TIMER_PERIOD);
        }
        else
        {
            RequestProcessor.Stop();
            timer.Change(Timeout.Infinite, Timeout.Infinite);

            // Clearing the cache means that after reactivation TryFindPosition no longer skips
            // positions that were marked as closed in the earlier run.
            using (closedPositionsCacheLocker.EnterScope())
            {
                closedPositionsCache.Clear();
            }
        }
    }

    /// <summary>
    /// The request processor is stopped and the timer is disposed here.
    /// </summary>
    public virtual void Dispose()
    {
        RequestProcessor.Stop();
        timer.Dispose();
    }

    protected virtual void OnTimerCallback(object state)
    {
    }

    protected void HandleCancelAllOpenOrdersOnSymbolRequest(
        LocalCopyTradingDependency dependency,
        CancelAllOpenOrdersRequests.CancelAllOpenOrdersOnSymbolRequest parameters)
    {
        // The dependency's symbol mapping comes first; the lookup by raw symbol id on the
        // follower's connection is only a fallback.
        if (!dependency.TryGetMappedSymbol(parameters.SymbolComplexIdentifier, out Symbol symbol))
        {
            symbol = Core.Instance.GetSymbol(new GetSymbolRequestParameters
            {
                SymbolId = parameters.SymbolComplexIdentifier.SymbolId
            }, connectionId: dependency.ConnectionId);
        }

        // Throws instead of skipping, so the caller must deal with a symbol that is not found, and
        // nothing is logged in that case.
        if (symbol == null)
        {
            throw new InvalidOperationException("Can't find symbol for parent symbol " + parameters.SymbolComplexIdentifier.SymbolId);
        }

        // Cancels by symbol alone, with no account filter, unlike the symbol-and-account variant
        // below.
        Core.Instance.AdvancedTradingOperations.CancelOrders(symbol, GetSendingSource());

        Logger.LogTrading(dependency.Connection?.Name, LocalCopyTradingDependency.FormatRequest(parameters));
    }

    protected void HandleCancelAllOpenOrdersOnAccountRequest(
        LocalCopyTradingDependency dependency,
        CancelAllOpenOrdersRequests.CancelAllOpenOrdersOnAccountRequest parameters)
    {
        // Uses the dependency's account directly, so no symbol lookup is needed and no
        // symbol-not-found error can occur.
        Core.Instance.AdvancedTradingOperations.CancelOrders(dependency.Account, GetSendingSource());

        Logger.LogTrading(dependency.Connection?.Name, LocalCopyTradingDependency.FormatRequest(parameters));
    }

    protected void HandleCancelAllOpenOrdersOnSymbolAndAccountRequest(
        LocalCopyTradingDependency dependency,
        CancelAllOpenOrdersRequests.CancelAllOpenOrdersOnSymbolAndAccountRequest parameters)
    {
        // As in the symbol-only variant, the fallback lookup is scoped to the follower's
        // connection id.
        if (!dependency.TryGetMappedSymbol(parameters.SymbolComplexIdentifier, out Symbol symbol))
        {
            symbol = Core.Instance.GetSymbol(new GetSymbolRequestParameters
            {
                SymbolId = parameters.SymbolComplexIdentifier.SymbolId,
                SendingSource = GetSendingSource()
            }, connectionId: dependency.ConnectionId);
        }

        if (symbol == null)
        {
            // The message shows the whole complex identifier, not only its SymbolId.
            throw new InvalidOperationException($"Can't find symbol with id = {parameters.SymbolComplexIdentifier}");
        }

        Core.Instance.AdvancedTradingOperations.CancelOrders(symbol, dependency.Account, GetSendingSource());

        Logger.LogTrading(dependency.Connection?.Name, LocalCopyTradingDependency.FormatRequest(parameters));
    }

    /// <summary>
    /// Changes the request in place: price, trigger price and any absolute-price brackets are moved
    /// onto the symbol's tick grid.
    /// </summary>
    protected static void RoundPricesToTickSize(OrderRequestParameters requestParameters)
    {
        void ProcessBrackets(IList<SlTpHolder> brackets)
        {
            if (brackets == null)
            {
                return;
            }

            for (int i = 0; i < brackets.Count; i++)
            {
                SlTpHolder bracket = brackets[i];

                // Only brackets measured as a currency price are rounded; brackets in any other
                // measurement are left as they are.
                if (bracket.PriceMeasurement == PriceMeasurement.CurrencyValue)
                {
                    double newPrice = requestParameters.Symbol.RoundPriceToTickSize(bracket.Price);

                    // A new holder is built through the SL or TP factory, keeping quantity,
                    // percentage and, for stop losses, the trailing flag; the TP factory takes no
                    // trailing flag.
                    brackets[i] = bracket.Type == CloseOrderType.StopLoss
                        ? SlTpHolder.CreateSL(newPrice, bracket.PriceMeasurement, bracket.IsTrailing, bracket.Quantity, bracket.QuantityPercentage)
                        : SlTpHolder.CreateTP(newPrice, bracket.PriceMeasurement, bracket.Quantity, bracket.QuantityPercentage);
                }
            }
        }

        // A price that is NaN or default counts as unset and is not rounded, so an unused field is
        // not changed into a tick value.
        if (!requestParameters.Price.IsNanOrDefault())
        {
            requestParameters.Price = requestParameters.Symbol.RoundPriceToTickSize(requestParameters.Price);
        }

        if (!requestParameters.TriggerPrice.IsNanOrDefault())
        {
            requestParameters.TriggerPrice = requestParameters.Symbol.RoundPriceToTickSize(requestParameters.TriggerPrice);
        }

        ProcessBrackets(requestParameters.StopLossItems);
        ProcessBrackets(requestParameters.TakeProfitItems);
    }

    protected void UpdateAdditionalParameters(
        OrderRequestParameters parentRequest,
        OrderRequestParameters currentRequest)
    {
        // With no order type there is no settings list, so the follower keeps whatever
        // AdditionalParameters it already had.
        if (currentRequest.OrderType == null)
        {
            return;
        }

        // The follower's own order type supplies the settings list, so only settings that type
        // defines can receive values from the parent.
        IList<SettingItem> orderTypeSettings = currentRequest.OrderType.GetOrderSettings(currentRequest, new FormatSettings
        {
            DisplayQuantityInLots = true,
        });

        List<SettingItem> additionalSettings = orderTypeSettings
            .Where(s => Array.IndexOf(mainOrderProperties, s.Name) < 0)
            .ToList();

        // Values from the parent's additional parameters are applied onto the filtered follower
        // settings before the list replaces the follower's.
        additionalSettings.UpdateValues(parentRequest.AdditionalParameters);

        currentRequest.AdditionalParameters = additionalSettings;
    }

    protected static string FormatRequest(RequestParameters request)
    {
        // Known request types get a readable verb, and any other type falls back to its enum name,
        // for example "Order placed (…)" for a PlaceOrder.
        var sb = new StringBuilder(request.Type switch
        {
            RequestType.PlaceOrder => "Order placed",
            RequestType.ModifyOrder => "Order modified",
            RequestType.CancelOrder => "Order cancelled",
            RequestType.ClosePosition => "Position closed",
            _ => request.Type.ToString(),
        });

        // The switch takes the first case that fits, so the modify case comes before the general
        // order case; other request types get no details in brackets.
        switch (request)
        {
            case ModifyOrderRequestParameters modifyOrderRequestParameters:
                sb.Append($" ({modifyOrderRequestParameters.Format()})");
                break;

            case OrderRequestParameters orderRequestParameters:
                sb.Append($" ({orderRequestParameters.Format()})");
                break;

            case CancelOrderRequestParameters cancelOrderRequestParameters:
                sb.Append($" ({cancelOrderRequestParameters.Order.Format()})");
                break;
        }

        return sb.ToString();
    }

    protected bool TryFindPosition(
        LocalCopyTradingDependency dependency,
        Symbol symbol,
        Side side,
        out Position position)
    {
        // Returns the first open position on the follower connection with the same symbol, account
        // and side; positions this algorithm already closed are skipped even while the connection
        // still lists them.
        position = dependency.Connection.BusinessObjects.Positions.FirstOrDefault(p =>
            p.Symbol.IsSameAs(symbol)
            && p.Account.Equals(dependency.Account)
            && p.Side == side
            && !IsClosedPosition(dependency, p));

        return position != null;
    }

    private bool IsClosedPosition(LocalCopyTradingDependency dependency, Position position)
    {
        using (closedPositionsCacheLocker.EnterScope())
        {
            return closedPositionsCache.TryGetValue(dependency, out HashSet<string> ids)
                   && ids.Contains(position.UniqueId);
        }
    }

    protected void CacheClosedPosition(LocalCopyTradingDependency dependency, Position position)
    {
        using (closedPositionsCacheLocker.EnterScope())
        {
            if (!closedPositionsCache.TryGetValue(dependency, out HashSet<string> ids))
            {
                // The set is created the first time a dependency closes a position; adding an id
                // that is already there has no effect.
                closedPositionsCache.Add(dependency, ids = new HashSet<string>());
            }

            ids.Add(position.UniqueId);
        }
    }

    protected void OnDeactivationRequired()
    {
        // With no subscribers this does nothing; the algorithm only raises the request and does
        // not deactivate itself.
        DeactivationRequired?.Invoke(this, EventArgs.Empty);
    }

    protected string GetSendingSource()
    {
        // Combines the runtime class name with the bot name, for example "MyAlgorithm (Bot1)", so
        // actions sent to the platform show which algorithm and bot made them.
        return GetType().Name + " (" + Context.BotName + ")";
    }
}
