/*
 * Shape of a socket reply to a command. Success, status and error are nullable, so a missing field
 * reads as null rather than false or zero. The subscribe or unsubscribe field holds the topic text
 * that the reply refers to.
 */
using Bitmex.Api.Business.Commands;
using Newtonsoft.Json;

namespace Bitmex.Api.Business
{
	internal class BitmexResponseMessage
	{
		[JsonProperty("success")]
		public bool? Success { get; private set; }

		[JsonProperty("status")]
		public int? Status { get; private set; }

		[JsonProperty("error")]
		public string Error { get; private set; }

		[JsonProperty("subscribe")]
		public string SubscribeTopic { get; private set; }

		[JsonProperty("unsubscribe")]
		public string UnsubscribeTopic { get; private set; }

		[JsonProperty("request")]
		public BitmexCommand RequestCommand { get; private set; }
	}
}
