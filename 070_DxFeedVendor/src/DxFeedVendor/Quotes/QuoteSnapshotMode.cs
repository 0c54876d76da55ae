/*
 * Two quote snapshot modes; Full is value 0, the default.
 */
namespace DxFeedVendor.Quotes {
    internal enum QuoteSnapshotMode {
        Full,
        Delta
    }
}
