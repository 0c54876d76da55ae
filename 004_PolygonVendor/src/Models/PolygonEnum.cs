/*
 * Groups string constants for classifying instruments: PolygonType holds upper-case type names,
 * PolygonCode holds upper-case type codes, and PolygonMarket holds lower-case market names. All
 * three classes are static and hold only const fields, so they keep no state and need no call
 * order. Each value is fixed at compile time and embedded wherever it is referenced.
 */
namespace PolygonVendor.Models
{
    /// <summary>
    /// Polygonの型タイプ
    /// </summary>
    internal static class  PolygonType
    {
        /// <summary>
        /// Every value here is its member name in upper case, so the identifier alone shows the
        /// string.
        /// </summary>
        public const string AlphaIndex = "ALPHAINDEX";
        public const string Etf = "ETF";
        public const string Etmf = "ETMF";
        public const string Etn = "ETN";
        public const string Index = "INDEX";
        public const string Settlement = "SETTLEMENT";
        public const string Spot = "SPOT";
        public const string SubProd = "SUBPROD";
        public const string Wc = "WC";
    }

    /// <summary>
    /// 各PolygonのタイプのコードのEnum
    /// https://polygon.io/glossary/us/stocks/type-codes
    /// </summary>
    internal static class PolygonCode
    {
        /// <summary>
        /// As in PolygonType, each code is its member name in upper case.
        /// </summary>
        public const string Adrc = "ADRC";
        public const string Adrp = "ADRP";
        public const string Adrr = "ADRR";
        public const string Adrw = "ADRW";
        public const string Basket = "BASKET";
        public const string Bond = "BOND";
        public const string Cef = "CEF";
        public const string Cs = "CS";
        public const string Etp = "ETP";
        public const string Fdr = "FDR";
        public const string Fund = "FUND";
        public const string Gdr = "GDR";
        public const string Ltdp = "LTDP";
        /// <summary>
        /// PolygonCode.Mf is "MF" while PolygonMarket.Mf is "mf", so references need the class
        /// name, and only a case-sensitive comparison tells the two values apart.
        /// </summary>
        public const string Mf = "MF";
        public const string Mlp = "MLP";
        public const string Nvdr = "NVDR";
        public const string Nyrs = "NYRS";
        public const string Ost = "OST";
        public const string Pfd = "PFD";
        public const string Pub = "PUB";
        public const string Reit = "REIT";
        public const string Right = "RIGHT";
        public const string Rylt = "RYLT";
        public const string Sdr = "SDR";
        public const string Si = "SI";
        public const string Sp = "SP";
        public const string Trak = "TRAK";
        public const string Unit = "UNIT";
        public const string Warrant = "WARRANT";
        public const string Wrt = "WRT";
    }

    /// <summary>
    /// Polygon固有の分類
    /// </summary>
    internal static class PolygonMarket
    {
        /// <summary>
        /// Market names are lower case, unlike the type and code constants above.
        /// </summary>
        public const string Stocks   = "stocks";
        public const string Indices  = "indices";
        public const string Mf       = "mf";
        public const string Mmf      = "mmf";
        public const string Bonds    = "bonds";
        public const string Fx       = "fx";
        public const string Crypto   = "crypto";
    }
}
