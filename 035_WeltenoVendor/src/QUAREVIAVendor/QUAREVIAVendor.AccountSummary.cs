/*
 * Turns an account summary update from the trade-routing feed into a platform account message and
 * pushes it, and also lists the exchanges known to symbol search. ProcessAccountSummaryStatus
 * finds the account in messageAccountCache and writes any new balance and currency back into that
 * cached entry. It then builds a new message from the cached fields and adds one additional-info
 * item for each summary field the update carries. Realized profit/loss and OTE are kept per
 * account between updates so a Total PnL can be shown when only one of them arrives. GetExchanges
 * groups the symbol-search entries by exchange name and shows the acronym from AcronymMap where
 * one exists.
 */
namespace QUAREVIAVendor
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Threading;

    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Integration;

    public sealed partial class QUAREVIAVendor : Vendor
    {
        /// <summary>
        /// Last realized profit/loss and OTE seen for each account, keyed by account id. A missing
        /// key reads as the default tuple (0, 0), so an account starts at zero until its first
        /// value arrives. Entries are written only from ProcessAccountSummaryStatus and are never
        /// removed there.
        /// </summary>
        private readonly Dictionary<string, (double ProfitLoss, double Ote)> accountSummaryPnLParts = new();

        /// <summary>
        /// Handles one summary update. It sends nothing for an account that is not already in
        /// messageAccountCache. The message it pushes holds the cached base fields plus an item for
        /// each field that is present in this update. Fields absent from the update get no item in
        /// this message.
        /// </summary>
        private void ProcessAccountSummaryStatus(TradeRouting2.AccountSummaryStatus accountSummaryStatus)
        {
            // A null update is ignored without pushing anything, so callers may pass through
            // whatever the feed delivers.
            if (accountSummaryStatus == null)
                return;
            // Summaries for accounts that have not been cached yet are dropped silently. The
            // account has to be registered in messageAccountCache before its summaries can produce
            // any output.
            if (!this.messageAccountCache.TryGetValue(accountSummaryStatus.AccountId, out MessageAccount cachedMessageAccount))
                return;
            // The balance is written into the cached account, not only into the outgoing message.
            // A later update that leaves out the balance still reports the last known value.
            if (accountSummaryStatus.ShouldSerializeCurrentBalance())
                cachedMessageAccount.Balance = accountSummaryStatus.CurrentBalance;
            // An empty or null currency leaves the cached AssetId as it was. This keeps the
            // previous asset instead of clearing it.
            if (!string.IsNullOrEmpty(accountSummaryStatus.Currency))
                cachedMessageAccount.AssetId = accountSummaryStatus.Currency;
            // The outgoing message is a new object, and its AccountAdditionalInfo is a new
            // collection made from the cached items. Items added below go into this new
            // collection, so the cached list does not grow with every update. Each update
            // therefore starts again from the same cached base info.
            MessageAccount accountMessage = new()
            {
                AccountId = cachedMessageAccount.AccountId,
                AccountName = cachedMessageAccount.AccountName,
                AssetId = cachedMessageAccount.AssetId,
                NettingType = cachedMessageAccount.NettingType,
                Balance = cachedMessageAccount.Balance,
                AccountAdditionalInfo = new(cachedMessageAccount.AccountAdditionalInfo),
            };
            // Each optional field uses its ShouldSerialize check to test whether the update
            // carries it. An item is added only when the check passes. SortIndex sets the display
            // order: purchasing power at 100 and cash excess at 180 come first, and the detailed
            // figures follow from 2000 upward.
            if (accountSummaryStatus.ShouldSerializePurchasingPower())
                accountMessage.AccountAdditionalInfo.Add(new AdditionalInfoItem()
                {
                    GroupInfo = KEY_GENERAL_GROUP,
                    Id = "Purchasing power",
                    NameKey = loc.key("Purchasing power"),
                    ToolTipKey = loc.key(
                        "Available account funds including balance, realized profit (or loss), collateral and credits. OTE and MVO are included regarding the account risk parameters."),
                    DataType = ComparingType.DOUBLE,
                    Value = accountSummaryStatus.PurchasingPower,
                    SortIndex = 100,
                    FormatingType = AdditionalInfoItemFormatingType.Money
                });
            // Cash excess has no tooltip key. Its item uses the same group and money formatting as
            // the other balance figures.
            if (accountSummaryStatus.ShouldSerializeCashExcess())
                accountMessage.AccountAdditionalInfo.Add(new AdditionalInfoItem()
                {
                    GroupInfo = KEY_GENERAL_GROUP,
                    Id = "CashExcess",
                    NameKey = loc.key("Cash excess"),
                    DataType = ComparingType.DOUBLE,
                    Value = accountSummaryStatus.CashExcess,
                    SortIndex = 180,
                    FormatingType = AdditionalInfoItemFormatingType.Money
                });
            // MVF and MVO come next at 2000 and 2010, followed by OTE and realized profit/loss at
            // 2020 and 2030. Total PnL is placed at 2035, between these figures and the margin
            // items.
            if (accountSummaryStatus.ShouldSerializeMvf())
                accountMessage.AccountAdditionalInfo.Add(new AdditionalInfoItem()
                {
                    GroupInfo = KEY_GENERAL_GROUP,
                    Id = "MVF",
                    NameKey = loc.key("Market value of futures"),
                    ToolTipKey = loc.key(
                        "Market value of futures calculated as the current market trade/best bid/best ask (regarding to the risk account settings) times the number of futures (positive for long and negative for short) in the portfolio."),
                    DataType = ComparingType.DOUBLE,
                    Value = accountSummaryStatus.Mvf,
                    SortIndex = 2000,
                    FormatingType = AdditionalInfoItemFormatingType.Money
                });
            if (accountSummaryStatus.ShouldSerializeMvo())
                accountMessage.AccountAdditionalInfo.Add(new AdditionalInfoItem()
                {
                    GroupInfo = KEY_GENERAL_GROUP,
                    Id = "MVO",
                    NameKey = loc.key("Market value of options"),
                    ToolTipKey = loc.key(
                        " Market value of options calculated as the current market trade/best bid/best ask of the option (regarding to the risk account settings) times the number of options (positive for long options and negative for short options) in the portfolio."),
                    DataType = ComparingType.DOUBLE,
                    Value = accountSummaryStatus.Mvo,
                    SortIndex = 2010,
                    FormatingType = AdditionalInfoItemFormatingType.Money
                });
            // The OTE item shows only the value in this update. The Total PnL below may instead
            // use an OTE that was stored from an earlier update.
            if (accountSummaryStatus.ShouldSerializeOte())
                accountMessage.AccountAdditionalInfo.Add(new AdditionalInfoItem()
                {
                    GroupInfo = KEY_GENERAL_GROUP,
                    Id = "OTE",
                    NameKey = loc.key("Unrealized PnL (OTE)"),
                    ToolTipKey = loc.key(
                        "Open trade equity, or potential profit (or loss) from futures and future-style options positions based on opening price of the position and the current future trade/best bid/best ask (regarding to the risk account settings) or settlement price if trade is not available."),
                    DataType = ComparingType.DOUBLE,
                    Value = accountSummaryStatus.Ote,
                    SortIndex = 2020,
                    FormatingType = AdditionalInfoItemFormatingType.Money
                });
            // The realized profit/loss item appears only when this update carries the field. The
            // value is still stored for Total PnL in the block below.
            if (accountSummaryStatus.ShouldSerializeProfitLoss())
                accountMessage.AccountAdditionalInfo.Add(new AdditionalInfoItem()
                {
                    GroupInfo = KEY_GENERAL_GROUP,
                    Id = "RealizedPnL",
                    NameKey = loc.key("Realized profit/loss."),
                    DataType = ComparingType.DOUBLE,
                    Value = accountSummaryStatus.ProfitLoss,
                    SortIndex = 2030,
                    FormatingType = AdditionalInfoItemFormatingType.Money
                });
            // Total PnL is rebuilt whenever either part arrives, using the last value seen for the
            // part that is missing. For example, a summary with only OTE = 50 after an earlier
            // profit/loss of 120 gives a total of 170. The stored values are kept per account, so
            // one account's figures are never combined with another's. They stay at zero until
            // the first value arrives.
            if (accountSummaryStatus.ShouldSerializeProfitLoss() || accountSummaryStatus.ShouldSerializeOte())
            {
                // TryGetValue gives (0, 0) for an account with no stored parts. A first update
                // that carries only OTE = 30 therefore gives a total of 30.
                this.accountSummaryPnLParts.TryGetValue(cachedMessageAccount.AccountId, out var pnlParts);
                if (accountSummaryStatus.ShouldSerializeProfitLoss())
                {
                    // The latest value is also kept in instance-wide fields. Unlike
                    // accountSummaryPnLParts, these fields are shared by all accounts.
                    this.prevAccountSummaryStatusProfitLoss = accountSummaryStatus.ProfitLoss;
                    pnlParts.ProfitLoss = accountSummaryStatus.ProfitLoss;
                }
                if (accountSummaryStatus.ShouldSerializeOte())
                {
                    // As with profit/loss, the OTE goes both into the shared field and into this
                    // account's tuple.
                    this.prevAccountSummaryStatusOte = accountSummaryStatus.Ote;
                    pnlParts.Ote = accountSummaryStatus.Ote;
                }
                // The tuple is a value type, so changes to pnlParts only affect this local copy.
                // Writing it back to the dictionary is what keeps them for the next update.
                // Without this line the missing part would always read as zero.
                this.accountSummaryPnLParts[cachedMessageAccount.AccountId] = pnlParts;
                // The total is the sum of the two stored parts after this update's values are
                // applied. For example, stored (120, 40) and an update with OTE = 50 give 120 + 50
                // = 170.
                accountMessage.AccountAdditionalInfo.Add(new AdditionalInfoItem()
                {
                    GroupInfo = KEY_GENERAL_GROUP,
                    Id = "TotalPnL",
                    NameKey = loc.key("Total PnL"),
                    DataType = ComparingType.DOUBLE,
                    Value = (pnlParts.ProfitLoss + pnlParts.Ote),
                    SortIndex = 2035,
                    FormatingType = AdditionalInfoItemFormatingType.Money
                });
            }
            // The margin items run from 2040 to 2060: margin credit, total margin, then position
            // margin. All three use money formatting.
            if (accountSummaryStatus.ShouldSerializeMarginCredit())
                accountMessage.AccountAdditionalInfo.Add(new AdditionalInfoItem()
                {
                    GroupInfo = KEY_GENERAL_GROUP,
                    Id = "MarginCredit",
                    NameKey = loc.key("Margin credit"),
                    ToolTipKey = loc.key("Allowable margin credit of the account"),
                    DataType = ComparingType.DOUBLE,
                    Value = accountSummaryStatus.MarginCredit,
                    SortIndex = 2040,
                    FormatingType = AdditionalInfoItemFormatingType.Money
                });
            if (accountSummaryStatus.ShouldSerializeTotalMargin())
                accountMessage.AccountAdditionalInfo.Add(new AdditionalInfoItem()
                {
                    GroupInfo = KEY_GENERAL_GROUP,
                    Id = "TotalMargin",
                    NameKey = loc.key("Total margin"),
                    ToolTipKey = loc.key(
                        "Margin requirement calculated for worst-case based on open positions and working orders."),
                    DataType = ComparingType.DOUBLE,
                    Value = accountSummaryStatus.TotalMargin,
                    SortIndex = 2050,
                    FormatingType = AdditionalInfoItemFormatingType.Money
                });
            // Position margin counts current positions only. Total margin also counts working
            // orders.
            if (accountSummaryStatus.ShouldSerializePositionMargin())
                accountMessage.AccountAdditionalInfo.Add(new AdditionalInfoItem()
                {
                    GroupInfo = KEY_GENERAL_GROUP,
                    Id = "PositionMargin",
                    NameKey = loc.key("Position margin"),
                    ToolTipKey = loc.key("Margin requirement based on current positions only."),
                    DataType = ComparingType.DOUBLE,
                    Value = accountSummaryStatus.PositionMargin,
                    SortIndex = 2060,
                    FormatingType = AdditionalInfoItemFormatingType.Money
                });
            // The statement-based "yesterday" figures run from 2070 to 2100. Each one is added
            // separately, only when the update carries it.
            if (accountSummaryStatus.ShouldSerializeYesterdayBalance())
                accountMessage.AccountAdditionalInfo.Add(new AdditionalInfoItem()
                {
                    GroupInfo = KEY_GENERAL_GROUP,
                    Id = "YesterdayBalance",
                    NameKey = loc.key("Yesterday balance"),
                    ToolTipKey = loc.key("Cash balance from the last statement."),
                    DataType = ComparingType.DOUBLE,
                    Value = accountSummaryStatus.YesterdayBalance,
                    SortIndex = 2070,
                    FormatingType = AdditionalInfoItemFormatingType.Money
                });
            if (accountSummaryStatus.ShouldSerializeYesterdayOte())
                accountMessage.AccountAdditionalInfo.Add(new AdditionalInfoItem()
                {
                    GroupInfo = KEY_GENERAL_GROUP,
                    Id = "YesterdayOte",
                    NameKey = loc.key("Yesterday OTE"),
                    ToolTipKey = loc.key("Open trade equity from the last statement."),
                    DataType = ComparingType.DOUBLE,
                    Value = accountSummaryStatus.YesterdayOte,
                    SortIndex = 2080,
                    FormatingType = AdditionalInfoItemFormatingType.Money
                });
            // Yesterday MVO and yesterday collateral follow the same pattern at 2090 and 2100.
            if (accountSummaryStatus.ShouldSerializeYesterdayMvo())
                accountMessage.AccountAdditionalInfo.Add(new AdditionalInfoItem()
                {
                    GroupInfo = KEY_GENERAL_GROUP,
                    Id = "YesterdayMvo",
                    NameKey = loc.key("Yesterday MVO"),
                    ToolTipKey = loc.key("Market value of options from the last statement."),
                    DataType = ComparingType.DOUBLE,
                    Value = accountSummaryStatus.YesterdayMvo,
                    SortIndex = 2090,
                    FormatingType = AdditionalInfoItemFormatingType.Money
                });
            if (accountSummaryStatus.ShouldSerializeYesterdayCollateral())
                accountMessage.AccountAdditionalInfo.Add(new AdditionalInfoItem()
                {
                    GroupInfo = KEY_GENERAL_GROUP,
                    Id = "YesterdayCollateral",
                    NameKey = loc.key("Yesterday collateral"),
                    ToolTipKey = loc.key("Collateral on Deposit."),
                    DataType = ComparingType.DOUBLE,
                    Value = accountSummaryStatus.YesterdayCollateral,
                    SortIndex = 2100,
                    FormatingType = AdditionalInfoItemFormatingType.Money
                });
            // The value is rounded to two decimals and shown with percent formatting, so 3.14159
            // is shown as 3.14. Math.Round with no mode rounds a midpoint to the even digit, so
            // 1.005 would go to 1.00 if it were stored exactly, though stored doubles often are
            // not.
            if (accountSummaryStatus.ShouldSerializeNetChangePc())
                accountMessage.AccountAdditionalInfo.Add(new AdditionalInfoItem()
                {
                    GroupInfo = KEY_GENERAL_GROUP,
                    Id = "NetChangePc",
                    NameKey = loc.key("Net change"),
                    ToolTipKey = loc.key("(profit_loss / abs(yesterday_balance)) in percentage."),
                    DataType = ComparingType.DOUBLE,
                    Value = Math.Round(accountSummaryStatus.NetChangePc, 2),
                    SortIndex = 2110,
                    FormatingType = AdditionalInfoItemFormatingType.Percent
                });
            // Quantity fields are message objects rather than plain numbers, so presence is
            // checked by null and the value goes through QUAREVIATypeConvertors. These items have no
            // money formatting because they are counts of contracts.
            if (accountSummaryStatus.TotalFilledQty != null)
                accountMessage.AccountAdditionalInfo.Add(new AdditionalInfoItem()
                {
                    GroupInfo = KEY_GENERAL_GROUP,
                    Id = "TotalFilledQty",
                    NameKey = loc.key("Total filled qty"),
                    ToolTipKey = loc.key("Sum of all fill sizes for the current day."),
                    DataType = ComparingType.DOUBLE,
                    Value = QUAREVIATypeConvertors.ToDouble(accountSummaryStatus.TotalFilledQty),
                    SortIndex = 2120
                });
            // The order counts are plain integers checked with ShouldSerialize. Their items use
            // ComparingType.INT with no money formatting. They sort at 2130 to 2132, right after
            // the filled quantity at 2120.
            if (accountSummaryStatus.ShouldSerializeTotalFilledOrders())
                accountMessage.AccountAdditionalInfo.Add(new AdditionalInfoItem()
                {
                    GroupInfo = KEY_GENERAL_GROUP,
                    Id = "TotalFilledOrders",
                    NameKey = loc.key("Total filled orders"),
                    ToolTipKey = loc.key("Count of filled orders for the current day."),
                    DataType = ComparingType.INT,
                    Value = accountSummaryStatus.TotalFilledOrders,
                    SortIndex = 2130
                });
            // The parked and working order counts work like the filled count: one INT item each,
            // added only when present.
            if (accountSummaryStatus.ShouldSerializeTotalParkedOrders())
                accountMessage.AccountAdditionalInfo.Add(new AdditionalInfoItem()
                {
                    GroupInfo = KEY_GENERAL_GROUP,
                    Id = "TotalParkedOrders",
                    NameKey = loc.key("Total parked orders"),
                    ToolTipKey = loc.key("Count of parked orders on the account."),
                    DataType = ComparingType.INT,
                    Value = accountSummaryStatus.TotalParkedOrders,
                    SortIndex = 2131
                });
            if (accountSummaryStatus.ShouldSerializeTotalWorkingOrders())
                accountMessage.AccountAdditionalInfo.Add(new AdditionalInfoItem()
                {
                    GroupInfo = KEY_GENERAL_GROUP,
                    Id = "TotalWorkingOrders",
                    NameKey = loc.key("Total working orders"),
                    ToolTipKey = loc.key("Count of working orders on the account."),
                    DataType = ComparingType.INT,
                    Value = accountSummaryStatus.TotalWorkingOrders,
                    SortIndex = 2132
                });
            if (accountSummaryStatus.LongOpenPositionsQty != null)
                accountMessage.AccountAdditionalInfo.Add(new AdditionalInfoItem()
                {
                    GroupInfo = KEY_GENERAL_GROUP,
                    Id = "LongOpenPositionsQty",
                    NameKey = loc.key("Long open positions qty"),
                    ToolTipKey = loc.key(
                        "Sum of position quantities among all long open positions on the account."),
                    DataType = ComparingType.DOUBLE,
                    Value = QUAREVIATypeConvertors.ToDouble(accountSummaryStatus.LongOpenPositionsQty),
                    SortIndex = 2140
                });
            if (accountSummaryStatus.ShortOpenPositionsQty != null)
                accountMessage.AccountAdditionalInfo.Add(new AdditionalInfoItem()
                {
                    GroupInfo = KEY_GENERAL_GROUP,
                    Id = "ShortOpenPositionsQty",
                    NameKey = loc.key("Short open positions qty"),
                    ToolTipKey = loc.key(
                        "Sum of position quantities among all short open positions on the account."),
                    DataType = ComparingType.DOUBLE,
                    Value = QUAREVIATypeConvertors.ToDouble(accountSummaryStatus.ShortOpenPositionsQty),
                    SortIndex = 2150
                });
            // Minimum days to expiration is an integer count of calendar days. It is the last
            // item, with the highest SortIndex of 2160.
            if (accountSummaryStatus.ShouldSerializeMinDaysTillPositionContractExpiration())
                accountMessage.AccountAdditionalInfo.Add(new AdditionalInfoItem()
                {
                    GroupInfo = KEY_GENERAL_GROUP,
                    Id = "MinDaysTillPositionContractExpiration",
                    NameKey = loc.key("Min days till position contract expiration"),
                    ToolTipKey = loc.key(
                        "Minimal value of days till contract expiration (in calendar days, not trading) among all open positions on the account."),
                    DataType = ComparingType.INT,
                    Value = accountSummaryStatus.MinDaysTillPositionContractExpiration,
                    SortIndex = 2160
                });
            // The message is pushed once, after every present field has been added. Each update
            // yields a single account message, not one message per field.
            this.PushMessage(accountMessage);
        }

        /// <summary>
        /// When true, Vendor could have any (not only pre-defined) value for exchange and pair in MessageSearchSymbol.
        /// </summary>
        public override bool AllowNonFixedList => true;

        /// <summary>
        /// Returns a list of available exchanges
        /// </summary>
        public override IList<MessageExchange> GetExchanges(CancellationToken token) =>
            this.symbolSearchFileWrapper.SymbolSearchInfos.GroupBy(x => x.ExchangeName)
            .Select(x => x.First())
            .Select(x => new MessageExchange()
            {
                Id = x.ExchangeName,
                ExchangeName = SymbolSearchFtpFileWrapper.AcronymMap
                    .TryGetValue(x.ExchangeName, out string? acronym)
                    ? acronym
                    : x.ExchangeName,
            })
            .ToList();
    }
}
