/*
 * Holds the echoed request inside the meta block of a command reply; BitmexCommandResult reads it
 * to find its response key.
 */
using Bitmex.Api.Business.Commands;
using Newtonsoft.Json;

namespace Bitmex.Api.Business
{
	public class BitmexMeta
	{
		[JsonProperty("request")]
		public BitmexCommand Request { get; private set; }
	}
}
