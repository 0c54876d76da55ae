namespace 낰
{
	/// <summary>
	/// Topic names for orders, trigger orders, accounts and positions; the _cross names cover cross
	/// margin.
	/// </summary>
	internal class HuobiDerivativeTopics
	{
		public const string 낻날 = "orders";

		public const string 낻남 = "trigger_order";

		public const string 낻낺 = "accounts";

		public const string 낻낚 = "positions";

		public const string 낻냸 = "orders_cross";

		public const string 낻낸 = "trigger_order_cross";

		public const string 낻낦 = "accounts_cross";

		public const string 낻낽 = "positions_cross";

		public HuobiDerivativeTopics()
		{
		}
	}
}
