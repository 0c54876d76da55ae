namespace KuCoinVendor
{
    // Types that only the delegates and interfaces of the part's Internal/Declarations.cs name (an order, book level, symbol
    // details, trade, position, fill and index symbol of an older client generation); nothing in the build creates,
    // raises or reads them, so they hold nothing. IndexSymbol stands for the index symbol the first commit holds as
    // 납.IndexSymbol (src/_/IndexSymbol.cs), which stays out: its base 납냖 is nowhere and its kind a hidden enum member.
    internal class OrderInfo { }
    internal class BookLevel { }
    internal class SymbolDetails { }
    internal class TradeInfo { }
    internal class PositionInfo { }
    internal class FillInfo { }
    internal class IndexSymbol { }
}

namespace KuCoinVendor.Internal
{
    /// <summary>The user event Declarations.cs's UserEventHandler hands on; nothing raises it.</summary>
    internal interface IUserEvent { }
}
