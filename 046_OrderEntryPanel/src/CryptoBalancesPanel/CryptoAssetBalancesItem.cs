/*
 * Turns one crypto asset balance into a table row. GetCellValue switches on a column index and
 * returns both the raw value, used for sorting, and the display text. The Equity BTC, Total BTC
 * and Total USD columns keep the last value and its formatted text, so an unchanged value reuses
 * the earlier string. The Percentage column divides this asset's BTC total by the sum of every
 * balance in the owning account.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace CryptoBalancesPanel
{
    internal sealed class CryptoAssetBalancesItem : TableItem
    {
        #region Constants
        /// <summary>
        /// Each index is the position of its column in columnsDefinition, so the constants and the
        /// list must be kept in the same order.
        /// </summary>
        internal const int INDEX_ASSET_NAME = 0;
        internal const int INDEX_TOTAL = 1;
        internal const int INDEX_AVAILABLE = 2;
        internal const int INDEX_RESERVED = 3;
        internal const int INDEX_DEBT = 4;
        internal const int INDEX_EQUITY = 5;
        internal const int INDEX_EQUITY_BTC = 6;
        internal const int INDEX_TOTAL_BTC = 7;
        internal const int INDEX_TOTAL_USD = 8;
        internal const int INDEX_PERCENTAGE = 9;
        /// <summary>
        /// The TP, SL and Actions indices have no case in GetCellValue, so these cells return a
        /// null value and null text.
        /// </summary>
        public const int INDEX_TP_CELL = 10;
        public const int INDEX_SL_CELL = 11;
        internal const int INDEX_ACTIONS = 12;
        internal const int INDEX_CONNECTION = 13;
        internal const int INDEX_ISO_CODE = 14;


        /// <summary>
        /// Number of decimals passed to Format for the BTC columns and for the USD column.
        /// </summary>
        internal const int PRECISION_BTC = 5;
        internal const int PRECISION_USD = 2;
        #endregion

        #region Definition
        public override List<TableColumnDefinition> ColumnsDefinition => columnsDefinition;

        /// <summary>
        /// MenuIndex is independent of list position: Connection sits at position 13 with MenuIndex
        /// 2, and ISO code sits at 14 with MenuIndex 1.
        /// </summary>
        private static readonly List<TableColumnDefinition> columnsDefinition = new List<TableColumnDefinition>()
        {
            new TableColumnDefinition(loc.key("Asset name"), TableComparingType.String, 70){MenuIndex = 0},
            new TableColumnDefinition(loc.key("Total"), TableComparingType.Numeric, 70){ MenuIndex = 3 },
            new TableColumnDefinition(loc.key("Available"), TableComparingType.Numeric, 70){ MenuIndex = 4 },
            new TableColumnDefinition(loc.key("Reserved"), TableComparingType.Numeric, 70){ MenuIndex = 5 },
            new TableColumnDefinition(loc.key("Debt"), TableComparingType.Numeric, 70) { MenuIndex = 6 },
            new TableColumnDefinition(loc.key("Equity"), TableComparingType.Numeric, 70){MenuIndex = 7},
            new TableColumnDefinition(loc.key("Equity BTC"), TableComparingType.Numeric, 70) {MenuIndex = 8},
            new TableColumnDefinition(loc.key("Total BTC"), TableComparingType.Numeric, 70) {MenuIndex = 9},
            new TableColumnDefinition(loc.key("Total USD"), TableComparingType.Numeric, 70) {MenuIndex = 10},
            new TableColumnDefinition(loc.key("Percentage"), TableComparingType.Numeric, 70){MenuIndex = 11},

            new TableColumnDefinition(loc.key("Local TP"), TableComparingType.String, 70){ Hidden = true, MenuIndex = 12},
            new TableColumnDefinition(loc.key("Local SL"), TableComparingType.String, 70) {Hidden= true, MenuIndex = 13},
            new TableColumnDefinition(loc.key("Actions"), TableComparingType.String, 70) {Hidden = true, MenuIndex = 14},

            new TableColumnDefinition(loc.key("Connection"), TableComparingType.String, 70){MenuIndex = 2},
            new TableColumnDefinition(loc.key("ISO code"), TableComparingType.String, 70){Visible = false, MenuIndex = 1}
        };
        #endregion

        #region Fields
        private readonly CryptoAccount cryptoAccount;
        /// <summary>
        /// Each value/text pair caches the last result of one converted column. It is compared with
        /// the current value on the next call.
        /// </summary>
        private double balancesEquityInBTCPrevValue;
        private string balancesEquityInBTCPrevFormattedValue;
        private double balancesTotalInBTCPrevValue;
        private string balancesTotalInBTCPrevFormattedValue;
        private double balancesTotalInUSDPrevValue;
        private string balancesTotalInUSDPrevFormattedValue;
        #endregion

        #region Constructors
        public CryptoAssetBalancesItem()
        {
        }

        public CryptoAssetBalancesItem(CryptoAssetBalances cryptoAssetBalances, CryptoAccount cryptoAccount)
        {
            DataObject = cryptoAssetBalances;
            this.cryptoAccount = cryptoAccount;

            // Seeding with NaN makes the first equality test false, because NaN never equals
            // anything, so the first call formats a value instead of returning the still-null
            // cached text. A NaN balance therefore gets reformatted on every call.
            balancesEquityInBTCPrevValue = double.NaN;
            balancesTotalInBTCPrevValue = double.NaN;
            balancesTotalInUSDPrevValue = double.NaN;
        }
        #endregion

        #region Methods

        public override (object, string) GetCellValue(int columnIndex, bool requireFormattedValue = true, bool showUnit = true)
        {
            // This is null if DataObject is not a CryptoAssetBalances. Every case except
            // Connection and ISO code dereferences balance directly.
            var balance = DataObject as CryptoAssetBalances;

            string formattedValue = null;
            object value = null;
            switch (columnIndex)
            {
                case INDEX_ASSET_NAME:
                    value = balance.Asset.Name;
                    break;

                case INDEX_TOTAL:
                    formattedValue = balance.Asset.FormatPrice(balance.TotalBalance);
                    value = balance.TotalBalance;
                    break;

                case INDEX_AVAILABLE:
                    formattedValue = balance.Asset.FormatPrice(balance.AvailableBalance);
                    value = balance.AvailableBalance;
                    break;

                case INDEX_RESERVED:
                    formattedValue = balance.Asset.FormatPrice(balance.ReservedBalance);
                    value = balance.ReservedBalance;
                    break;

                case INDEX_DEBT:
                    formattedValue = balance.Asset.FormatPrice(balance.Debt);
                    value = balance.Debt;
                    break;

                case INDEX_EQUITY:
                    formattedValue = balance.Asset.FormatPrice(balance.Equity);
                    value = balance.Equity;
                    break;

                case INDEX_EQUITY_BTC:
                    // An exact double comparison. Any change, however small, produces a freshly
                    // formatted string.
                    if (balance.EquityInBTC == balancesEquityInBTCPrevValue)
                    {
                        formattedValue = balancesEquityInBTCPrevFormattedValue;
                    }
                    else
                    {
                        formattedValue = balance.EquityInBTC.Format(PRECISION_BTC, false) + " BTC";
                    }
                    value = balance.EquityInBTC;

                    // Both cache fields are updated on either branch, so the next call compares
                    // against this call's value.
                    balancesEquityInBTCPrevValue = balance.EquityInBTC;
                    balancesEquityInBTCPrevFormattedValue = formattedValue;
                    break;

                case INDEX_TOTAL_BTC:
                    if (balance.TotalInBTC == balancesTotalInBTCPrevValue)
                    {
                        formattedValue = balancesTotalInBTCPrevFormattedValue;
                    }
                    else
                    {
                        formattedValue = balance.TotalInBTC.Format(PRECISION_BTC, false) + " BTC";
                    }
                    value = balance.TotalInBTC;

                    balancesTotalInBTCPrevValue = balance.TotalInBTC;
                    balancesTotalInBTCPrevFormattedValue = formattedValue;
                    break;

                case INDEX_TOTAL_USD:
                    if (balance.TotalInUSD == balancesTotalInUSDPrevValue)
                    {
                        formattedValue = balancesTotalInUSDPrevFormattedValue;
                    }
                    else
                    {
                        // The USD text is Format's output with two decimals and a "$" suffix,
                        // rather than the " BTC" suffix used by the two columns above.
                        formattedValue = balance.TotalInUSD.Format(PRECISION_USD, false) + "$";
                    }
                    value = balance.TotalInUSD;

                    balancesTotalInUSDPrevValue = balance.TotalInUSD;
                    balancesTotalInUSDPrevFormattedValue = formattedValue;
                    break;

                case INDEX_PERCENTAGE:
                    // The sum is null when the account or its Balances is null; that case shows
                    // "N/A". An empty Balances collection sums to 0 and falls into the
                    // zero-percent branch.
                    var totalSum = cryptoAccount?.Balances?.Sum(b => b.TotalInBTC);

                    if (totalSum == null)
                    {
                        formattedValue = "N/A";
                        value = double.NaN;
                    }
                    else if (totalSum == 0 || balance.TotalInBTC == 0)
                    {
                        // A zero total or a zero asset value shows 0 % and avoids dividing by
                        // zero.
                        formattedValue = (0).ToString("p");
                        value = 0d;
                    }
                    else
                    {
                        // The share is rounded to four decimals before "p" formatting. For
                        // example, 1 BTC out of 3 BTC gives 0.3333, which displays as about 33.33
                        // %, with the exact text depending on the current culture.
                        double percentage = Math.Round(balance.TotalInBTC / (double)totalSum, 4);

                        value = percentage;
                        formattedValue = percentage.ToString("p");
                    }
                    break;

                case INDEX_CONNECTION:
                    // Connection and ISO code are the only cases that tolerate a null balance, in
                    // which case they return null.
                    value = balance?.Connection?.Name;
                    break;

                case INDEX_ISO_CODE:
                    value = balance?.Asset?.IsoCode;
                    break;
            }

            // Columns that set only a value, such as asset name, connection and ISO code, get
            // their text from ToString. The numeric columns always fill formattedValue whatever
            // requireFormattedValue is, and a column with no case returns (null, null).
            if (requireFormattedValue && formattedValue == null && value != null)
                formattedValue = value.ToString();

            return (value, formattedValue);
        }
        #endregion
    }
}
