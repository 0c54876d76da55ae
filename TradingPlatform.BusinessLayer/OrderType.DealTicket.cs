namespace TradingPlatform.BusinessLayer
{
    /// <summary>The deal-ticket lines of a request of this order type.</summary>
    public abstract partial class OrderType
    {
        /// <summary>The request's labelled lines in their order: connection, symbol, account, side, type, quantity, the prices
        /// that are set, time in force; none without a request.</summary>
        public virtual IList<DealTicketItem> GetDealTicketItems(OrderRequestParameters parameters)
        {
            if (parameters == null)
                return null;

            var items = new List<DealTicketItem>
            {
                new("Connection", parameters.Symbol?.Connection?.Name ?? parameters.ConnectionId, 0),
                new("Symbol", parameters.Symbol?.Name, 1),
                new("Account", parameters.Account?.Name, 2),
                new("Side", parameters.Side, 3),
                new("Order type", this.Name, 4),
                new("Quantity", parameters.Quantity, 5),
            };
            if (!double.IsNaN(parameters.Price))
                items.Add(new DealTicketItem("Price", parameters.Symbol?.FormatPrice(parameters.Price) ?? parameters.Price.ToString(), 6));
            if (!double.IsNaN(parameters.TriggerPrice))
                items.Add(new DealTicketItem("Trigger price", parameters.Symbol?.FormatPrice(parameters.TriggerPrice) ?? parameters.TriggerPrice.ToString(), 7));
            if (!double.IsNaN(parameters.TrailOffset))
                items.Add(new DealTicketItem("Trail offset", parameters.TrailOffset, 8));
            items.Add(new DealTicketItem("Time in force", parameters.TimeInForce, 9));
            return items;
        }
    }
}
