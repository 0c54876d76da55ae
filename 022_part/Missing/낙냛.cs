namespace 낙;

/// <summary>
/// The steps of a connection builder (src/_/__.7.cs and its per-market subclasses). Each step fills one part of the
/// connection's components and returns the builder, so ConnectionComponentsFactory chains them in order; 너 gives the
/// components built.
/// </summary>
internal interface 낙냛
{
    /// <summary>Endpoints, keys and connection kind.</summary>
    낙냛 낿();

    /// <summary>The user's options.</summary>
    낙냛 낒();

    /// <summary>The debug logger (only with trace logs on).</summary>
    낙냛 낭();

    /// <summary>The stream managers' limits.</summary>
    낙냛 넌();

    /// <summary>The stream adapter factories.</summary>
    낙냛 냶();

    /// <summary>The stream managers' configs.</summary>
    낙냛 냎();

    /// <summary>The REST limiters.</summary>
    낙냛 낰();

    /// <summary>The market data client.</summary>
    낙냛 낣();

    /// <summary>The trading client.</summary>
    낙냛 냯();

    /// <summary>The connection's context.</summary>
    낙냛 냬();

    /// <summary>The message factory.</summary>
    낙냛 납();

    /// <summary>The account stream processor.</summary>
    낙냛 낷();

    /// <summary>The external market data vendor.</summary>
    낙냛 냂();

    /// <summary>The market data sub-vendor.</summary>
    낙냛 낤();

    /// <summary>The trading sub-vendor.</summary>
    낙냛 냭();

    낙냉 너();
}
