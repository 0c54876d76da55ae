/*
 * Envelope of a streamed table message. The non-generic base exposes topic, action and filter so a
 * handler can decide how to read the message, and the generic subclass adds the typed data rows.
 */
using Newtonsoft.Json;

namespace Bitmex.Api.Business
{
	public class BitmexDataMessage
	{
		[JsonProperty("table")]
		public BitmexTopicType Topic { get; private set; }

		[JsonProperty("action")]
		public BitmexActionType Action { get; private set; }

		[JsonProperty("filter")]
		public BitmexDataFilter DataFilter { get; private set; }
	}

	public class BitmexDataMessage<TData> : BitmexDataMessage
	{
		[JsonProperty("data")]
		public TData[] Data { get; private set; }
	}
}
