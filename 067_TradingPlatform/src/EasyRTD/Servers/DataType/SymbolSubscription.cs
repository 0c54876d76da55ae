/*
 * Publishes one named value of a symbol to an RTD cell as text and republishes it each time the
 * symbol raises Updated. The constructor only starts a background task. That task resolves the
 * symbol, stores it, sends the first value and attaches the handler. Dispose detaches the handler
 * if the symbol had been found by then. Update checks the symbol's additional info first, then a
 * public instance property of that name read by reflection.
 */
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.RTD.Protocol;

namespace EasyRTD.Servers.DataType
{
    /// <summary>
    /// A subscription for symbol data.
    /// </summary>
    sealed class SymbolSubscription : SymbolSubscriptionBase
    {
        /// <summary>
        /// Not readonly because it is assigned on the background task. It stays null until the
        /// lookup succeeds, which is why Dispose checks it.
        /// </summary>
        private Symbol _symbol;
        private readonly string _dataValue;

        /// <summary>
        /// Creates a new subscription for symbol data.
        /// </summary>
        /// <param name="topicId">The topic identifier.</param>
        /// <param name="onDataUpdate">The callback invoked when data is updated.</param>
        /// <param name="symbolId">The symbol ID.</param>
        /// <param name="dataValue">The data value to subscribe to.</param>
        /// <param name="connectionName">The name of the symbol connection.</param>
        public SymbolSubscription(int topicId, Action<RtdMessageDataBase> onDataUpdate, string symbolId, string dataValue, string connectionName)
            : base(topicId, onDataUpdate)
        {
            this._dataValue = dataValue;
            if (string.IsNullOrEmpty(this._dataValue))
            {
                // An empty name falls back to the constant DataType.Account.NAME, the same default
                // that AccountSubscription uses.
                this._dataValue = DataType.Account.NAME;
            }

            this.UpdateAsync(symbolId, connectionName, this.cancellationToken);
        }

        /// <inheritdoc />
        public override void Dispose()
        {
            if (this._symbol != null)
            {
                this._symbol.Updated -= this.OnSymbolUpdated;
            }

            base.Dispose();
        }

        private void UpdateAsync(string symbolId, string connectionName, System.Threading.CancellationToken cancellationToken)
        {
            System.Threading.Tasks.Task.Factory.StartNew(() =>
            {
                try
                {
                    this._symbol = GetSymbol(symbolId, connectionName);
                    if (this._symbol == null)
                    {
                        throw new ArgumentException(Strings.SymbolNotFoundPrefix + symbolId + Strings.SymbolNotFoundSuffix);
                    }

                    // The first value goes out before the handler is attached, so the cell does
                    // not wait for the symbol's first change.
                    this.Update();
                    this._symbol.Updated += this.OnSymbolUpdated;
                }
                catch (ArgumentException exception)
                {
                    this.OnDataUpdate?.Invoke(
                        new RtdMessageDataUpdate<string>
                        {
                            TopicId = this.TopicId,
                            Data = exception.Message
                        });
                }
                catch (Exception exception)
                {
                    Core.Instance.Loggers.Log(exception);
                }
            }, cancellationToken);
        }

        private void OnSymbolUpdated(Symbol symbol)
        {
            this.Update();
        }

        private void Update()
        {
            try
            {
                string data = string.Empty;
                // Additional info takes priority, so an item that shares a property's name hides
                // that property.
                if (this._symbol.AdditionalInfo != null && this._symbol.AdditionalInfo.TryGetItem(this._dataValue, out var additionalInfo))
                {
                    data = additionalInfo.Value.ToString();
                }
                else
                {
                    // GetProperty searches the symbol's runtime type, so public properties
                    // declared on derived types are found too. Names must match in case, since
                    // IgnoreCase is not set.
                    var property = this._symbol.GetType().GetProperty(this._dataValue, System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.GetProperty);
                    if (property != null)
                    {
                        data = property.GetValue(this._symbol, null).ToString();
                    }
                    else
                    {
                        // An unknown name does not throw here. The cell gets a message text
                        // instead, and gets it again on every later symbol update.
                        data = Strings.NotSupportedDataTypePrefix + this._dataValue + Strings.NotSupportedDataTypeSuffix;
                    }
                }

                this.OnDataUpdate?.Invoke(
                    new RtdMessageDataUpdate<string>
                    {
                        TopicId = this.TopicId,
                        Data = data
                    });
            }
            catch (ArgumentException exception)
            {
                this.OnDataUpdate?.Invoke(
                    new RtdMessageDataUpdate<string>
                    {
                        TopicId = this.TopicId,
                        Data = exception.Message
                    });
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception);
            }
        }
    }
}
