/*
 * Formats a profit-and-loss double in the currency of the account with the stored id. The account
 * is found through the connection the base class identifies.
 */
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace OandaV20Vendor
{
    public class PnLFormattingDescriptionOanda : FormattingDescription<double>
    {
        private readonly string accountId;
        public PnLFormattingDescriptionOanda(string accountId, double value) : base(value)
        {
            this.accountId = accountId;
        }
        /// <summary>
        /// Treats NaN as invalid, in addition to the base class checks.
        /// </summary>
        protected override bool IsValueValid(double value)
        {
            return !double.IsNaN(value) && base.IsValueValid(value);
        }
        /// <summary>
        /// Looks the account up again on every call. If the connection, its business objects or the
        /// account can't be found, the value prints in invariant culture with no currency, so
        /// 1234.5 becomes "1234.5".
        /// </summary>
        protected override string FormatValue(double value)
        {

            var connection = Core.Instance.Connections[base.ConnectionId];
            var account = connection?.BusinessObjects?.Accounts?.FirstOrDefault(i => i.Id == accountId);
            if (account == null)
                return value.ToString(System.Globalization.CultureInfo.InvariantCulture);

            return account.AccountCurrency.FormatPriceWithCurrency(value);
        }
    }
}
