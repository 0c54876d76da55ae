/*
 * Pairs a symbol's light and full protocol records and turns raw integer prices and digit counts
 * into decimal values.
 */
using miriNex.ProtoFiles;

namespace miriNexV20Vendor
{
    internal class miriNexSymbol
    {
        public ProtoOALightSymbol MetaInfo { get; private set; }
        public ProtoOASymbol TradingInfo { get; private set; }


        public miriNexSymbol(ProtoOALightSymbol lightSymbol, ProtoOASymbol fullSymbol)
        {
            MetaInfo = lightSymbol;
            TradingInfo = fullSymbol;
        }

        /// <summary>
        /// Casts to long and reuses the signed overload.
        /// </summary>
        internal double FormatSpotPrice(ulong spotPrice)
         => FormatSpotPrice((long)spotPrice);

        /// <summary>
        /// Always divides by 10^5 whatever Digits is, so 123456 becomes 1.23456.
        /// </summary>
        internal double FormatSpotPrice(long spotPrice)
         => spotPrice / System.Math.Pow(10, 5);

        /// <summary>
        /// One unit of the last decimal place, so Digits 5 gives 0.00001.
        /// </summary>
        internal double TickSize
         => System.Math.Pow(10, -TradingInfo.Digits);
    }
}
