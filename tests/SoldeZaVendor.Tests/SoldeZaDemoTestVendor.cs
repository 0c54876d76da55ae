using SoldeZa.API;
using TradingPlatform.BusinessLayer.Integration;

namespace SoldeZaVendor.Tests;

/// <summary>
/// The vendor's demo trading implementation (SoldeZaTradingVendor, to which PrinoZo hands a demo connection) as the vendor of the tests'
/// connections; PrinoZo itself ends the process at its guard. Its client takes the server's addresses when it is
/// made (before the connection's settings reach it), so they come from Server.
/// </summary>
internal sealed class SoldeZaDemoTestVendor : 넌.SoldeZaTradingVendor
{
    public const string Name = "SoldeZa demo (trading implementation)";

    /// <summary>The server the vendors made from now on talk to.</summary>
    internal static SoldeZaConfig Server { get; set; }

    public SoldeZaDemoTestVendor()
        : base(Server)
    {
    }

    public static VendorMetaData GetVendorMetaData() => new() { VendorName = Name };
}
