namespace TradingPlatform.BusinessLayer;

// 046's order entry (multiple order entry): orders placed as a group.
public sealed partial class Core
{
    /// <summary>
    /// Places orders as a group: independent ones one by one; otherwise, per connection, one multi-order request that
    /// tells the vendor how they belong together (one result per connection).
    /// </summary>
    public IList<TradingOperationResult> PlaceOrders(IList<PlaceOrderRequestParameters> requests, GroupOrderType groupOrderType)
    {
        if (groupOrderType == GroupOrderType.Regular || requests == null)
            return this.PlaceOrders(requests);

        var results = new List<TradingOperationResult>();
        foreach (var group in requests.Where(r => r != null).GroupBy(r => r.Symbol?.Connection ?? r.Account?.Connection))
        {
            var multi = new PlaceMultiOrderOrderRequestParameters { OrderParameters = group.ToArray(), GroupOrderType = groupOrderType };
            results.Add(Execute(multi, group.Key, v => v.PlaceMultiOrder(multi)));
        }
        return results;
    }
}
