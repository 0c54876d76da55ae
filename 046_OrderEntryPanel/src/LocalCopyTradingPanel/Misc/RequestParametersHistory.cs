/*
 * Keeps a short, timestamped history of sent trading requests so that a later order event can be
 * traced to the request behind it. Add stores each request with a snapshot of the positions or
 * orders it targets, taken when it is added. TryGetRequestParameters scans from newest to oldest
 * and matches cancelled orders against cancel requests, and all other orders against place, modify
 * and close requests. Flush drops entries older than one minute, and a single lock guards the list
 * across every call.
 */
#nullable enable

namespace LocalCopyTradingPanel.Misc;

using System.Linq;

using TradingPlatform.BusinessLayer;

using global::LocalCopyTradingPanel.Misc.Extensions;

internal class RequestParametersHistory
{
    /// <summary>
    /// AffectedObjects is null for place and modify requests, which are matched by their own fields
    /// instead.
    /// </summary>
    private record RequestParametersHistoryRecord(
        DateTime StoredAt,
        RequestParameters RequestParameters,
        ITradingObject[]? AffectedObjects);

    private readonly List<RequestParametersHistoryRecord>
        records;

    private readonly object locker;

    public RequestParametersHistory()
    {
        this.records = [];

        this.locker = new();
    }

    public void Add(RequestParameters requestParameters)
    {
        // The affected objects are gathered before the lock is taken, so the snapshot reflects the
        // platform's orders at the time of the call.
        var affectedTradingObjects =
            FindTradingObjectsBeingAffected( requestParameters );

        lock( this.locker )
        {
            this.records.Add(
                new(
                    TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.DateTimeUtcNow,
                    requestParameters,
                    affectedTradingObjects ) );
        }
    }

    public bool TryGetRequestParameters(
        IOrder order,
        out RequestParameters? requestParameters)
    {
        requestParameters = default;

        // The matcher is chosen once from the order status: a cancelled order is compared only
        // with cancel requests, and any other status only with place, modify and close requests.
        var matcher =
            order.Status == OrderStatus.Cancelled
            ? new Func<IOrder, RequestParametersHistoryRecord, bool>( this.IsCancelRequest )
            : new Func<IOrder, RequestParametersHistoryRecord, bool>( this.IsOrderRequest );

        lock( this.locker )
        {
            // Scanning backwards returns the most recent matching request when several would
            // match.
            for( var index = this.records.Count - 1; index >= 0; --index )
            {
                var record = records[ index ];
                if( matcher( order, record ) )
                {
                    requestParameters = record.RequestParameters;

                    break;
                }
            }
        }

        return requestParameters is not null;
    }

    public void Flush()
    {
        var now = TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.DateTimeUtcNow;

        lock( this.locker )
        {
            // Records are appended in time order, so the last one aged more than one minute marks
            // where to cut. Note that this removes that record and everything older, not
            // everything newer.
            var index =
                this.records.FindLastIndex(
                    r => (now - r.StoredAt) > TimeSpan.FromMinutes( 1 ) );

            // Nothing has aged more than one minute, so nothing is removed.
            if( index < 0 )
                return;

            this.records.RemoveRange( 0, index + 1 );
        }
    }

    public void Clear()
    {
        lock( this.locker )
        {
            this.records.Clear();
        }
    }

    private bool IsOrderRequest(
        IOrder order,
        RequestParametersHistoryRecord record )
    {
        switch( record.RequestParameters )
        {
            case PlaceOrderRequestParameters r:

                // A placement matches on symbol, account, side and order type, and the quantity
                // must be equal within double.Epsilon.
                return
                    r.Symbol.IsSameAs( ( (ITradingObject)order ).Symbol )
                    &&
                    r.Account.Equals( ( (ITradingObject)order ).Account )
                    &&
                    r.Side.Equals( ( (ITradingObject)order ).Side )
                    &&
                    r.OrderTypeId == order.OrderTypeId
                    &&
                    Math.Abs( r.Quantity - order.TotalQuantity ) < double.Epsilon;

            case ModifyOrderRequestParameters r:

                return
                    r.OrderId == ( (ITradingObject)order ).Id;

            // A close request matches a market order on the opposite side to the position, with
            // the same symbol and a quantity equal to the close quantity.
            case ClosePositionRequestParameters r:

                return
                    order.OrderType.Behavior == OrderTypeBehavior.Market
                    &&
                    !( (ITradingObject)order ).Side.Equals( r.Position.Side )
                    &&
                    ( (ITradingObject)order ).Symbol.IsSameAs( r.Position.Symbol )
                    &&
                    Math.Abs( order.TotalQuantity - r.CloseQuantity ) < double.Epsilon;

            default:
                return false;
        }
    }

    private bool IsCancelRequest(
        IOrder order,
        RequestParametersHistoryRecord record )
    {
        // When a snapshot exists and none of its objects has the order's id, the record is
        // rejected before the type checks; a null snapshot skips this filter.
        if( record.AffectedObjects?.All( o => o.Id != ( (ITradingObject)order ).Id ) is true )
            return false;

        switch( record.RequestParameters )
        {
            case CancelAllOpenOrdersRequests.CancelAllOpenOrdersOnAccountRequest r:

                return
                    r.AccountComplexIdentifier ==
                        ( (ITradingObject)order ).Account.ComplexId;

            case CancelAllOpenOrdersRequests.CancelAllOpenOrdersOnSymbolRequest r:

                return
                    r.SymbolComplexIdentifier ==
                        ( (ITradingObject)order ).Symbol.ComplexId;

            case CancelAllOpenOrdersRequests.CancelAllOpenOrdersOnSymbolAndAccountRequest r:

                return
                    r.AccountComplexIdentifier ==
                        ( (ITradingObject)order ).Account.ComplexId
                    &&
                    r.SymbolComplexIdentifier ==
                        ( (ITradingObject)order ).Symbol.ComplexId;

            case CancelOrderRequestParameters r:

                return
                    r.OrderId == ( (ITradingObject)order ).Id;

            default:

                return false;
        }
    }

    private static ITradingObject[]? FindTradingObjectsBeingAffected(
        RequestParameters requestParameters)
    {
        switch( requestParameters )
        {
            // Place and modify requests give no snapshot.
            case PlaceOrderRequestParameters:
            case ModifyOrderRequestParameters:

                return default;

            case ClosePositionRequestParameters r:

                return [ r.Position ];

            case CancelOrderRequestParameters r:

                return [ r.Order ];

            // Each bulk cancel captures the orders that match its account and symbol filters at
            // the time of the call, so orders created later are not linked to it.
            case CancelAllOpenOrdersRequests.
                    CancelAllOpenOrdersOnAccountRequest r:

                return
                    Core.Instance.Orders
                        .Where( o => o.Account.ComplexId == r.AccountComplexIdentifier )
                        .ToArray();

            case CancelAllOpenOrdersRequests.
                    CancelAllOpenOrdersOnSymbolRequest r:

                return
                    Core.Instance.Orders
                        .Where( o => o.Symbol.ComplexId == r.SymbolComplexIdentifier )
                        .ToArray();

            case CancelAllOpenOrdersRequests.
                    CancelAllOpenOrdersOnSymbolAndAccountRequest r:

                return
                    Core.Instance.Orders
                        .Where( o =>
                            o.Account.ComplexId == r.AccountComplexIdentifier
                            &&
                            o.Symbol.ComplexId == r.SymbolComplexIdentifier )
                        .ToArray();

            default:
                return default;
        }
    }
}
