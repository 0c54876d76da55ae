using System.Collections;

namespace TradingPlatform.BusinessLayer.LocalOrders;

public sealed partial class LocalOrdersManager : IEnumerable<IOrder>
{
    public IEnumerator<IOrder> GetEnumerator() => this.Orders.Cast<IOrder>().GetEnumerator();

    IEnumerator IEnumerable.GetEnumerator() => this.GetEnumerator();
}
