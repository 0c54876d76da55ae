// The names ElraZo.FinancialReportsAndStreams.cs gives to members the vendor holds under plain names: 낿(order, account) is
// BrokerageOrderToTPOpenOrder, 낿(position, account) BrokeragePositionToTPOpenPosition (ElraZo.Trading.cs).
using ElraZo.RestApi.Models.Account.Orders;
using ElraZo.RestApi.Models.Account.Position;
using TradingPlatform.BusinessLayer.Integration;

namespace ElraZo
{
    public sealed partial class ElraZo
    {
        private static MessageOpenOrder 낿(Order order, string accountId) => BrokerageOrderToTPOpenOrder(order, accountId);

        private static MessageOpenPosition 낿(Position position, string accountId) => BrokeragePositionToTPOpenPosition(position, accountId);
    }
}
