/*
 * Declares rollover direction and the four rollover methods, each with its display text in
 * Description.
 */
using System.ComponentModel;

namespace FuturesRolloverScreen.Models
{
    internal enum RolloverDirection
    {
        [Description("Forward")]
        Forward,
        [Description("Backward")]
        Backward,
    }

    internal enum RolloverMethod
    {
        [Description("By volume")]
        ByVolume,
        [Description("Expired")]
        Expired,
        [Description("Expiring soon")]
        ExpiringSoon,
        [Description("All to Next Contract")]
        All
    }
}
