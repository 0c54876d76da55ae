/*
 * Common view of records keyed by a numeric Id, with Time and Symbol.
 */
namespace BinanceAPI.Models.Trading;

public interface IBinanceUniqueObject
{
    public long Id { get; }
    public long Time { get; }
    public string Symbol { get; }
}
