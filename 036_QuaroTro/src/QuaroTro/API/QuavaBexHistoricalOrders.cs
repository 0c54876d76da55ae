/*
 * Holds two payload shapes. The first is an account snapshot with open orders, positions and
 * fills, whose Has* flags treat null and empty arrays alike. The second is a single wallet
 * operation whose time is converted like fill times.
 */
using System;
using System.Text.Json.Serialization;

#nullable disable

namespace QuaroTro.API
{
	internal class QuavaBexPrivateData : QuavaBexPrivateDataBase
	{
		[JsonPropertyName("orders")]
		public QuavaBexOrderData[] OpenOrders { get; set; }

		/// <summary>
		/// Null and zero-length both count as none, so callers can test these flags instead of
		/// checking the arrays themselves.
		/// </summary>
		public bool HasOpenOrders => OpenOrders != null && OpenOrders.Length > 0;

		[JsonPropertyName("positions")]
		public QuavaBexPositionData[] OpenPositions { get; set; }

		public bool HasOpenPositions => OpenPositions != null && OpenPositions.Length > 0;

		[JsonPropertyName("fills")]
		public QuavaBexFillData[] Fills { get; set; }

		public bool HasFills => Fills != null && Fills.Length > 0;

		/// <summary>
		/// Balance is inherited from QuavaBexPrivateDataBase. The profile counts as present only
		/// when Balance has a value.
		/// </summary>
		public bool HasProfileInfo => Balance.HasValue;
	}

	internal class QuavaBexWalletOperation : IQuavaBexTimedResponse
	{
		[JsonPropertyName("timestamp")]
		public long? Timestamp;

		[JsonPropertyName("id")]
		public string Id { get; set; }

		[JsonPropertyName("ops_id2")]
		public string OpsId2 { get; set; }

		[JsonPropertyName("ops_type")]
		public string Type { get; set; }

		[JsonPropertyName("profile_id")]
		public long AccountId { get; set; }

		[JsonPropertyName("reason")]
		public string Reason { get; set; }

		[JsonPropertyName("status")]
		public string Status { get; set; }

		[JsonPropertyName("txhash")]
		public string TxHash { get; set; }

		[JsonPropertyName("wallet")]
		public string Wallet { get; set; }

		[JsonPropertyName("amount")]
		public double? Amount { get; set; }

		[JsonPropertyName("shard_id")]
		public string ShardId { get; set; }

		/// <summary>
		/// Same conversion as fills: the raw value divided by 1000 is read as milliseconds, and a
		/// missing timestamp yields default(DateTime).
		/// </summary>
		public DateTime Time => Timestamp.HasValue
			? DateTimeOffset.FromUnixTimeMilliseconds(Timestamp.Value / 1000).UtcDateTime
			: default;
	}
}
