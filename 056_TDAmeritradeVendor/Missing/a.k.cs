// Stands in for an absent holder of 056_TDAmeritradeVendor (its data is not in the repository). Every member
// returns a marker made from its own name; no text is guessed.
namespace a
{
    internal static class k
    {
        internal static string 낒낔() => "{낒낔}";
        internal static string 낒낖() => "{낒낖}";
        internal static string 낒낛() => "{낒낛}";
        internal static string 낒낝() => "{낒낝}";
        internal static string 낒낡() => "{낒낡}";
        internal static string 낒낥() => "{낒낥}";
        internal static string 낒낧() => "{낒낧}";
        internal static string 낒낪() => "{낒낪}";
        internal static string 낒낯() => "{낒낯}";
        internal static string 낒낱() => "{낒낱}";
        internal static string 낒낳() => "{낒낳}";
        internal static string 낒내() => "{낒내}";
        internal static string 낒낶() => "{낒낶}";
        internal static string 낒낹() => "{낒낹}";
        internal static string 낒낼() => "{낒낼}";
        internal static string 낒냃() => "{낒냃}";
        internal static string 낒냈() => "{낒냈}";
        internal static string 낒냉() => "{낒냉}";
        internal static string 낒냊() => "{낒냊}";
        internal static string 낒냌() => "{낒냌}";
        internal static string 낒냍() => "{낒냍}";
        internal static string 낒냏() => "{낒냏}";
        internal static string 낒냒() => "{낒냒}";
        internal static string 낒냓() => "{낒냓}";
        internal static string 낒냔() => "{낒냔}";
        internal static string 낒냗() => "{낒냗}";
        internal static string 낒냙() => "{낒냙}";
        internal static string 낒냛() => "{낒냛}";
        internal static string 낒냢() => "{낒냢}";
        internal static string 낒냥() => "{낒냥}";
        internal static string 낒냦() => "{낒냦}";
        internal static string 낒냨() => "{낒냨}";
        internal static string 낒냩() => "{낒냩}";
        internal static string 낒냫() => "{낒냫}";
        internal static string 낒냰() => "{낒냰}";
        internal static string 낒냱() => "{낒냱}";
        internal static string 낒냲() => "{낒냲}";
        internal static string 낒냳() => "{낒냳}";
        internal static string 낒냷() => "{낒냷}";
        internal static string 낒냹() => "{낒냹}";
        internal static string 낒냺() => "{낒냺}";
        internal static string 낒냽() => "{낒냽}";
        internal static string 낒냾() => "{낒냾}";
        internal static string 낒넀() => "{낒넀}";
        internal static string 낒넂() => "{낒넂}";
        internal static string 낒넃() => "{낒넃}";
        internal static string 낒넆() => "{낒넆}";
        internal static string 낒넉() => "{낒넉}";
        internal static string 낒넋() => "{낒넋}";
        internal static string 낒널() => "{낒널}";
        internal static string 낒넑() => "{낒넑}";
        internal static string 냒() => "{냒}";
        internal static string 넌낓() => "{넌낓}";
        internal static string 넌낔() => "{넌낔}";
        internal static string 넌낕() => "{넌낕}";
        internal static string 넌낖() => "{넌낖}";
        internal static string 넌낡() => "{넌낡}";
        internal static string 넌낢() => "{넌낢}";
        internal static string 넌낫() => "{넌낫}";
        internal static string 넌낲() => "{넌낲}";
        internal static string 넌낶() => "{넌낶}";
        internal static string 넌낻() => "{넌낻}";
        internal static string 넌낾() => "{넌낾}";
        internal static string 넌냁() => "{넌냁}";
        internal static string 넌냃() => "{넌냃}";
        internal static string 넌냍() => "{넌냍}";
        internal static string 넌냐() => "{넌냐}";
        internal static string 넌냒() => "{넌냒}";
        internal static string 넌냔() => "{넌냔}";
        internal static string 넌냗() => "{넌냗}";
        internal static string 넌냜() => "{넌냜}";
        internal static string 넌냝() => "{넌냝}";
        internal static string 넌냠() => "{넌냠}";
        internal static string 넌냦() => "{넌냦}";
        internal static string 넌냩() => "{넌냩}";
        internal static string 넌냱() => "{넌냱}";
        internal static string 넌냳() => "{넌냳}";
        internal static string 넌냻() => "{넌냻}";
        internal static string 넌냾() => "{넌냾}";
        internal static string 넌냿() => "{넌냿}";
        internal static string 넌넃() => "{넌넃}";
        internal static string 넌넇() => "{넌넇}";
        internal static string 넌넊() => "{넌넊}";
        internal static string 넌넋() => "{넌넋}";
    }
}

namespace a
{
    /// <summary>Accessors of the part's hidden names of its futures-symbol pattern: markers from their own names.</summary>
    internal static class symInf
    {
        internal static string symInfPattern => "{symInfPattern}";
        internal static string root => "{root}";
        internal static string year => "{year}";
        internal static string month => "{month}";
        internal static string ndx => "{ndx}";
        internal static string svr => "{svr}";
        internal static string mt => "{mt}";
        internal static string rl => "{rl}";
        internal static string es => "{es}";
        internal static string zt => "{zt}";
        internal static string tf => "{tf}";
        internal static string zf => "{zf}";
        internal static string zn => "{zn}";
        internal static string g6 => "{g6}";
        internal static string gc => "{gc}";
        internal static string nq => "{nq}";
    }

    /// <summary>Accessors of the guard's hidden file names and thumbprints: markers from their own names.</summary>
    internal static class vendorFiles
    {
        internal static string name => "{name}";
        internal static string primThumb => "{primThumb}";
        internal static string secThumb => "{secThumb}";
    }

    /// <summary>Accessors of the guard's hidden application names: markers from their own names.</summary>
    internal static class appsExeFiles
    {
        internal static string bidApp => "{bidApp}";
        internal static string askApp => "{askApp}";
        internal static string barTrades => "{barTrades}";
        internal static string floats => "{floats}";
    }

    /// <summary>Accessors of the streamer's hidden service/command names: markers from their own names.</summary>
    internal static class metodsAndReqsNames
    {
        internal static string admin => "{admin}";
        internal const string login = "{login}";
    }
}
