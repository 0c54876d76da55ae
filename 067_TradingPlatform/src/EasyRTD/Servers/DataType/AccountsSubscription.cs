using System;
using TradingPlatform.BusinessLayer;
using System.Linq;
using TradingPlatform.RTD.Protocol;

namespace EasyRTD.Servers.DataType
{
    /// <summary>
    /// A subscription for accounts list update.
    /// </summary>
    sealed class AccountsSubscription : SubscriptionBase
    {
        /// <summary>
        /// Creates a new subscription for accounts list update.
        /// </summary>
        /// <param name="topicId">The topic identifier.</param>
        /// <param name="onDataUpdate">The callback invoked when data is updated.</param>
        public AccountsSubscription(int topicId, Action<RtdMessageDataBase> onDataUpdate) : base(topicId, onDataUpdate)
        {
            this.Update();

            // Only additions trigger a refresh; removed accounts stay in the published list until
            // the next addition.
            Core.Instance.AccountAdded += this.OnAccountAdded;
        }
        
        private void Update()
        {
            // Example: accounts "A1" and "B2" publish "A1", the separator, then "B2"; with no
            // accounts the result is an empty string.
            var accountsIds = Core.Instance.Accounts.Select(a => a.Id);
            this.OnDataUpdate?.Invoke(
                new RtdMessageDataUpdate<string>
                {
                    TopicId = this.TopicId,
                    Data = string.Join(Strings.RealDataSeparator, accountsIds)
                });
        }

        /// <inheritdoc />
        public override void Dispose()
        {
            Core.Instance.AccountAdded -= this.OnAccountAdded;

            base.Dispose();
        }

        private void OnAccountAdded(Account account)
        {
            this.Update();
        }
    }
}
