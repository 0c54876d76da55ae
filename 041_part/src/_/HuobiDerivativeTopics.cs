/*
 * Holds string constants for eight derivative subscription topics: orders, trigger orders,
 * accounts and positions, each in a plain form and a form with the _cross suffix.
 */
namespace 낰
{
	internal class HuobiDerivativeTopics
	{
		public const string Orders = "orders";

		public const string TriggerOrder = "trigger_order";

		public const string Accounts = "accounts";

		public const string Positions = "positions";

		public const string OrdersCross = "orders_cross";

		public const string TriggerOrderCross = "trigger_order_cross";

		public const string AccountsCross = "accounts_cross";

		public const string PositionsCross = "positions_cross";

		public HuobiDerivativeTopics()
		{
		}
	}
}
