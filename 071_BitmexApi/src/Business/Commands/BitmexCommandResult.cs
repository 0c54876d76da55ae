/*
 * Reply to a command. Its response key is the request echoed under meta when present, otherwise
 * the top-level request, and it is matched against the sent BitmexCommand by equality.
 */
using Newtonsoft.Json;
using Mitano.Utilities.ResponseWaiter;

namespace Bitmex.Api.Business.Commands
{
	public class BitmexCommandResult : IResponse<BitmexCommand>
	{
		[JsonProperty("success")]
		public bool Success { get; private set; }

		[JsonProperty("status")]
		public int Status { get; private set; }

		[JsonProperty("error")]
		public string Error { get; private set; }

		[JsonProperty("meta")]
		public BitmexMeta Meta { get; private set; }

		[JsonProperty("request")]
		public BitmexCommand Request { get; private set; }


		BitmexCommand IResponse<BitmexCommand>.Key => Meta?.Request ?? Request;
	}
}
