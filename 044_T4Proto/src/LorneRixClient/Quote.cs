/*
 * Holds one top-of-book quote: best bid and ask prices, their sizes and a timestamp. It is
 * mutable, and SymbolSubscription keeps a single instance and updates its fields in place, so
 * anyone holding the reference sees later changes.
 */
using System;

namespace LorneRixClient;

internal class Quote
{
    private double bid;

    private double bidSize;

    private double ask;

    private double askSize;

    private DateTime time;

    public double Bid
    {
        get
        {
            return bid;
        }
        set
        {
            bid = value;
        }
    }

    public double BidSize
    {
        get
        {
            return bidSize;
        }
        set
        {
            bidSize = value;
        }
    }

    public double Ask
    {
        get
        {
            return ask;
        }
        set
        {
            ask = value;
        }
    }

    public double AskSize
    {
        get
        {
            return askSize;
        }
        set
        {
            askSize = value;
        }
    }

    public DateTime Time
    {
        get
        {
            return time;
        }
        set
        {
            time = value;
        }
    }
}
