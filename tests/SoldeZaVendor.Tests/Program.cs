using TradingPlatform.BusinessLayer;

namespace SoldeZaVendor.Tests;

/// <summary>
/// Run as a program (<c>dotnet SoldeZaVendor.Tests.dll</c>), this assembly starts as the program does: it loads the
/// core and the parts of its folder (010 among them) and lists their connections. With a server's addresses, a user
/// and a password it connects the vendor's demo implementation instead. A guard that stops the program there ends it
/// with code 0 before the result is written.
/// </summary>
internal static class Program
{
    public const string ResultText = "Result:";

    public static int Main(string[] args)
    {
        Core.Instance.Initialize();
        if (args.Length == 4)
        {
            SoldeZaDemoTestVendor.Server = new SoldeZa.API.SoldeZaConfig { BaseRestUrl = args[0], BaseWebSocketUrl = args[1] };
            var result = SoldeZaFixture.CreateConnection(args[2], args[3]).Connect();
            Console.WriteLine($"{ResultText} {result.Success} {result.Message}");
        }
        else
        {
            Console.WriteLine($"{ResultText} {string.Join(", ", Core.Instance.Connections.ConnectionsInfo.Select(info => info.VendorName))}");
        }

        return 2;
    }
}
