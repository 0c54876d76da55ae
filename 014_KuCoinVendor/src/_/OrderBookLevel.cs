/*
 * Holds one price level of an order book. OrderBookSnapshotConverter fills every field, copying
 * the snapshot's sequence into each level and setting Side by which array the level came from. The
 * readonly getters promise not to mutate, so reading them on a readonly copy needs no defensive
 * copy.
 */
using 냬;

namespace 납;

internal struct OrderBookLevel
{
    private double? price;

    private double? size;

    private 냬냳 side;

    private long? sequence;

    public double? Price
    {
        readonly get
        {
            return price;
        }
        set
        {
            price = value;
        }
    }

    public double? Size
    {
        readonly get
        {
            return size;
        }
        set
        {
            size = value;
        }
    }

    public 냬냳 Side
    {
        readonly get
        {
            return side;
        }
        set
        {
            side = value;
        }
    }

    public long? Sequence
    {
        readonly get
        {
            return sequence;
        }
        set
        {
            sequence = value;
        }
    }
}
