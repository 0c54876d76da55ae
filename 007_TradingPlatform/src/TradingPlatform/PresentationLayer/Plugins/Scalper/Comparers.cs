/*
 * Supplies IComparer implementations for sorting scalper orders and positions. The order comparers
 * named OpenTime and LastUpdateTime both key on LastUpdateTime, or on Id when built with ById. The
 * first sorts ascending and the second sorts descending by swapping its arguments. The position
 * comparers key on OpenTime, ascending or descending, and both Volume comparers put the largest
 * quantity first. Every Compare returns 0 when either argument is null, so a null entry counts as
 * equal to anything.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.LadderView;

namespace TradingPlatform.PresentationLayer.Plugins.Scalper;

internal sealed class ScalperInternalOrderComparer_OpenTime : IComparer<IOrder>
{
    /// <summary>
    /// Selects the sort key. The parameterless constructor picks ByTime, so Ids are compared with
    /// CompareTo only when ById is passed explicitly.
    /// </summary>
    private readonly ScalperOrderComparerType _type;

    public ScalperInternalOrderComparer_OpenTime()
    {
        _type = ScalperOrderComparerType.ByTime;
    }

    public ScalperInternalOrderComparer_OpenTime(ScalperOrderComparerType type)
    {
        _type = type;
    }

    public int Compare(IOrder order1, IOrder order2)
    {
        if (order1 == null || order2 == null)
        {
            return 0;
        }
        if (_type == ScalperOrderComparerType.ById)
        {
            return order1.Id.CompareTo(order2.Id);
        }
        return order1.LastUpdateTime.CompareTo(order2.LastUpdateTime);
    }
}

internal sealed class ScalperInternalPositionComparer_OpenTime : IComparer<Position>
{
    public int Compare(Position order1, Position order2)
    {
        if (order1 == null || order2 == null)
        {
            return 0;
        }
        return order1.OpenTime.CompareTo(order2.OpenTime);
    }
}

internal sealed class ScalperInternalOrderComparer_LastUpdateTime : IComparer<IOrder>
{
    private readonly ScalperOrderComparerType _type;

    public ScalperInternalOrderComparer_LastUpdateTime()
    {
        _type = ScalperOrderComparerType.ByTime;
    }

    public ScalperInternalOrderComparer_LastUpdateTime(ScalperOrderComparerType type)
    {
        _type = type;
    }

    public int Compare(IOrder order1, IOrder order2)
    {
        if (order1 == null || order2 == null)
        {
            return 0;
        }
        if (_type == ScalperOrderComparerType.ById)
        {
            // The arguments are swapped relative to the OpenTime comparer, which gives descending
            // order: the newest update or the greater Id comes first.
            return order2.Id.CompareTo(order1.Id);
        }
        return order2.LastUpdateTime.CompareTo(order1.LastUpdateTime);
    }
}

internal sealed class ScalperInternalPositionComparer_LastUpdateTime : IComparer<Position>
{
    public int Compare(Position order1, Position order2)
    {
        if (order1 == null || order2 == null)
        {
            return 0;
        }
        // Sorts by OpenTime with the most recently opened position first.
        return order2.OpenTime.CompareTo(order1.OpenTime);
    }
}

internal sealed class ScalperInternalOrderComparer_Volume : IComparer<IOrder>
{
    public int Compare(IOrder order1, IOrder order2)
    {
        if (order1 == null || order2 == null)
        {
            return 0;
        }
        // Swapping the arguments puts the larger TotalQuantity first. For example, Compare(5, 2)
        // evaluates 2.CompareTo(5), which is negative, so 5 sorts before 2.
        return order2.TotalQuantity.CompareTo(order1.TotalQuantity);
    }
}

internal sealed class ScalperInternalPositionComparer_Volume : IComparer<Position>
{
    public int Compare(Position position1, Position position2)
    {
        if (position1 == null || position2 == null)
        {
            return 0;
        }
        return position2.Quantity.CompareTo(position1.Quantity);
    }
}
