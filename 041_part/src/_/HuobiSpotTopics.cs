using System;
namespace 낰
{
	/// <summary>
	/// 订阅消息主题
	/// </summary>
	internal class HuobiSpotTopics
	{
		/// <summary>
		/// Subscription topics; "#*" and "#2" are suffixes sent as part of the topic.
		/// </summary>
		public const String 낻넁 = "orders#*";

		public const String 낻넏 = "trade.clearing#*";

		public const String 낻냧 = "accounts.update#2";

		public HuobiSpotTopics()
		{
		}
	}
}
