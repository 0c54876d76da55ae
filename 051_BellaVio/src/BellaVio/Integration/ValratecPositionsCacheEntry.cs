/*
 * Represents one symbol's position as a list of records and derives position fields from them,
 * with PositionId equal to the symbol. Quantity is the sum of the record quantities and AvgPrice
 * is the quantity-weighted mean price. Both are null when there are no records.
 */
using System.Linq;
using BellaVio.API;

namespace BellaVio.Integration
{
internal class ValratecPositionsCacheEntry : IValratecPosition {
    private ValratecPositionRecord[] cache;
    private string account;
    private string symbol;
    private string currency;
    private string code;

    public ValratecPositionRecord[] Cache { get => cache; set => cache = value; }

    public string Account { get => account; set => account = value; }

    public string Symbol { get => symbol; set => symbol = value; }

    public string Currency { get => currency; set => currency = value; }

    public string Code { get => code; set => code = value; }

    public string PositionId => Symbol;

    public double? Quantity
    {
        get
        {
            if (Cache == null || Cache.Length == 0) {
                return null;
            }

            return Cache.Sum(record => record.Quantity);
        }
    }

    public double? AvgPrice
    {
        get
        {
            if (Cache == null || Cache.Length == 0) {
                return null;
            }

            // Example: records (2 @ 10) and (3 @ 20) give a total of 80 and a quantity of 5, so
            // AvgPrice is 16.
            double? total = Cache.Sum(record => record.Quantity * record.Price);
            double? quantity = Quantity;
            return total / quantity;
        }
    }

    /// <summary>
    /// Reset sets Cache to an empty array rather than null, so a new entry reports null Quantity
    /// and AvgPrice until records arrive.
    /// </summary>
    public ValratecPositionsCacheEntry() {
        Reset();
    }

    internal void Reset() {
        Cache = System.Array.Empty<ValratecPositionRecord>();
    }
}
}
