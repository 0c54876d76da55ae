/*
 * Order status strings in lower camel case, including a rejected reduce-only state.
 */
namespace HyperliquidVendor.Reserved;

internal static class OrderStatuses
{
    public const string Open = "open";
    public const string Canceled = "canceled";
    public const string Filled = "filled";
    public const string ReduceOnlyRejected = "reduceOnlyRejected";
}
