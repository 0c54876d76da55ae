using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace DxFeedVendor.API.Models
{
    /// <summary>
    /// Represent Tradingplatform Period in DXFeed representation in connection with multiplier.
    /// </summary>
    struct DxFeedPeriod
    {
        public DxFeedBasePeriod BasePeriod { get; private set; }
        /// <summary>
        /// Multiplier for Period. For example 15 sec.. 
        /// </summary>
        public int Multiplier { get; private set; }

        public DxFeedPeriod(int multiplier, DxFeedBasePeriod basePeriod)
        {
            BasePeriod = basePeriod;
            Multiplier = multiplier;
        }

        /// <summary>
        /// Tick yields an empty string; a multiplier of 1 or less is omitted, so (15, Second) gives
        /// "15s" and (1, Minute) gives "m".
        /// </summary>
        public override string ToString()
        {
            var resultSb = new System.Text.StringBuilder();

            if (BasePeriod != DxFeedBasePeriod.Tick)
            {
                // Multiplier is not validated, so zero or negative values silently fall back to
                // the bare base period.
                if (Multiplier > 1)
                {
                    resultSb.Append(Multiplier);
                }
                resultSb.Append(BasePeriod.GetEnumMember());
            }

            return resultSb.ToString();
        }
    }
}
