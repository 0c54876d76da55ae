namespace TradingPlatform.BusinessLayer;

public static class OrderRequestParametersExtensions
{
    /// <summary>
    /// Makes the brackets of a request cover its quantity: a single stop-loss or take-profit without its own quantity takes
    /// the order's; several must each have one, and their sum may not exceed the order's. False, with the reason, where
    /// they can't be made to.
    /// </summary>
    public static bool TryCorrectBracketsQuantity(OrderRequestParameters parameters, out string error)
    {
        error = null;
        if (parameters == null)
            return true;
        return Correct(parameters.StopLossItems, parameters.Quantity, "stop-loss", out error)
            && Correct(parameters.TakeProfitItems, parameters.Quantity, "take-profit", out error);
    }

    private static bool Correct(List<SlTpHolder> items, double quantity, string kind, out string error)
    {
        error = null;
        if (items == null || items.Count == 0)
            return true;
        if (items.Count == 1)
        {
            if (double.IsNaN(items[0].Quantity) || items[0].Quantity > quantity)
                items[0].Quantity = quantity;
            return true;
        }
        if (items.Any(i => double.IsNaN(i.Quantity) || i.Quantity <= 0))
        {
            error = $"Every {kind} of several needs a quantity";
            return false;
        }
        if (items.Sum(i => i.Quantity) > quantity + 1e-12)
        {
            error = $"The {kind} quantities exceed the order's quantity";
            return false;
        }
        return true;
    }
}
