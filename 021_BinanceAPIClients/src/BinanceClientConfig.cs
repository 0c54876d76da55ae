using Newtonsoft.Json;
using System;

namespace BinanceAPI.Clients
{
	public record BinanceClientConfig
	{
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
