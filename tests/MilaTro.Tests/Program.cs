using TradingPlatform.BusinessLayer;

namespace MilaTro.Tests;

/// <summary>
/// Run as a program (<c>dotnet MilaTro.Tests.dll</c>), this assembly starts as the program does: it loads the core and
/// the parts of its folder (001 and the T4 assemblies among them), writes "Loaded" (finding the vendor types runs no
/// static constructor), then lists the connections. MilaTro's guard ends it with code 0 before "Listed" is written.
/// </summary>
internal static class Program
{
    public const string LoadedText = "Loaded";
    public const string ListedText = "Listed:";

    public static int Main()
    {
        Core.Instance.Initialize();
        Console.WriteLine(LoadedText);
        Console.Out.Flush();
        var names = Core.Instance.Connections.ConnectionsInfo.Select(info => info.VendorName);
        Console.WriteLine($"{ListedText} {string.Join(", ", names)}");
        return 2;
    }
}
