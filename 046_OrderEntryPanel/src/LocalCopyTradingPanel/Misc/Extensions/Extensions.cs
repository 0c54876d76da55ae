/*
 * Extension helpers for copying trades between accounts: they format orders and requests as
 * readable log text, find the position an order closes, and scale a request's quantity for another
 * account. TryGetRelatedPosition feeds both IsBracket and the caller's own use of
 * GetCloseOrderType, which labels a fill as take-profit or stop-loss against that position.
 * CalculateQuantity either hands the work to the order type's balance calculator, using a settings
 * list built by PrepareAdditionalParameters, or scales by the ratio of account balances. Every
 * account and position lookup goes through Core.Instance.
 */
namespace LocalCopyTradingPanel.Misc.Extensions;

using global::LocalCopyTradingPanel.Misc;

using TradingPlatform.BusinessLayer;

using System.Linq;

using TradingPlatform.BusinessLayer.Utils;

public static class ArrayExtensions
{
    /// <summary>
    /// Gets reference to the maximum value element in array <paramref name="values"/>
    /// </summary>
    public static ref Double GetMax(
        this double[] values)
    {
        (double Value, int Index ) max = (0, 0);

        for( var index = 0; index < values.Length; ++index )
        {
            // The comparison is strict, so when several elements share the largest value the
            // reference points at the first of them.
            if( values[ index ] > max.Value )
                max = ( values[ index ], index );
        }

        // The result is a reference into the array itself, so assigning through it changes that
        // element in place.
        return ref values[ max.Index ];
    }

    /// <summary>
    /// Quantities are joined with a bare comma and no space, each formatted by the symbol with the
    /// same flag that Format passes.
    /// </summary>
    public static string FormatQuantities(
        this double[] quantities,
        Symbol symbol)
    {
        return string.Join(
            ',',
            quantities.Select( q => symbol.FormatQuantity( q, true ) ) );
    }
}

public static class OrderExtensions
{
    /// <summary>
    /// Produces text such as "Buy 2 EURUSD for Acc1 (Main)", adding the account's "CustomName"
    /// property in parentheses only when it is non-empty.
    /// </summary>
    public static string Format(this IOrder order)
    {
        var customName =
            Core.Instance.CustomAccountPropertiesProvider
                .GetProperty( order.Account, "CustomName" ) as string;

        var account =
            string.IsNullOrEmpty( customName )
            ? order.Account.Name
            : $"{order.Account.Name} ({customName})";

        return
            $"{order.Side} {order.Symbol.FormatQuantity( order.TotalQuantity, true )} {order.Symbol.Name} for {account}";
    }

    /// <summary>
    /// An order counts as bracket only if it belongs to a group and a position it would close can
    /// be found.
    /// </summary>
    public static bool IsBracket(this IOrder order)
    {
        return
            !string.IsNullOrEmpty( order.GroupId )
            &&
            order.TryGetRelatedPosition( out _ );
    }

    /// <summary>
    /// Returns false, with position left null, when the order has neither a position id nor a group
    /// id, when its connection is missing, or when no matching position exists.
    /// </summary>
    public static bool TryGetRelatedPosition(
        this IOrder order,
        out Position? position)
    {
        position = null;

        // A direct position id takes priority, and the group search below runs only when no
        // position id is set.
        if( !string.IsNullOrEmpty( order.PositionId ) )
        {
            position =
                Core.Instance.GetPositionById(
                    order.PositionId,
                    order.ConnectionId );
        }
        else if( !string.IsNullOrEmpty( order.GroupId ) )
        {
            Connection? connection;

            if(
                ( connection = Core.Instance.Connections[ order.ConnectionId ] ) is null )
            {
                return false;
            }

            // The sibling is any other order, found by a different Id, that shares the group id,
            // such as the other leg of a stop-loss and take-profit pair.
            var second =
                connection.BusinessObjects?.Orders?
                    .FirstOrDefault( o => o.GroupId == order.GroupId && o.Id != order.Id );

            if( second is not null )
            {
                // The two legs' execution prices bound the range in which the position's open
                // price must lie, e.g. legs at 95 and 110 accept a position opened at 100.
                var priceInterval =
                    new TradingPlatform.BusinessLayer.Utils.Interval<double>(
                        order.GetExecutionPrice(),
                        second.GetExecutionPrice() );

                // The position must be on the opposite side to the order, because a closing order
                // trades against it.
                position =
                    connection.BusinessObjects?.Positions?.FirstOrDefault(
                        p =>
                            p.Symbol.Equals( order.Symbol )
                            &&
                            p.Account.Equals( order.Account )
                            &&
                            !p.Side.Equals( order.Side )
                            &&
                            !double.IsNaN( p.OpenPrice )
                            &&
                            priceInterval.Contains( p.OpenPrice ) );
            }
        }

        return position is not null;
    }

    public static CloseOrderType? GetCloseOrderType(
        this IOrder order,
        Position position)
    {
        var fillPrice = order.GetExecutionPrice();

        if( double.IsNaN( fillPrice ) )
            return default;

        // For a long position opened at 100, a fill at 105 is take-profit and a fill at 95 is
        // stop-loss; for a short the test is reversed, and a fill exactly at the open price counts
        // as stop-loss either way.
        return
            position.Side == Side.Buy
            ? fillPrice > position.OpenPrice ? CloseOrderType.TakeProfit : CloseOrderType.StopLoss
            : fillPrice < position.OpenPrice ? CloseOrderType.TakeProfit : CloseOrderType.StopLoss;
    }

    /// <summary>
    /// Builds the key from symbol, side, order type and the three prices but not quantity, so
    /// orders that differ only in size give equal keys.
    /// </summary>
    internal static OrderKey GetKey(
        this IOrder order,
        string? mappedSymbolId = default )
    {
        // A non-empty mapped symbol id replaces the order's own symbol id, which lets an order on
        // one symbol match its copy on another.
        return new(
            string.IsNullOrEmpty( mappedSymbolId )
            ? order.Symbol?.Id
            : mappedSymbolId,

            order.Side,

            order.OrderTypeId,

            order.Price,

            order.TriggerPrice,

            order.TrailOffset );
    }
}

internal static class OrderRequestParametersExtensions
{
    public static string Format(this OrderRequestParameters request)
    {
        var customName =
            Core.Instance.CustomAccountPropertiesProvider
                .GetProperty( request.Account, "CustomName" ) as string;

        var account =
            string.IsNullOrEmpty( customName )
            ? request.Account.Name
            : $"{request.Account.Name} ({customName})";

        return
            $"{request.Side} {request.Symbol.FormatQuantity( request.Quantity, true )} {request.Symbol.Name} for {account}";
    }

    /// <summary>
    /// The modify form is the place form prefixed with "Id = ", using the base-type overload
    /// through the cast.
    /// </summary>
    public static string Format(this ModifyOrderRequestParameters request)
    {
        return $"Id = {request.OrderId} {( (OrderRequestParameters)request ).Format()}";
    }

    /// <summary>
    /// Returns the quantity that the origin request should have on the target symbol and account.
    /// </summary>
    public static double CalculateQuantity(
        this OrderRequestParameters origin,
        Symbol symbol,
        Account account)
    {
        var qty = origin.Quantity;

        // When the order type supplies a balance calculator, the quantity comes from that
        // calculator's "Balance percent" setting rather than from the ratio of balances.
        if( origin.OrderType.BalanceCalculatorFactory is not null )
        {
            var fillPrice = origin.OrderType?.GetFillPrice( origin );

            if( fillPrice is null )
                return qty;

            // The clone keeps origin untouched while symbol and account are swapped to the target.
            var parameters = (OrderRequestParameters)origin.Clone();

            parameters.Symbol = symbol;

            parameters.Account = account;

            var qtyCalculator =
                parameters.OrderType.BalanceCalculatorFactory?.Invoke( symbol, account );

            if( qtyCalculator is null )
                return qty;

            // The percent is read with origin's own symbol and account, so the share of balance
            // used on the source account is then applied to the target account.
            var balanceStep = origin.GetBalanceStep();

            var settings = parameters.PrepareAdditionalParameters();

            qtyCalculator.Populate( [ .. settings ], parameters );
            settings.UpdateItemValue( "Balance percent", balanceStep );
            qtyCalculator.CurrentFillPrice = fillPrice.Value;

            // The calculator is told that "Balance percent" changed, after its settings and fill
            // price are set; the value returned afterwards is the clone's Quantity.
            qtyCalculator.OnOrderSettingChanged( "Balance percent", parameters );

            parameters.AdditionalParameters = settings;

            return parameters.Quantity;
        }

        // If either balance is NaN, the quantity is returned unchanged.
        if( !double.IsNaN( origin.Account.Balance )
            &&
            !double.IsNaN( account.Balance ) )
        {
            // E.g. origin balance 10,000, target 5,000, quantity 2 and lot step 0.1 give 2 × 0.5 =
            // 1.0.
            var balanceMultiplier = account.Balance / origin.Account.Balance;

            return CoreMath.RoundToIncrement( qty * balanceMultiplier, symbol.LotStep );
        }

        return qty;
    }

    /// <summary>
    /// Returns 0 when the order type has no calculator factory or the factory returns null.
    /// </summary>
    private static ulong GetBalanceStep(this OrderRequestParameters parameters)
    {
        var qtyCalculator = parameters.OrderType.BalanceCalculatorFactory?.Invoke(
                    parameters.Symbol,
                    parameters.Account );

        if( qtyCalculator is null )
            return 0;

        var settings = parameters.PrepareAdditionalParameters();

        qtyCalculator.Populate( [ .. settings ], parameters );
        // Signalling a "Quantity" change comes before "Balance percent" is read, so the percent
        // that is read goes with the request's quantity.
        qtyCalculator.OnOrderSettingChanged( "Quantity", parameters );

        return settings.GetValue<ulong>( "Balance percent" );
    }

    /// <summary>
    /// Builds the order type's settings with quantity shown in lots and overlays the request's own
    /// additional parameters.
    /// </summary>
    private static IList<SettingItem> PrepareAdditionalParameters(
        this OrderRequestParameters parameters)
    {
        var settings =
            parameters.OrderType.GetOrderSettings(
                parameters,
                new() { DisplayQuantityInLots = true } );

        settings.UpdateValues( parameters.AdditionalParameters );

        // Prices that are NaN are left at the settings' defaults, so only prices the request
        // actually sets are written.
        if( !double.IsNaN( parameters.Price ) )
            settings.UpdateItemValue( "Price", parameters.Price );

        if( !double.IsNaN( parameters.TriggerPrice ) )
            settings.UpdateItemValue( "TriggerPrice", parameters.TriggerPrice );

        if( !double.IsNaN( parameters.TrailOffset ) )
            settings.UpdateItemValue( "TrailOffset", parameters.TrailOffset );

        // Quantity, side, time in force, expiration and comment are always written, with enums
        // stored as their integer values.
        settings.UpdateItemValue( "Quantity", parameters.Quantity );
        settings.UpdateItemValue( "Side", (int)parameters.Side );
        settings.UpdateItemValue( "Time in force", (int)parameters.TimeInForce );
        settings.UpdateItemValue( "Expiration", parameters.ExpirationTime );
        settings.UpdateItemValue( "Comment", parameters.Comment );

        return settings;
    }
}
