/*
 * JSON body whose action string is fixed at construction by the unsubscribe flag, while callers
 * set the channel.
 */
using Newtonsoft.Json;

namespace 낣
{
	internal class HuobiGlobalChannelAction
	{
		[JsonProperty("action")]
		public string Action { get; private set; }

		[JsonProperty("ch")]
		public string Channel { get; set; }

		public HuobiGlobalChannelAction(bool unsubscribe = false)
		{
			Action = unsubscribe ? a.az.낒냴() : a.az.낒냮();
		}
	}
}
