/*
 * Holds the symbol filter echoed in a data message, filled during deserialization through the
 * private setter.
 */
using Bitmex.Api.Extensions;
using Newtonsoft.Json;

namespace Bitmex.Api.Business
{
	public class BitmexDataFilter
	{
		[JsonProperty("symbol")]
		public string Symbol { get; private set; }
	}
}
