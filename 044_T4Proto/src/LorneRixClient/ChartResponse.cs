/*
 * Carries a chart data response: the trade-date range it covers, the active market name, and
 * arrays of candles, market definitions, closing records (modeChanges), open interests and
 * settlements. Every member is a plain get/set property over a private backing field with no
 * validation, and the arrays are stored and returned as the same references. Unset arrays stay
 * null and unset dates stay DateTime.MinValue, so callers must check before iterating or
 * comparing.
 */
using System;
using LorneRix.API.REST.Models;
using LorneRix.Models;

namespace LorneRixClient;

internal class ChartResponse
{
    private DateTime tradeDateStartValue;

    private DateTime tradeDateEndValue;

    private string activeMarketValue;

    private Candle[] barsValue;

    private Marketdefinition[] marketDefinitionsValue;

    private ClosingRecord[] modeChangesValue;

    private Interest[] openInterestsValue;

    private Settlement[] settlementsValue;

    /// <summary>
    /// tradeDateStart and tradeDateEnd are stored exactly as given; nothing here checks that the
    /// start comes before the end.
    /// </summary>
    public DateTime tradeDateStart
    {
        get
        {
            return tradeDateStartValue;
        }
        set
        {
            tradeDateStartValue = value;
        }
    }

    public DateTime tradeDateEnd
    {
        get
        {
            return tradeDateEndValue;
        }
        set
        {
            tradeDateEndValue = value;
        }
    }

    public string activeMarket
    {
        get
        {
            return activeMarketValue;
        }
        set
        {
            activeMarketValue = value;
        }
    }

    public Candle[] bars
    {
        get
        {
            return barsValue;
        }
        set
        {
            barsValue = value;
        }
    }

    public Marketdefinition[] marketDefinitions
    {
        get
        {
            return marketDefinitionsValue;
        }
        set
        {
            marketDefinitionsValue = value;
        }
    }

    public ClosingRecord[] modeChanges
    {
        get
        {
            return modeChangesValue;
        }
        set
        {
            modeChangesValue = value;
        }
    }

    public Interest[] openInterests
    {
        get
        {
            return openInterestsValue;
        }
        set
        {
            openInterestsValue = value;
        }
    }

    public Settlement[] settlements
    {
        get
        {
            return settlementsValue;
        }
        set
        {
            settlementsValue = value;
        }
    }
}
