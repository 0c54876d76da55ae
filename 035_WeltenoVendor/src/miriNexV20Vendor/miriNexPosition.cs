/*
 * Wraps a protocol position message with its account id, plus PnL values, a conversion symbol and
 * a cross-reverse flag that are set separately.
 */
using miriNex.ProtoFiles;
using TradingPlatform.BusinessLayer;

namespace miriNexV20Vendor
{
    internal class miriNexPosition
    {
        public ProtoOAPosition MetaData { get; set; }
        public long AccountId { get; set; }

        /// <summary>
        /// Returns twice the value Extensions.FromMonetary gives for Commission, and throws when
        /// MetaData is null.
        /// </summary>
        public double FullCommisison => Extensions.FromMonetary(MetaData.Commission) * 2;

        public PnLItem GrossPnl { get; set; }
        public ProtoOALightSymbol ConversionSymbol { get; internal set; }
        public PnLItem NetPnl { get; internal set; }
        public bool IsCrossReverse { get; internal set; }
    }
}
