namespace 낙;

/// <summary>The broker id manager under its hidden name (BinanceBrokerIdManager of src/_/BinanceVendor.cs).</summary>
internal static class 낙냨
{
    public static BinanceBrokerIdManager Current => BinanceBrokerIdManager.Current;

    /// <summary>The order's own id within a client order id (TryExtractOrderId under its hidden name).</summary>
    public static bool 낿(this BinanceBrokerIdManager manager, string vendorType, string clientOrderId, out string orderId)
        => manager.TryExtractOrderId(vendorType, clientOrderId, out orderId);

    /// <summary>A new client order id for the vendor type (CreateClientOrderId under its hidden name).</summary>
    public static string 낿(this BinanceBrokerIdManager manager, string vendorType, string orderId)
        => manager.CreateClientOrderId(vendorType, orderId);
}
