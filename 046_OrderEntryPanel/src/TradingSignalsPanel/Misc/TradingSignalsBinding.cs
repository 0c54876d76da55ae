/*
 * Collects fourteen string constants, two command keys and twelve signal field keys, each value
 * being the camelCase form of its constant name.
 */
namespace TradingSignalsPanel.Misc
{
    internal static class TradingSignalsBinding
    {
        public const string OPEN_DETAILS_SCREEN_COMMAND = "openDetailsScreenCommand";

        public const string OPEN_ORDER_ENTRY_COMMAND = "openOrderEntryCommand";

        public const string SOURCE = "source";

        public const string STATUS = "status";

        public const string CONFIDENCE = "confidence";

        public const string ENTRY = "entry";

        public const string TARGET = "target";

        public const string STOP = "stop";

        public const string PUBLISHED = "published";

        public const string EXPIRES_AT = "expiresAt";

        public const string DURATION = "duration";

        public const string DETAILS = "details";

        /// <summary>
        /// The update time and the update comment have separate keys, so each is referenced
        /// independently.
        /// </summary>
        public const string UPDATED_AT = "updatedAt";

        public const string UPDATED_COMMENT = "updatedComment";
    }
}
