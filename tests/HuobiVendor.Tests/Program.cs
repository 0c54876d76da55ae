using TradingPlatform.BusinessLayer;

namespace HuobiVendor.Tests;

/// <summary>
/// Run as a program (<c>dotnet HuobiVendor.Tests.dll</c>), this assembly starts as the program does: it loads the core
/// and the parts of its folder (041 among them) and lists their connections. A guard that stops there ends it with
/// code 0 before "Listed" is written.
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
