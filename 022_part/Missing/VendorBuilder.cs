namespace 낙;

/// <summary>
/// The steps of a connection builder (src/_/VendorBuilderBase.cs and its per-market subclasses). Each step fills one part of the
/// connection's components and returns the builder, so ConnectionComponentsFactory chains them in order; Build gives the
/// components built.
/// </summary>
internal interface VendorBuilder
{
    /// <summary>Endpoints, keys and connection kind.</summary>
    VendorBuilder InitConnectionInfo();

    /// <summary>The user's options.</summary>
    VendorBuilder InitVendorSettings();

    /// <summary>The debug logger (only with trace logs on).</summary>
    VendorBuilder InitDebugLogger();

    /// <summary>The stream managers' limits.</summary>
    VendorBuilder InitStreamLimits();

    /// <summary>The stream adapter factories.</summary>
    VendorBuilder InitStreamAdapterFactories();

    /// <summary>The stream managers' configs.</summary>
    VendorBuilder InitStreamConnectionManagerConfigs();

    /// <summary>The REST limiters.</summary>
    VendorBuilder InitApiLimiters();

    /// <summary>The market data client.</summary>
    VendorBuilder InitMarketDataApiClient();

    /// <summary>The trading client.</summary>
    VendorBuilder InitTradingApiClient();

    /// <summary>The connection's context.</summary>
    VendorBuilder InitContext();

    /// <summary>The message factory.</summary>
    VendorBuilder InitFactory();

    /// <summary>The account stream processor.</summary>
    VendorBuilder InitAccountStreamProcessor();

    /// <summary>The external market data vendor.</summary>
    VendorBuilder InitExternalVendor();

    /// <summary>The market data sub-vendor.</summary>
    VendorBuilder InitSymbolVendor();

    /// <summary>The trading sub-vendor.</summary>
    VendorBuilder InitTradingVendor();

    BinanceVendorServices Build();
}
