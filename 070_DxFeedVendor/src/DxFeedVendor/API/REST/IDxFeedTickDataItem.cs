namespace DxFeedVendor.API.REST
{
    /// <summary>
    /// Ancestor for object of data that represents info Tick by GET api/tickdata response.
    /// </summary>
    interface IDxFeedTickDataItem
    {
        DateTime Time { get; }
        double Price { get; }
        double Size { get; }
        DxFeedAggressorFlag AggressorFlag { get; }
        /// <summary>
        /// Null when the record carries no open interest.
        /// </summary>
        double? OpenInterest { get; }
        bool IsValidTrade { get; }
    }

    /// <summary>
    /// Optional companion to IDxFeedTickDataItem for records that also name buyer and seller.
    /// </summary>
    interface IDxFeedByuerSellerDataItem
    {
        string Buyer { get; }
        string Seller { get; }
    }
}
