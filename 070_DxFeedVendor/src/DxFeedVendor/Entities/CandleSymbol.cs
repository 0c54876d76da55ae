/*
 * Builds the text form of a candle symbol from a base symbol, an optional exchange and optional
 * period and price type attributes. ToString appends the exchange after a separator, then wraps
 * the attributes in an open/close block. A separator goes between attributes, and the price type
 * follows a prefix.
 */
using System.Text;
using TradingPlatform.BusinessLayer;

namespace DxFeedVendor.Entities
{
	internal class CandleSymbol
	{
		private string baseSymbol;

		private string exchange;

		private CandlePeriod? period;

		private CandlePriceType? priceType;

		public string BaseSymbol
		{
			get
			{
				return baseSymbol;
			}
			set
			{
				baseSymbol = value;
			}
		}

		public string Exghange
		{
			get
			{
				return exchange;
			}
			set
			{
				exchange = value;
			}
		}

		public CandlePeriod? Period
		{
			get
			{
				return period;
			}
			set
			{
				period = value;
			}
		}

		public CandlePriceType? PriceType
		{
			get
			{
				return priceType;
			}
			set
			{
				priceType = value;
			}
		}

		public CandleSymbol(string baseSymbol)
		{
			BaseSymbol = baseSymbol;
		}

		public override string ToString()
		{
			StringBuilder stringBuilder = new StringBuilder();
			// flag records whether any attribute has been written. It is still false at the period
			// step, so a separator can only come before the price type.
			bool flag = false;
			string text = BaseSymbol;
			if (!string.IsNullOrEmpty(Exghange))
			{
				text = text + StringTable.ExchangeSeparator() + Exghange;
			}
			stringBuilder.Append(StringTable.AttributesOpen());
			if (Period.HasValue)
			{
				if (flag)
				{
					stringBuilder.Append(StringTable.AttributeSeparator());
				}
				stringBuilder.Append(Period.ToString());
				flag = true;
			}
			if (PriceType.HasValue)
			{
				if (flag)
				{
					stringBuilder.Append(StringTable.AttributeSeparator());
				}
				stringBuilder.Append(StringTable.PriceTypePrefix() + EnumExtensions.GetEnumMember(PriceType));
				flag = true;
			}
			stringBuilder.Append(StringTable.AttributesClose());
			// The attribute block is attached only if at least one attribute was written; with
			// neither, the result is the base symbol plus any exchange.
			if (flag)
			{
				string text2 = text;
				StringBuilder stringBuilder2 = stringBuilder;
				text = text2 + ((stringBuilder2 != null) ? stringBuilder2.ToString() : null);
			}
			return text;
		}
	}
}
