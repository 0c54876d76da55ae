using TradingPlatform.BusinessLayer;

namespace 낙
{
    /// <inheritdoc/>
    internal class AccountBalanceDataSource : ValueDataSource<double>
    {
        /// <summary>
        /// Underlying account item.
        /// </summary>
        private readonly Account account;

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="account">Account to use as value source.</param>
        public AccountBalanceDataSource(Account account)
            : base()
        {
            this.account = account;
            // The constructor reads Balance from the account, so a null account fails here even
            // though the later methods allow null.
            previousValue = account.Balance;
        }

        /// <inheritdoc/>
        public override void Initialize()
        {
            base.Initialize();

            // Changes are tracked only after Initialize is called; a source that is never initialised never
            // reports anything.
            if (account != null)
                account.Updated += OnAccountUpdated;
        }

        /// <inheritdoc/>
        public override void Dispose()
        {
            base.Dispose();

            if (account != null)
                account.Updated -= OnAccountUpdated;
        }

        /// <summary>
        /// Occurs when value under data source is changed.
        /// </summary>
        /// <param name="account">Account parameters source.</param>
        private void OnAccountUpdated(Account account)
        {
            // A NaN balance is skipped, so the last valid value stays current.
            if (double.IsNaN(account.Balance))
                return;

            base.SetValue(account.Balance);
        }
    }
}
