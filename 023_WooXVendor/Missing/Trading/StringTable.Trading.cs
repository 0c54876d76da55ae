namespace WooXVendor
{
    /// <summary>The private REST paths and parameter names WooXApiClient's trading members use: markers, as the part's other wire names.</summary>
    internal static partial class StringTable
    {
        internal static string AccountInfoPath() => "{AccountInfoPath}";
        internal static string BalancesPath() => "{BalancesPath}";
        internal static string OrdersPath() => "{OrdersPath}";
        internal static string OrderPath() => "{OrderPath}";
        internal static string AlgoOrdersPath() => "{AlgoOrdersPath}";
        internal static string AlgoOrderPath() => "{AlgoOrderPath}";
        internal static string PositionsPath() => "{PositionsPath}";
        internal static string TradesPath() => "{TradesPath}";
        internal static string TickersPath() => "{TickersPath}";
        internal static string AssetHistoryPath() => "{AssetHistoryPath}";
        internal static string TransfersPath() => "{TransfersPath}";
        internal static string AccountModePath() => "{AccountModePath}";
        internal static string PositionModePath() => "{PositionModePath}";
        internal static string LeveragePath() => "{LeveragePath}";
        internal static string StatusParam() => "{StatusParam}";
        internal static string OrderIdParam() => "{OrderIdParam}";
        internal static string TokenParam() => "{TokenParam}";
        internal static string TokenSideParam() => "{TokenSideParam}";
    }
}
