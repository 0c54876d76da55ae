/*
 * Margin balance view with nullable decimals, so any amount may be absent rather than zero.
 */
namespace BinanceAPI.Models.Trading;

public interface IBinanceMarginBalance
{
    public decimal? Free { get; }
    public decimal? Borrowed { get; }
    public decimal? Interest { get; }
    public decimal? Debt { get; }
}
