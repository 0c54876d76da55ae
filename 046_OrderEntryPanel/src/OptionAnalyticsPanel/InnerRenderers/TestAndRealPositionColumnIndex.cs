/*
 * Holds the zero-based positions of selected columns in the static column list of
 * TestAndRealPositionColumnDefinition, for code that addresses cells by index. The values must
 * follow that list's order: Strike price sits at 5, Delta at 25 and Group at 34.
 */
using OptionAnalyticsPanel.RealBacktestRenderers;

namespace OptionAnalyticsPanel.InnerRenderers
{
    internal class TestAndRealPositionColumnIndex
    {
        #region Static Fields and Constants

        internal const int STRIKE_COLUMN_ID = 5;
        internal const int SIDE_COLUMN_ID = 6;
        internal const int QUANTITY_COLUMN_ID = 7;
        internal const int OPENPRICE_COLUMN_ID = 8;
        internal const int CURRENTPRICE_COLUMN_ID = 9;
        internal const int ORDERTYPE_COLUMN_ID = 21;
        internal const int TRIGGERPRICE_COLUMN_ID = 22;
      
        /// <summary>
        /// Delta through Rho are consecutive, from 25 to 29, in the same order as the column list.
        /// </summary>
        internal const int DELTA_COLUMN_ID = 25;
        internal const int GAMMA_COLUMN_ID = 26;
        internal const int THETA_COLUMN_ID = 27;
        internal const int VEGA_COLUMN_ID = 28;
        internal const int RHO_COLUMN_ID = 29;

        internal const int GROSSPL_COLUMN_ID = 10;
        internal const int FEE_COLUMN_ID = 11;
        internal const int NETPL_COLUMN_ID = 12;

        /// <summary>
        /// These four follow Days to expire at 30 and run from 31 to 34, the end of the list.
        /// </summary>
        internal const int ANALYZE_COLUMN_ID = 31;
        internal const int PLACE_COLUMN_ID = 32;
        internal const int REMOVE_COLUMN_ID = 33;
        internal const int GROUP_COLUMN_ID = 34;

        #endregion
    }
}
