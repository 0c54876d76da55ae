/*
 * Toggles dual-side positions with a flag fixed at construction.
 */
using Refit;

namespace BinanceAPI.QueryParams
{
    public class BinanceChangePositionModeQueryParams : BinanceQueryParams
    {
        /// <summary>
        /// Getter-only bool, so every instance sends an explicit true or false.
        /// </summary>
        [AliasAs("dualSidePosition")]
        public bool IsDualSidePosition { get; }
        public BinanceChangePositionModeQueryParams(bool isDualSidePosition)
        {
            IsDualSidePosition = isDualSidePosition;
        }
    }
}
