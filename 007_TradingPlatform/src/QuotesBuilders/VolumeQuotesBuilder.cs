/*
 * Adds lot-size handling to the base builder so that DOM sizes can be fitted to the symbol's
 * limits.
 */
namespace QuotesBuilders
{
    internal abstract class VolumeQuotesBuilder : QuotesBuilder
    {
        private readonly bool _fixedVolume;
        private readonly double _volume;

        protected VolumeQuotesBuilder(TradingPlatform.BusinessLayer.Integration.MessageSymbol symbol, bool fixedVolume, double volume)
                    : base(symbol)
        {
            _fixedVolume = fixedVolume;
            _volume = volume;
        }

        /// <summary>
        /// A fixed volume takes priority over everything else. Otherwise NaN maps to MaxLot, values
        /// are clamped to MinLot and MaxLot, and in-range values round down to a LotStep multiple,
        /// so 2.37 with step 0.1 gives 2.3.
        /// </summary>
        protected double NormalizeVolume(double volume)
        {
            if (_fixedVolume)
            {
                return _volume;
            }

            if (double.IsNaN(volume))
            {
                return Symbol.MaxLot;
            }

            if (volume < Symbol.MinLot)
            {
                return Symbol.MinLot;
            }

            if (volume > Symbol.MaxLot)
            {
                return Symbol.MaxLot;
            }

            return (int)(volume / Symbol.LotStep) * Symbol.LotStep;
        }
    }
}
