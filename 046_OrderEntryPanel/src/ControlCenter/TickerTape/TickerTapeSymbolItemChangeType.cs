/*
 * Two ways a ticker shows its change. Each EnumMember value is the display string that
 * TickerTapeViewController sends out and matches back.
 */
using System.Runtime.Serialization;
using TradingPlatform.BusinessLayer;

namespace ControlCenter.TickerTape
{
    enum TickerTapeSymbolItemChangeType
    {
        [EnumMember(Value = "Relative change, %")]
        RelativeChange,
        [EnumMember(Value = "Absolute change")]
        AbsoluteChange
    }
}
