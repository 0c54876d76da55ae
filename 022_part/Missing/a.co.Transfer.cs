// The wallet transfer's (WalletTransferOperation.cs; its form in BinanceTradingVendorBase.cs) accessors of the hidden string table: markers made from their names.
namespace a;

internal static partial class co
{
    public static string 낒낝() => "{낒낝}";

    public static string 낒낢() => "{낒낢}";

    public static string 낒낪() => "{낒낪}";

    public static string 낒낯() => "{낒낯}";

    public static string 낒낱() => "{낒낱}";

    public static string 낒내() => "{낒내}";

    public static string 낒낶() => "{낒낶}";

    public static string 낒낹() => "{낒낹}";

    public static string 낒냓() => "{낒냓}";

    public static string 낒냯() => "{낒냯}";

    public static string 낒냽() => "{낒냽}";

    public static string 냎낟() => "{냎낟}";

    public static string 냎냆() => "{냎냆}";

    public static string 냎냋() => "{냎냋}";

    public static string 넌낣() => "{넌낣}";

    public static string 넌납() => "{넌납}";

    public static string 넌낷() => "{넌낷}";

    public static string 넌냬() => "{넌냬}";

    public static string 넌냯() => "{넌냯}";
}
