/*
 * Subscription request that adds a data_type JSON field; the three-argument constructor hands
 * channel, topic type and flag to the base, which places the channel in sub or unsub and draws a
 * fresh request id.
 */
using Newtonsoft.Json;

namespace 낣
{
	internal class HuobiGlobalDataSubscription : HuobiGlobalSubscription
	{
		private string dataType;

		[JsonProperty("data_type")]
		public string DataType
		{
			get
			{
				return dataType;
			}
			set
			{
				dataType = value;
			}
		}

		public HuobiGlobalDataSubscription()
		{
		}

		public HuobiGlobalDataSubscription(string channel, string topicType, bool isUnsub)
			: base(channel, topicType, isUnsub)
		{
		}
	}
}
