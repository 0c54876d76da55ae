/*
 * Fixes zero-based positions for sixteen signal table columns, numbered contiguously from 0 to 15,
 * so code can address a column by name rather than by number.
 */
namespace TradingSignalsPanel.Misc
{
    internal static class TradingSignalTableColumnIndex
    {
        public const int SYMBOL = 0;
        public const int ACTION = 1;
        public const int ENTRY = 2;
        public const int TARGET = 3;
        public const int STOP = 4;
        public const int CONFIDENCE = 5;
        public const int PROFITABILITY = 6;
        public const int SIGNAL_STATUS = 7;
        public const int DESCRIPTION = 8;
        public const int PUBLISHED = 9;
        public const int UPDATED = 10;
        /// <summary>
        /// EXPIRES_AT and EXPIRES are separate adjacent columns, 11 and 12.
        /// </summary>
        public const int EXPIRES_AT = 11;
        public const int EXPIRES = 12;
        public const int DURATION = 13;
        public const int SOURCE = 14;
        public const int OPEN_ORDER_ENTRY = 15;
    }
}
