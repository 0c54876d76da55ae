using System.Reflection;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace HistoryProcessors.Tests;

internal static class TestSymbols
{
    // A symbol as a connection makes it from its message (the core's constructor is internal).
    public static Symbol WithTickSize(double tickSize) => (Symbol)Activator.CreateInstance(typeof(Symbol),
        BindingFlags.NonPublic | BindingFlags.Instance, null, new object[] { new MessageSymbol("S") { TickSize = tickSize }, null }, null);
}
