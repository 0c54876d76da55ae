/*
 * Holds string constants for three spot subscription topics covering orders, trade clearing and
 * account updates.
 */
using System;
namespace 낰
{
	/// <summary>
	/// 订阅消息主题
	/// </summary>
	internal class HuobiSpotTopics
	{
		public const String Orders = "orders#*";

		public const String TradeClearing = "trade.clearing#*";

		public const String AccountsUpdate = "accounts.update#2";

		public HuobiSpotTopics()
		{
		}
	}
}
