/*
 * Contract for one bracket kind. It gives names and a binding key, and says whether the bracket
 * and its trailing form are allowed for a symbol, account and order type. It turns a
 * price-from/price-to span into ticks for a side and builds the resulting SlTpHolder.
 */
using TradingPlatform.BusinessLayer;

namespace OrderEntryPanel.ViewControllers.Brackets.Single.Behaviors;

public interface IBracketBehavior
{
    string Name { get; }
    string ShortName { get; }
    string BindTo { get; }

    bool CanBeTrailing { get; }

    bool IsAllowed(Symbol symbol, Account account, OrderType orderType);
    bool IsTrailingAllowed(Symbol symbol, Account account, OrderType orderType);

    double GetTicksDirection(Side side);
    double CalculateTicks(Side side, Symbol symbol, double priceFrom, double priceTo);

    SlTpHolder CreateBracket(double value, PriceMeasurement priceMeasurement, bool trailingEnabled);
}
