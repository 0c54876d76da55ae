namespace 낙;

/// <summary>
/// The steps of a connection builder (src/_/__.7.cs and its per-market subclasses). Each step fills one part of the
/// connection's components and returns the builder, so ConnectionComponentsFactory chains them in order; 너 gives the
/// components built.
/// </summary>
internal interface VendorBuilder
{
    /// <summary>Endpoints, keys and connection kind.</summary>
    VendorBuilder 낿();

    /// <summary>The user's options.</summary>
    VendorBuilder 낒();

    /// <summary>The debug logger (only with trace logs on).</summary>
    VendorBuilder 낭();

    /// <summary>The stream managers' limits.</summary>
    VendorBuilder 넌();

    /// <summary>The stream adapter factories.</summary>
    VendorBuilder 냶();

    /// <summary>The stream managers' configs.</summary>
    VendorBuilder 냎();

    /// <summary>The REST limiters.</summary>
    VendorBuilder 낰();

    /// <summary>The market data client.</summary>
    VendorBuilder 낣();

    /// <summary>The trading client.</summary>
    VendorBuilder 냯();

    /// <summary>The connection's context.</summary>
    VendorBuilder 냬();

    /// <summary>The message factory.</summary>
    VendorBuilder 납();

    /// <summary>The account stream processor.</summary>
    VendorBuilder 낷();

    /// <summary>The external market data vendor.</summary>
    VendorBuilder 냂();

    /// <summary>The market data sub-vendor.</summary>
    VendorBuilder 낤();

    /// <summary>The trading sub-vendor.</summary>
    VendorBuilder 냭();

    BinanceVendorServices 너();
}
