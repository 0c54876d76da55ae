/*
 * Publishes one named field of one account to an RTD cell and republishes it each time the account
 * raises Updated. The constructor checks the optional connection name, resolves the account and
 * sends the first value; a failure at either step throws ArgumentException to the caller. Update
 * then turns the data value name into either a string or a double message. Dispose detaches the
 * Updated handler.
 */
using System;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.RTD.Protocol;

namespace EasyRTD.Servers.DataType
{
    /// <summary>
    /// A subscription for account data.
    /// </summary>
    sealed class AccountSubscription : SubscriptionBase
    {
        /// <summary>
        /// Resolved once in the constructor. A failed lookup throws, so it is never null after
        /// construction; Update reads from it and Dispose detaches from its Updated event.
        /// </summary>
        private readonly Account _account;
        /// <summary>
        /// Names the field to publish. A null or empty argument falls back to
        /// DataType.Account.NAME, so a bare account reference shows the account name.
        /// </summary>
        private readonly string _dataValue;

        /// <summary>
        /// Creates a new subscription for account data.
        /// </summary>
        /// <param name="topicId">The topic identifier.</param>
        /// <param name="onDataUpdate">The callback invoked when data is updated.</param>
        /// <param name="id">The account ID.</param>
        /// <param name="dataValue">The data value to subscribe to.</param>
        /// <param name="connectionName">The name of the account connection.</param>
        public AccountSubscription(int topicId, Action<RtdMessageDataBase> onDataUpdate, string id, string dataValue, string connectionName)
            : base(topicId, onDataUpdate)
        {
            this._dataValue = dataValue;
            if (string.IsNullOrEmpty(this._dataValue))
            {
                this._dataValue = DataType.Account.NAME;
            }

            // A given connection name must match an existing connection, so an unknown connection
            // is reported apart from an unknown account. A null or empty name skips this check,
            // and the lookup below then matches an account on any connection.
            if (!string.IsNullOrEmpty(connectionName) && !Core.Instance.Connections.All.Any(connection => connection.Name == connectionName))
            {
                throw new ArgumentException(Strings.ConnectionNotFoundPrefix + connectionName + Strings.ConnectionNotFoundSuffix);
            }

            // Takes the first account whose Id matches and, if a connection name was given, whose
            // connection has that name. With no connection name, if two connections hold the same
            // Id, the first in Core.Instance.Accounts wins.
            this._account = Core.Instance.Accounts.FirstOrDefault(account => account.Id == id && (string.IsNullOrEmpty(connectionName) || account.Connection.Name == connectionName));
            if (this._account == null)
            {
                throw new ArgumentException(Strings.AccountNotFoundPrefix + id);
            }

            // The first value is pushed before the handler is attached, so the cell is filled at
            // once rather than after the account's first change.
            this.Update();
            this._account.Updated += this.AccountOnUpdated;
        }

        /// <inheritdoc />
        public override void Dispose()
        {
            if (this._account != null)
            {
                this._account.Updated -= this.AccountOnUpdated;
            }

            base.Dispose();
        }

        private void Update()
        {
            string data = null;
            double valueData = 0;

            switch (this._dataValue)
            {
                case DataType.Account.ID:
                    data = this._account.Id;
                    break;
                case DataType.Account.NAME:
                    data = this._account.Name;
                    break;
                case DataType.Account.CONNECTION:
                    data = this._account.Connection.Name;
                    break;
                case DataType.Account.BALANCE:
                    valueData = this._account.Balance;
                    break;
                case DataType.Account.NETTING_TYPE:
                    data = this._account.NettingType.ToString();
                    break;
                case DataType.Account.CURRENCY:
                    data = this._account.AccountCurrency?.Name;
                    break;
                case DataType.Account.IS_LOCKED:
                    data = this._account.IsLocked().ToString();
                    break;
                case DataType.Account.PROPERTIES:
                    data = Core.Instance.CustomAccountPropertiesProvider.GetProperty(this._account, DataType.Account.PROPERTIES) as string;
                    break;
                default:
                    // Any other name is looked up in the account's additional info. A name found
                    // neither there nor among the constants throws, which during construction
                    // fails the subscription.
                    if (this._account.AdditionalInfo != null && this._account.AdditionalInfo.TryGetItem(this._dataValue, out var additionalInfo))
                    {
                        switch (additionalInfo.DataType)
                        {
                            case ComparingType.Double:
                            case ComparingType.Float:
                            case ComparingType.Decimal:
                                // A numeric conversion: a boxed float, decimal or double is
                                // converted to a double.
                                valueData = Convert.ToDouble(additionalInfo.Value);
                                break;
                            default:
                                data = additionalInfo.Value.ToString();
                                break;
                        }
                    }
                    else
                    {
                        throw new ArgumentException(Strings.NotSupportedDataTypePrefix + this._dataValue + Strings.NotSupportedDataTypeSuffix);
                    }
                    break;
            }

            // The message type follows from data being null. Balance and numeric additional info
            // go out as double. So does a string case that produced null, such as an account with
            // no currency, which is sent as 0.
            if (data != null)
            {
                this.OnDataUpdate?.Invoke(
                    new RtdMessageDataUpdate<string>
                    {
                        TopicId = this.TopicId,
                        Data = data
                    });
            }
            else
            {
                this.OnDataUpdate?.Invoke(
                    new RtdMessageDataUpdate<double>
                    {
                        TopicId = this.TopicId,
                        Data = valueData
                    });
            }
        }

        private void AccountOnUpdated(Account account)
        {
            this.Update();
        }
    }
}
