// The part's hidden-string table ProtectedStrings is absent. Its accessors return markers made from their own
// names; no text is decoded or guessed.
namespace HuobiGlobalVendor
{
    internal static class ProtectedStrings
    {
        internal static string TrustedExecutableName() => "{TrustedExecutableName}";
        internal static string PrimaryThumbprint() => "{PrimaryThumbprint}";
        internal static string SecondaryThumbprint() => "{SecondaryThumbprint}";
        internal static string TrustedNamePart1() => "{TrustedNamePart1}";
        internal static string TrustedNamePart2() => "{TrustedNamePart2}";
        internal static string TrustedNamePart3() => "{TrustedNamePart3}";
        internal static string TrustedNamePart4() => "{TrustedNamePart4}";
        internal static string SignatureSeparator() => "{SignatureSeparator}";
    }
}

// The part's hidden-string table a.az is absent too. The accessors the written code uses return markers made from
// their names: the derivatives account's id (as the part's AggregateVendor names it), and the derivative private
// routes and body fields as the part's derivative REST clients name them (the margin-mode client, which the linear
// swaps take, and the single-margin one, which the coin-margined swaps take).
namespace a
{
    internal static class az
    {
        internal static string 냉() => "{냉}";
        // the incremental depth message's snapshot event (FillMessage.IsSnapshot)
        internal static string 넌냂() => "{넌냂}";
        // the order form's quantity setting the spot balance calculator (낰.HuobiSpotBalanceCalculator) names its dimension on
        internal static string 낒냶() => "{낒냶}";
        // the channel actions the left-out subscription request and channel action name (subscribe, unsubscribe)
        internal static string 낒냴() => "{낒냴}";
        internal static string 낒냮() => "{낒냮}";

        // the margin-mode client's (isolated) routes: accounts, positions, open orders, place, cancel
        internal static string 낭낟() => "{낭낟}";
        internal static string 낭냘() => "{낭냘}";
        internal static string 낭낚() => "{낭낚}";
        internal static string 낭낲() => "{낭낲}";
        internal static string 낭낢() => "{낭낢}";

        // the single-margin client's routes: open orders, place, cancel
        internal static string 낭넉() => "{낭넉}";
        internal static string 낭낝() => "{낭낝}";
        internal static string 낭낹() => "{낭낹}";

        // the body fields both clients send: the contract code, the order id and the lever rate
        internal static string 낭냴() => "{낭냴}";
        internal static string 낭낕() => "{낭낕}";
        internal static string 낭냖() => "{낭냖}";

        // the order-history routes (margin-mode, single-margin) and the fields both send: page size, trade type, the
        // second zero filter, the fixed field and its value, the day count, the page index
        internal static string 낭냪() => "{낭냪}";
        internal static string 낭냥() => "{낭냥}";
        // the fills routes (margin-mode, single-margin)
        internal static string 낭냚() => "{낭냚}";
        internal static string 낭낼() => "{낭낼}";
        internal static string 낭남() => "{낭남}";
        internal static string 낭낽() => "{낭낽}";
        internal static string 낭넁() => "{낭넁}";
        internal static string 낭넏() => "{낭넏}";
        internal static string 낭냧() => "{낭냧}";
        internal static string 낭냵() => "{낭냵}";
        internal static string 낭낺() => "{낭낺}";
    }
}

// The part's hidden-string table Literals (its spot trading client's sign-in names and values) is absent; the
// accessors the private stream's sign-in uses return markers made from their names.
namespace HuobiGlobalVendor.Trading
{
    internal static class Literals
    {
        internal static string SignatureVersionValue() => "{SignatureVersionValue}";
        internal static string SignatureMethodValue() => "{SignatureMethodValue}";
        internal static string TimestampFormat() => "{TimestampFormat}";
        internal static string AccessKeyIdParam() => "{AccessKeyIdParam}";
        internal static string SignatureMethodParam() => "{SignatureMethodParam}";
        internal static string SignatureVersionParam() => "{SignatureVersionParam}";
        internal static string TimestampParam() => "{TimestampParam}";
        internal static string AuthTypeValue() => "{AuthTypeValue}";
        internal static string SignHttpMethod() => "{SignHttpMethod}";
    }
}
