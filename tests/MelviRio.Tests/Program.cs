namespace MelviRio.Tests;

/// <summary>
/// Run as a program (<c>dotnet MelviRio.Tests.dll</c>), this assembly asks the part's public connection class for its
/// metadata, as the core does when it lists connections. Its static constructor (the signature and same-build guards)
/// runs first and ends the program with code 0 before "Listed" is written.
/// </summary>
internal static class Program
{
    public const string ListedText = "Listed:";

    public static int Main()
    {
        var metaData = global::MelviRio.MelviRio.GetVendorMetaData();
        Console.WriteLine($"{ListedText} {metaData.VendorName}");
        return 2;
    }
}
