using System;
using LorneRix.API.REST.Models;

namespace 낷;

/// <summary>
/// Chart reply whose lowercase property names follow the payload field names, so renaming them
/// could break deserialization.
/// </summary>
internal class ChartResponse
{
    private DateTime tradeDateStartValue;

    private DateTime tradeDateEndValue;

    private string activeMarketValue;

    private 낷냼[] barsValue;

    private Marketdefinition[] marketDefinitionsValue;

    private 낷넄[] modeChangesValue;

    private 낷냮[] openInterestsValue;

    private 낷냴[] settlementsValue;

    /// <summary>
    /// The trade date range bounds the returned bars and related series.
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

    public 낷냼[] bars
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

    public 낷넄[] modeChanges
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

    public 낷냮[] openInterests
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

    public 낷냴[] settlements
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
