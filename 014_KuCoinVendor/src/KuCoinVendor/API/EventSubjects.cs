/*
 * Groups event subject strings as compile-time constants, so code that compares a message's
 * subject against one of them shares one exact spelling instead of repeating literals.
 */
namespace KuCoinVendor.Api
{
    internal class EventSubjects
    {
        internal const string OrderMarginChange = "orderMargin.change";

        internal const string AvailableBalanceChange = "availableBalance.change";

        internal const string WithdrawHoldChange = "withdrawHold.change";

        internal const string OrderChange = "orderChange";

        internal const string PositionChange = "position.change";

        internal const string StopOrder = "stopOrder";
    }
}
