namespace GateIOVendor
{
    /// <summary>
    /// A fill of the exchange, as the part's GateIOSpotPersonalTrade says it is; the built code reads that model itself,
    /// so the interface asks for nothing.
    /// </summary>
    internal interface IGateIOTrade
    {
    }
}
