/*
 * Keeps a day's high, low, open, settlement price and open interest as nullable doubles, so a
 * value that has not been reported stays null instead of reading as zero. The properties are plain
 * get/set wrappers with no checks between them, such as low not exceeding high.
 */
namespace LorneRixClient;

internal class DailyStatistics
{
    private double? high;

    private double? low;

    private double? open;

    private double? settlementPrice;

    private double? openInterest;

    public double? High
    {
        get
        {
            return high;
        }
        set
        {
            high = value;
        }
    }

    public double? Low
    {
        get
        {
            return low;
        }
        set
        {
            low = value;
        }
    }

    public double? Open
    {
        get
        {
            return open;
        }
        set
        {
            open = value;
        }
    }

    public double? SettlementPrice
    {
        get
        {
            return settlementPrice;
        }
        set
        {
            settlementPrice = value;
        }
    }

    public double? OpenInterest
    {
        get
        {
            return openInterest;
        }
        set
        {
            openInterest = value;
        }
    }
}
