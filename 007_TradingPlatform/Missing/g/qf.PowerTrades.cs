// Chart centre: the hidden string table g.qf's accessors the power-trades area source (src/_/PowerTradesAreaSource.cs)
// calls and the table lacks: no text is decoded; each returns a marker made from its own name.
namespace g
{
  internal partial class qf
  {
    public static string 냭낲() => "{냭낲}";
    public static string 냭낕() => "{냭낕}";
    public static string 냭낶() => "{냭낶}";
    public static string 냭낾() => "{냭낾}";
    public static string 냭낓() => "{냭낓}";
    public static string 냕냜() => "{냕냜}";
    public static string 냭낻() => "{냭낻}";
    public static string 냭냐() => "{냭냐}";
    public static string 냭냝() => "{냭냝}";
    public static string 냭냜() => "{냭냜}";
    public static string 냭냻() => "{냭냻}";
  }
}
