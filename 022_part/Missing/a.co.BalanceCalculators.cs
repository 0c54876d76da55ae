// Balance calculators: the accessors of the hidden string table (class a.co) the futures and margin balance
// calculators and the margin auto-borrowing call, absent as the rest of the table is. Nothing is decoded: each returns a marker made from its own name.
namespace a;

internal static partial class co
{
    public static string 낭냇() => "{낭냇}";

    public static string 낒냒() => "{낒냒}";

    public static string 낒넊() => "{낒넊}";
}
