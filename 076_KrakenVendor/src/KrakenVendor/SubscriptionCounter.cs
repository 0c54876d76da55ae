#pragma warning disable CS1591, CS0612

namespace KrakenVendor
{
    using System;
	internal sealed class SubscriptionCounter
	{
		#region Quote
		private int quote;
		public int Quote
		{
			get { return quote; }
			private set { quote = value; }
		}
		#endregion
		#region Level2
		private int level2;
		public int Level2
		{
			get { return level2; }
			private set { level2 = value; }
		}
		#endregion
		#region Last
		private int last;
		public int Last
		{
			get { return last; }
			private set { last = value; }
		}
		#endregion
		#region LastQuoteTimestamp
		private decimal lastQuoteTimestamp;
		public decimal LastQuoteTimestamp
		{
			get { return lastQuoteTimestamp; }
			set { lastQuoteTimestamp = value; }
		}
		#endregion
		#region LastTradeTimestamp
		private decimal lastTradeTimestamp;
		public decimal LastTradeTimestamp
		{
			get { return lastTradeTimestamp; }
			set { lastTradeTimestamp = value; }
		}
		#endregion
		public void AddQuote()
		{
			Quote++;
		}
		public void RemoveQuote()
		{
			// The clamp keeps an unmatched remove at zero: 0 - 1 gives Max(0, -1) = 0.
			Quote = Math.Max(0, Quote - 1);
			if (Quote == 0)
				LastQuoteTimestamp = decimal.Zero;
		}
		public void AddLevel2()
		{
			Level2++;
		}
		public void RemoveLevel2()
		{
			// Level2 has no timestamp, so nothing is reset here.
			Level2 = Math.Max(0, Level2 - 1);
		}
		public void AddLast()
		{
			Last++;
		}
		public void RemoveLast()
		{
			Last = Math.Max(0, Last - 1);
			if (Last == 0)
				LastTradeTimestamp = decimal.Zero;
		}
	}
}
#pragma warning restore CS1591, CS0612
