/*
 * Subscription request whose constructor stores the channel in either subscribeChannel or
 * unsubscribeChannel according to isUnsub, filling the sub or unsub JSON field, and Channel reads
 * back whichever one the flag selects.
 */
using Newtonsoft.Json;

namespace 낣
{
	internal class HuobiGlobalSubscription : HuobiGlobalRequest
	{
		[JsonProperty("sub")]
		internal string subscribeChannel;

		[JsonProperty("unsub")]
		internal string unsubscribeChannel;

		private readonly bool isUnsub;

		private readonly string topicType;

		internal bool IsUnsub
		{
			get
			{
				return isUnsub;
			}
		}

		public string TopicType
		{
			get
			{
				return topicType;
			}
		}

		internal string Channel
		{
			get
			{
				if (!IsUnsub)
				{
					return subscribeChannel;
				}
				return unsubscribeChannel;
			}
		}

		/// <summary>
		/// The parameterless constructor leaves both channels null and IsUnsub false, so Channel
		/// then returns subscribeChannel.
		/// </summary>
		public HuobiGlobalSubscription()
		{
		}

		public HuobiGlobalSubscription(string channel, string topicType, bool isUnsub)
		{
			this.isUnsub = isUnsub;
			this.topicType = topicType;
			if (isUnsub)
			{
				unsubscribeChannel = channel;
			}
			else
			{
				subscribeChannel = channel;
			}
		}
	}
}
