/*
 * Read-only buyer and seller strings attached to an order.
 */
namespace DxFeedVendor.VendorModel {
    internal interface IOrderCounterparty {
        string Buyer { get; }
        string Seller { get; }
    }
}
