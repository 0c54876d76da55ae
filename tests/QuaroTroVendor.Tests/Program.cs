using TradingPlatform.BusinessLayer;

namespace QuaroTroVendor.Tests;

/// <summary>
/// Run as a program (<c>dotnet QuaroTroVendor.Tests.dll</c>), this assembly starts as the program does: it loads the
/// core and the parts of its folder (036 among them) and lists their connections. QuaroTro's guard ends it with code 0
/// before "Listed" is written.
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
