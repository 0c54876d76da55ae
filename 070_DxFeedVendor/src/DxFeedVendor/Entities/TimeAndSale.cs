/*
 * Holds one trade print: symbol, time, exchange code, price, size, optional bid and ask, sale
 * conditions, buyer, seller and an integer flag word. Setting Flags to a value caches its binary
 * text in flagBits. IsValidTrade and AggressorFlag read single bits from that text by counting
 * from its right end. Until Flags has been given a value, those two return their fallbacks, false
 * and Undefined.
 */
using System;
using TradingPlatform.BusinessLayer;
using DxFeedVendor.Models;

namespace DxFeedVendor.Entities
{
	internal class TimeAndSale : IDataEvent, ITradeData
	{
		private const char SetBit = '1';

		private const char ClearBit = '0';

		private string eventSymbol;

		private DateTime time;

		private string exchangeCode;

		private double price;

		private double size;

		private double? bidPrice;

		private double? askPrice;

		private string saleConditions;

		private int? flags;

		internal string flagBits;

		private string buyer;

		private string seller;

		public string EventSymbol
		{
			get
			{
				return eventSymbol;
			}
			set
			{
				eventSymbol = value;
			}
		}

		public DateTime Time
		{
			get
			{
				return time;
			}
			set
			{
				time = value;
			}
		}

		public string ExchangeCode
		{
			get
			{
				return exchangeCode;
			}
			set
			{
				exchangeCode = value;
			}
		}

		public double Price
		{
			get
			{
				return price;
			}
			set
			{
				price = value;
			}
		}

		public double Size
		{
			get
			{
				return size;
			}
			set
			{
				size = value;
			}
		}

		public double? BidPrice
		{
			get
			{
				return bidPrice;
			}
			set
			{
				bidPrice = value;
			}
		}

		public double? AskPrice
		{
			get
			{
				return askPrice;
			}
			set
			{
				askPrice = value;
			}
		}

		public string SaleConditions
		{
			get
			{
				return saleConditions;
			}
			set
			{
				saleConditions = value;
			}
		}

		public int? Flags
		{
			get
			{
				return flags;
			}
			set
			{
				flags = value;
				if (value.HasValue)
				{
					// Base-2 conversion drops leading zeros, so the string's length depends on the
					// highest set bit, and the readers below index from its end.
					flagBits = Convert.ToString(flags.Value, 2);
				}
			}
		}

		public string Buyer
		{
			get
			{
				return buyer;
			}
			set
			{
				buyer = value;
			}
		}

		public string Seller
		{
			get
			{
				return seller;
			}
			set
			{
				seller = value;
			}
		}

		public bool IsValidTrade
		{
			get
			{
				// flagBits[Length - 3] is bit 2 counted from the least significant bit. Flags 4
				// gives "100" and true, while Flags 3 gives "11", which is too short, so false.
				if (flagBits == null || flagBits.Length < 3)
				{
					return false;
				}
				
					return flagBits[flagBits.Length - 3] == '1';
				
			}
		}

		public TradeSide AggressorFlag
		{
			get
			{
				if (flagBits == null)
				{
					return TradeSide.Undefined;
				}
				// t is bit 5 and ag is bit 6, each read as '0' when the string is too short. Flags
				// 32 ("100000") gives Buy, Flags 64 ("1000000") gives Sell, and 96 or 0 gives
				// Undefined.
				char t = ((flagBits.Length >= 6) ? flagBits[flagBits.Length - 6] : '0');
				char ag = ((flagBits.Length >= 7) ? flagBits[flagBits.Length - 7] : '0');
				if (ag == '0' && t == '1')
				{
					return TradeSide.Buy;
				}
				if (ag == '1' && t == '0')
				{
					return TradeSide.Sell;
				}
				return TradeSide.Undefined;
			}
		}

		/// <summary>
		/// Open interest is not carried, so this is always null.
		/// </summary>
		public double? OpenInterest => null;
	}
}
