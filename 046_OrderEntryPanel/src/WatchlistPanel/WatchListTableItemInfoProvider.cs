/*
 * Holds a symbol and a comment, both set in the constructor; their setters are private, so other
 * code can read them but cannot change them.
 */
using TradingPlatform.BusinessLayer;

namespace WatchlistPanel
{
  public class WatchListTableItemInfoProvider
  {
    public Symbol Symbol { get; private set; }
    public string Comment { get; private set; }

    public WatchListTableItemInfoProvider(Symbol symbol, string comment)
    {
      this.Symbol = symbol;
      this.Comment = comment;
    }
  }
}
