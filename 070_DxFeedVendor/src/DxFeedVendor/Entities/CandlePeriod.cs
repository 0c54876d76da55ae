/*
 * Value type pairing a base candle period with an integer multiplier, and rendering the two as the
 * period text of a candle symbol.
 */
using System.Text;
using TradingPlatform.BusinessLayer;

namespace DxFeedVendor.Entities
{
	internal struct CandlePeriod
	{
		private CandlePeriodType basePeriod;

		private int multiplier;

		public CandlePeriodType BasePeriod
		{
			readonly get
			{
				return basePeriod;
			}
			private set
			{
				basePeriod = value;
			}
		}

		public int Multiplier
		{
			readonly get
			{
				return multiplier;
			}
			private set
			{
				multiplier = value;
			}
		}

		public CandlePeriod(int multiplier, CandlePeriodType basePeriod)
		{
			// A struct constructor must assign every field before it may call the property
			// setters, so the fields get defaults first.
			this.basePeriod = default;
			this.multiplier = 0;
			BasePeriod = basePeriod;
			Multiplier = multiplier;
		}

		public override string ToString()
		{
			StringBuilder stringBuilder = new StringBuilder();
			// A zero base period gives an empty string. A multiplier of 1 or less is left out, so
			// multiplier 5 gives "5" plus the base period's enum member text, and multiplier 1
			// gives the member text alone.
			if (BasePeriod != 0)
			{
				if (Multiplier > 1)
				{
					stringBuilder.Append(Multiplier);
				}
				stringBuilder.Append(EnumExtensions.GetEnumMember(BasePeriod));
			}
			return stringBuilder.ToString();
		}
	}
}
