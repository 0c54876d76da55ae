using TradingPlatform.BusinessLayer;

namespace LorneRix.Tests;

/// <summary>
/// Run as a program (<c>dotnet LorneRix.Tests.dll</c>), this assembly starts as the program does: it loads the core and
/// the parts of its folder (044 among them) and lists their connections. The vendor's guard ends it before "Listed".
/// </summary>
internal static class Program
{
    public const string ListedText = "Listed:";

    public static int Main()
    {
        Core.Instance.Initialize();
        var names = Core.Instance.Connections.ConnectionsInfo.Select(info => info.VendorName);
        Console.WriteLine($"{ListedText} {string.Join(", ", names)}");
        return 2;
    }
}
