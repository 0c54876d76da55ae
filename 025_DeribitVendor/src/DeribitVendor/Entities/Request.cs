/*
 * Builds a JSON-RPC request envelope: each new Request gets the version string and a fresh id, and
 * the caller fills Method and Params.
 */
using System.Collections.Generic;

namespace DeribitVendor.Entities
{
	internal class Request
	{
		public Request()
		{
			Jsnrpc = StringTable.JsonRpcVersion();
			Id = NextId();
		}

		protected long NextId()
		{
			// Interlocked keeps ids unique across threads; the counter starts at 10 and is
			// incremented before being returned, so the first id is 11.
			return System.Threading.Interlocked.Increment(ref incer);
		}
		private static long incer = 10;

		[Newtonsoft.Json.JsonProperty("jsonrpc")]
		public string Jsnrpc { get; set; }

		[Newtonsoft.Json.JsonProperty("id")]
		public long Id { get; set; }

		[Newtonsoft.Json.JsonProperty("method")]
		public string Method { get; set; }

		[Newtonsoft.Json.JsonProperty("params")]
		public IDictionary<string, object> Params { get; set; }
	}
}
