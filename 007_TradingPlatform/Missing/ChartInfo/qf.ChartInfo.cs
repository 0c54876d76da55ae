// Chart info area: accessors of the hidden string table g.qf that the template managers
// (src/_/TemplateManagerBase.cs) call and the table file lacks: each returns a marker made from its own name; no text is
// decoded or guessed.
namespace g
{
  internal partial class qf
  {
    public static string 냯낛() => "{냯낛}";
    public static string 냯냫() => "{냯냫}";
    public static string 냯넀() => "{냯넀}";
    public static string 낦() => "{낦}";
    public static string 낒냙() => "{낒냙}";
    public static string 낒넅() => "{낒넅}";
    public static string 냯냹() => "{냯냹}";
    public static string 낒나() => "{낒나}";
    public static string 낒넍() => "{낒넍}";
    public static string 낒냅() => "{낒냅}";
    public static string 낒낞() => "{낒낞}";
    public static string 낒낮() => "{낒낮}";
    public static string 낭낿() => "{낭낿}";
    public static string 낭낒() => "{낭낒}";
    public static string 낭낭() => "{낭낭}";
    public static string 냯넉() => "{냯넉}";
    public static string 냯낥() => "{냯낥}";
  }
}
