/*
 * Read-only trade view: time, price, size, aggressor side, nullable open interest, validity flag.
 */
namespace DxFeedVendor.VendorModel {
    using System;

    internal interface ITradeInfo {
        DateTime Time { get; }
        double Price { get; }
        double Size { get; }
        global::DxFeedVendor.Quotes.AggressorSide AggressorFlag { get; }
        double? OpenInterest { get; }

        bool IsValidTrade { get; }
    }
}
