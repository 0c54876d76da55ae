namespace a
{
    /// <summary>
    /// Accessors of the part's hidden string table. The table is not in the repository and is not decoded:
    /// each accessor returns a marker made from its own name.
    /// </summary>
    internal static class o
    {
        internal static string 낒() => "{낒}";
        internal static string 낥() => "{낥}";
        internal static string 낭() => "{낭}";
        internal static string 낿() => "{낿}";
        internal static string 냇() => "{냇}";
        internal static string 냚() => "{냚}";
        internal static string 냵() => "{냵}";
        internal static string 냶() => "{냶}";
        internal static string 넁() => "{넁}";
        internal static string 넉() => "{넉}";
        internal static string 넌() => "{넌}";
        // used by the order types (trade mode and post-only settings)
        internal static string 냍() => "{냍}";
        internal static string 냉() => "{냉}";
        internal static string 냰() => "{냰}";
        internal static string 넆() => "{넆}";
        internal static string 냨() => "{냨}";
        internal static string 낳() => "{낳}";
        // used by the spot vendor CryptoComSpotVendor (messages, separator, additional info)
        internal static string 낒냶() => "{낒냶}";
        internal static string 낒냎() => "{낒냎}";
        internal static string 낒낰() => "{낒낰}";
        internal static string 낒낣() => "{낒낣}";
        internal static string 냈() => "{냈}";
        internal static string 낒냯() => "{낒냯}";
        // used by the Clients/ (channel names, message names, REST paths)
        internal static string 낒낒() => "{낒낒}";
        internal static string 낒낭() => "{낒낭}";
        internal static string 낒낿() => "{낒낿}";
        internal static string 낒넌() => "{낒넌}";
        internal static string 나() => "{나}";
        internal static string 낞() => "{낞}";
        internal static string 낧() => "{낧}";
        internal static string 낮() => "{낮}";
        internal static string 냅() => "{냅}";
        internal static string 냏() => "{냏}";
        internal static string 냑() => "{냑}";
        internal static string 냙() => "{냙}";
        internal static string 냛() => "{냛}";
        internal static string 냝() => "{냝}";
        internal static string 냟() => "{냟}";
        internal static string 냢() => "{냢}";
        internal static string 냲() => "{냲}";
        internal static string 넂() => "{넂}";
        internal static string 넅() => "{넅}";
        internal static string 넍() => "{넍}";
        internal static string 널() => "{널}";
        // used by the trading vendor (CryptoComTradingVendor), its order requests, results and converters
        internal static string 넊() => "{넊}";
        internal static string 낽() => "{낽}";
        internal static string 냹() => "{냹}";
        internal static string 낒낢() => "{낒낢}";
        internal static string 낒낚() => "{낒낚}";
        internal static string 낒냸() => "{낒냸}";
        internal static string 낙() => "{낙}";
        internal static string 낗() => "{낗}";
        internal static string 냺() => "{냺}";
        internal static string 냕() => "{냕}";
        internal static string 냀() => "{냀}";
        internal static string 냫() => "{냫}";
        internal static string 낒낸() => "{낒낸}";
        internal static string 넀() => "{넀}";
        internal static string 낒낕() => "{낒낕}";
        internal static string 낒낶() => "{낒낶}";
        internal static string 냮() => "{냮}";
        internal static string 냣() => "{냣}";
        internal static string 넎() => "{넎}";
        internal static string 냤() => "{냤}";
        internal static string 냡() => "{냡}";
        internal static string 냞() => "{냞}";
        internal static string 냼() => "{냼}";
        internal static string 넄() => "{넄}";
        internal static string 냎() => "{냎}";
        internal static string 낰() => "{낰}";
        internal static string 낣() => "{낣}";
        internal static string 냯() => "{냯}";
        internal static string 냬() => "{냬}";
        internal static string 납() => "{납}";
        internal static string 낷() => "{낷}";
        internal static string 냂() => "{냂}";
        internal static string 낤() => "{낤}";
        internal static string 난() => "{난}";
        internal static string 냭() => "{냭}";
        internal static string 너() => "{너}";
    }
}
