/*
 * GetPositionKey passes the symbol and position side to BinanceOrderFactory, and HasAmount is true
 * for any nonzero amount, including negative ones.
 */
namespace 낙;

using BinanceAPI.Models.Trading;

internal static class BinancePositionExtensions
{
    extension(BinancePosition position)
    {
        public string GetPositionKey() => 낗.BinanceOrderFactory.낿(position.Symbol, position.PositionSide);
        public bool HasAmount() => position.Amount != 0;
    }
}
