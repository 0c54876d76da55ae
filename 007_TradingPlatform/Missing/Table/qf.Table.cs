// The hidden string accessors the table area calls that g.qf lacks: each returns a marker made from its own name.
namespace g
{
  internal partial class qf
  {
    public static string PluralDollar() => "{PluralDollar}";

    public static string NumberGroupSeparator() => "{NumberGroupSeparator}";
  }
}
