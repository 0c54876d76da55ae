/*
 * Holds flags telling a caller which trading actions are currently permitted. Only code in the
 * same assembly can create an instance or set its stored flags, because the constructor and every
 * setter are internal; other code only reads them. EnableFlatten and AllowReverseAndCancel store
 * nothing and are recomputed from the stored flags on every read.
 */
namespace TradingPlatform.PresentationLayer.Plugins
{
    public class AllowedTradingOperationsResult
    {
        public bool IsTradingAllowed { get; internal set; }


        //-------------------------------------

        /// <summary>
        /// Calculates if Flatten button should be enabled
        /// </summary>
        public bool EnableFlatten => HaveOpenOrders || HaveOpenPositions;

        public bool EnableFlattenAll { get; internal set; }


        //-------------------------------------

        public bool EnableCancelBuy { get; internal set; }

        public bool EnableCancelSell { get; internal set; }

        public bool EnableCancelStops { get; internal set; }

        public bool EnableCancelLimits { get; internal set; }

        public bool EnableCancelDays { get; internal set; }

        public bool EnableCancelGTCs { get; internal set; }


        //-------------------------------------

        public bool HaveOpenOrders { get; internal set; }

        /// <summary>
        /// Read by EnableFlatten, which is true when either this or HaveOpenOrders is set.
        /// </summary>
        public bool HaveOpenPositions { get; internal set; }

        public bool AllowReversePosition { get; internal set; }

        /// <summary>
        /// For example, with AllowReversePosition true and HaveOpenOrders false, this yields false.
        /// </summary>
        public bool AllowReverseAndCancel => AllowReversePosition && HaveOpenOrders;

        //-------------------------------------

        public bool AllowBreakEven { get; internal set; }

        public bool EnableBreakEven { get; internal set; }


        //-------------------------------------

        public bool AllowedAdjustSlTp { get; internal set; }

        /// <summary>
        /// All flags start false until code in the assembly sets them.
        /// </summary>
        internal AllowedTradingOperationsResult()
        {
        }
    }
}
