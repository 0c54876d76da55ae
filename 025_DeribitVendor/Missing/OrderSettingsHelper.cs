// The order settings helpers the part's order types (OrderSettingsHelper) and its trading vendor (DeribitOrderSettings)
// call: both are the part's IList_SettingItem.getSetting (constants.cs) under other names. StringTable is a hidden
// string table of the order types, the withdrawals report, the instrument and the bars: not in the repository, not guessed; each accessor returns a marker of its name.
using TradingPlatform.BusinessLayer;
using TradingPlatform.VendorAPI.Deribit;

namespace DeribitVendor
{
    internal static class DeribitOrderSettings
    {
        public static IList<SettingItem> GetOrderSettings(SymbolType symbolType, string orderTypeId, TimeInForce timeInForce, bool editMode) =>
            IList_SettingItem.getSetting(symbolType, orderTypeId, timeInForce, editMode);
    }
}

namespace DeribitVendor.API
{
    internal static class OrderSettingsHelper
    {
        public static IList<SettingItem> GetAdditionalSettings(OrderRequestParameters parameters) => IList_SettingItem.getSetting(parameters);
    }
}

namespace DeribitVendor
{
    internal static class StringTable
    {
        internal static string SyntheticPrefix() => "{SyntheticPrefix}";

        internal static string UsdcCurrency() => "{UsdcCurrency}";

        internal static string StatusOk() => "{StatusOk}";

        internal static string StatusNoData() => "{StatusNoData}";

        internal static string JsonRpcVersion() => "{JsonRpcVersion}";

        internal static string StopMarketId() => "{StopMarketId}";

        internal static string StopMarketName() => "{StopMarketName}";

        internal static string OrderTypeSection() => "{OrderTypeSection}";

        internal static string CreatedColumn() => "{CreatedColumn}";

        internal static string ConfirmedColumn() => "{ConfirmedColumn}";

        internal static string IdColumn() => "{IdColumn}";

        internal static string TransactionIdColumn() => "{TransactionIdColumn}";

        internal static string CurrencyColumn() => "{CurrencyColumn}";

        internal static string AmountColumn() => "{AmountColumn}";

        internal static string FeeColumn() => "{FeeColumn}";

        internal static string PriorityColumn() => "{PriorityColumn}";

        internal static string StateColumn() => "{StateColumn}";

        internal static string UpdatedColumn() => "{UpdatedColumn}";
    }
}
