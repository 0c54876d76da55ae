using Newtonsoft.Json;
using System;

namespace BinanceAPI.Clients
{
	public record BinanceClientConfig
	{
		/// <summary>
		/// The exchange's spot test network: REST host and combined-stream WebSocket address.
		/// </summary>
		public const string TestnetBaseRestEndpoint = "https://testnet.binance.vision";
		public const string TestnetBaseWssEndpoint = "wss://stream.testnet.binance.vision/stream";

		public string BaseRestEndpoint { get; set; }
		public string ApiKey { get; set; }
		public string SecretKey { get; set; }
		/// <summary>
		/// Supplies the current UTC time, letting callers choose the clock source.
		/// </summary>
		public Func<DateTime> UtcDateTimeFunc { get; set; }
		public JsonSerializerSettings SerializerSettings { get; set; }
	}
}
