/*
 * Account margin snapshot that is updated in place from partial stream rows. A static
 * BitmexTypeObserver, built once for the type, caches the properties marked observable. Update
 * copies every non-null marked value from the incoming row and discards the returned scopes.
 * Currency and AccountId are not marked, so Update never changes them.
 */
using Bitmex.Api.Business;
using Newtonsoft.Json;

namespace Bitmex.Api.Models
{
	public class BitmexUserMargin
	{
		private static readonly BitmexTypeObserver<BitmexUserMargin> observer;

		static BitmexUserMargin()
		{
			observer = new BitmexTypeObserver<BitmexUserMargin>();
		}

		[JsonProperty("currency")]
		public string Currency { get; private set; }

		[JsonProperty("account")]
		public long AccountId { get; private set; }

		/// <summary>
		/// Nullable, so a field missing from an update row stays null and the observer keeps the
		/// old value.
		/// </summary>
		[BitmexObservable]
		[JsonProperty("walletBalance")]
		public long? WalletBalance { get; private set; }

		[BitmexObservable]
		[JsonProperty("marginBalance")]
		public long? MarginBalance { get; private set; }

		[BitmexObservable]
		[JsonProperty("availableMargin")]
		public long? AvailableBalance { get; private set; }

		[BitmexObservable]
		[JsonProperty("unrealisedPnl")]
		public long? UnrealizedPnl { get; private set; }

		[BitmexObservable]
		[JsonProperty("initMargin")]
		public long? OrderMargin { get; private set; }

		[BitmexObservable]
		[JsonProperty("maintMargin")]
		public long? PositionMargin { get; private set; }

		[BitmexObservable]
		[JsonProperty("marginUsedPcnt")]
		public double? MarginUserPercent { get; private set; }

		[BitmexObservable]
		[JsonProperty("marginLeverage")]
		public double? MarginLeverage { get; private set; }

		[BitmexObservable]
		[JsonProperty("grossLastValue")]
		public long? GrossPositionValue { get; private set; }


		public void Update(BitmexUserMargin bitmexUserMargin)
		{
			observer.CheckForChanges(this, bitmexUserMargin);
		}
	}
}
