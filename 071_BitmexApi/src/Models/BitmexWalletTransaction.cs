/*
 * Read-only record of one wallet transaction, as deserialized from JSON. Timestamp and fee are
 * nullable, so missing fields read as null, while amount and wallet balance default to zero when
 * absent.
 */
using System;
using Newtonsoft.Json;

namespace Bitmex.Api.Models
{
	public class BitmexWalletTransaction
	{
		[JsonProperty("timestamp")]
		public DateTime? Timestamp { get; private set; }

		[JsonProperty("transactType")]
		public string Type { get; private set; }

		[JsonProperty("amount")]
		public long Amount { get; private set; }

		[JsonProperty("fee")]
		public double? Fee { get; private set; }

		[JsonProperty("address")]
		public string Address { get; private set; }

		[JsonProperty("transactStatus")]
		public string Status { get; private set; }

		[JsonProperty("walletBalance")]
		public long WalletBalance { get; private set; }

		[JsonProperty("currency")]
		public string Currency { get; private set; }
	}
}
