namespace PoloniexVendor.Resources
{
    /// <summary>
    /// Texts of the vendor's account rows, sides and value formats.
    /// </summary>
    internal static class PoloniexResources
    {
        public const string OrdersCount = "Orders count";
        public const string MakerFee = "Maker fee";
        public const string TakerFee = "Taker fee";
        public const string ThirtyDayVolume = "30 day volume";
        public const string NextTier = "Next tier";
        public const string PnL = "PnL";
        public const string PositionsCount = "Positions count";
        public const string CollateralValue = "Collateral value";
        public const string PositionsValue = "Positions value";
        public const string LendingFees = "Lending fees";
        public const string NetValue = "Net value";
        public const string BorrowedSymbol = "Borrowed";
        public const string CurrentMargin = "Current margin";
        public const string Percent = "%";
        public const string BitcoinSymbol = "BTC";
        public const string NoneSymbol = "-";
        // Names of the private API's time-in-force flags.
        public const string FOK = "fillOrKill";
        public const string IOC = "immediateOrCancel";
        public const string ValueFormat = "{0} {1}";
        public const string FormatPattern = "F";
        // Account names, as PoloniexTradeBase.Account gives them.
        public const string Exchange = "EXCHANGE";
        public const string Margin = "MARGIN";
        public const string Lending = "LENDING";
        public const string Level2QuoteId = "";
        public const string SideSell = "Sell";
        public const string SideBuy = "Buy";
        public const string SideNone = "None";
        public const string SideUnknown = "Unknown";
        public const string Slash = "/";
        public const string Bitcoin = "Bitcoin";
        public const string Leverage = "Leverage";
        public const string FiatMoney = "Fiat money";
        public const string MaintenanceMargin = "Maintenance margin";
        public const string RequiredMargin = "Required margin";
    }
}
