namespace TradingPlatform.PresentationLayer.Plugins.Signals.StrategiesManager;

/// <summary>
/// The vendor identities the high/low calculator compares a symbol's connection with (absent from the repository; written
/// from HighLowCalculator): the simulator vendor Sim101, whose history has no hour bars. Its name is the class's own.
/// </summary>
internal static class Vendors
{
    internal sealed record VendorIdentity(string Name);

    internal static class Sim101
    {
        public static readonly VendorIdentity Identity = new(nameof(Sim101));
    }
}
