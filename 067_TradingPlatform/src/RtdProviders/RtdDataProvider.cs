using System;
using System.Collections.Concurrent;
using System.Linq;
using TradingPlatform.RTD;
using TradingPlatform.RTD.Internal;
using TradingPlatform.RTD.Server;
using EasyRTD.Servers.DataType;
using TradingPlatform.RTD.Protocol;
using TradingPlatform.BusinessLayer;
using Protocol = TradingPlatform.RTD.Protocol;

namespace RtdProviders
{
    /// <summary>
    /// Provides the base implementation for real-time data (RTD) providers that respond to topic-based data
    /// requests.
    /// </summary>
    /// <remarks>Derive from this class to implement custom RTD data sources. Use <see cref="Create"/> to build
    /// the provider that matches a connection request.</remarks>
    internal abstract class RtdDataProvider: IDisposable
    {
        /// <summary>
        /// Identifies the topic in every message this provider sends.
        /// </summary>
        protected readonly int topicId;
        protected readonly Action<RtdMessageDataBase> sendMessage;

        /// <summary>
        /// Initializes a new instance of the data provider base class with the specified topic identifier.
        /// </summary>
        /// <param name="topicId">The identifier of the data topic served by this instance.</param>
        /// <param name="sendMessage">The action used to deliver RTD messages.</param>
        public RtdDataProvider(int topicId, Action<RtdMessageDataBase> sendMessage)
        {
            this.topicId = topicId;
            this.sendMessage = sendMessage;
        }

        /// <summary>
        /// Creates and returns an RTD (Real-Time Data) provider instance based on the specified connection parameters.
        /// </summary>
        /// <remarks>This method inspects the provided connection parameters to determine which RTD
        /// provider type to instantiate. Supported provider types include symbol subscriptions, DOM data, spread
        /// information, and various tick and price data sources. If no matching provider type is found, an
        /// <see cref="ArgumentException"/> is thrown. The returned object should be disposed when no longer needed to
        /// release resources.</remarks>
        /// <param name="message">The connection data message containing the necessary parameters to initialize the RTD provider.</param>
        /// <param name="sendMessage">An action to be invoked for each RTD message produced by the provider.</param>
        /// <param name="tableDataProviders">A concurrent dictionary mapping provider keys to RTD table data provider instances. Used to resolve table
        /// data providers referenced in the connection parameters.</param>
        /// <returns>An instance of <see cref="RtdDataProvider"/> corresponding to the requested data provider type as
        /// specified in the connection parameters.</returns>
        public static RtdDataProvider Create(RtdMessageDataConnect message, Action<RtdMessageDataBase> sendMessage, ConcurrentDictionary<string, IRTDTableDataProvider> tableDataProviders)
        {
            // The first string picks the provider type; a missing entry gives null and ends in the
            // unknown-type exception below.
            string providerType = message.Strings.ElementAtOrDefault(0);

            switch (providerType) {
                case 낖.낒:
                    // A missing second string becomes empty instead of null.
                    return new ExchangesSubscription(message.TopicId, sendMessage, message.Strings.ElementAtOrDefault(1) ?? string.Empty);

                case 낖.넌: {
                    string symbolId = message.Strings.ElementAtOrDefault(1);

                    // An empty symbol is rejected before any provider is built, so providers never
                    // get a null or empty symbol.
                    if (string.IsNullOrEmpty(symbolId)) {
                        throw new ArgumentException(낖.낷);
                    }
                    // Optional parameters may be null when the request has fewer strings.
                    string parameter1 = message.Strings.ElementAtOrDefault(2);
                    string parameter2 = message.Strings.ElementAtOrDefault(3);

                    return new SymbolSubscription(message.TopicId, sendMessage, symbolId, parameter1, parameter2);
                }
                case 낖.냶: {
                    string symbolId = message.Strings.ElementAtOrDefault(1);

                    if (string.IsNullOrEmpty(symbolId)) {
                        throw new ArgumentException(낖.낷);
                    }
                    string field = message.Strings.ElementAtOrDefault(2);

                    // An empty field falls back to the default field, so a bare symbol request is
                    // still valid.
                    if (string.IsNullOrEmpty(field)) {
                        field = 낖.냂;
                    }
                    string connectionName = message.Strings.ElementAtOrDefault(3);

                    // Connection names on the forbidden list are refused; null or empty names pass
                    // and are resolved across all connections later.
                    if (ForbiddenConnectionNames.Contains(connectionName)) {
                        throw new ArgumentException(낖.낤 + connectionName);
                    }

                    // Each field maps to one provider class; an unlisted field falls through to
                    // the exception after the switch.
                    switch (field) {
                        case 낖.냂:
                            return new BidDataTopic(message.TopicId, sendMessage, symbolId, connectionName);

                        case 낖.냣:
                            return new BidSizeDataTopic(message.TopicId, sendMessage, symbolId, connectionName);

                        case 낖.냭:
                            return new AskDataTopic(message.TopicId, sendMessage, symbolId, connectionName);

                        case 낖.넎:
                            return new AskSizeDataTopic(message.TopicId, sendMessage, symbolId, connectionName);

                        case 낖.냤:
                            return new LastDataTopic(message.TopicId, sendMessage, symbolId, connectionName);

                        case 낖.냕:
                            return new LastSizeDataTopic(message.TopicId, sendMessage, symbolId, connectionName);

                        case 낖.냀:
                            return new LastDateTimeDataTopic(message.TopicId, sendMessage, symbolId, connectionName);

                        case 낖.냼:
                            return new VolumeProvider(message.TopicId, sendMessage, symbolId, connectionName);

                        case 낖.넄:
                            return new TradesProvider(message.TopicId, sendMessage, symbolId, connectionName);

                        case 낖.냞:
                            return new OpenInterestProvider(message.TopicId, sendMessage, symbolId, connectionName);

                        case 낖.냖:
                            return new TicksProvider(message.TopicId, sendMessage, symbolId, connectionName);

                        case 낖.냮:
                            return new SpreadProvider(message.TopicId, sendMessage, symbolId, connectionName);

                        case 낖.냆:
                            return new SpreadPercentageProvider(message.TopicId, sendMessage, symbolId, connectionName);

                        case 낖.냴:
                            return new ChangeDataTopic(message.TopicId, sendMessage, symbolId, connectionName);

                        case 낖.냘:
                            return new ChangePercentageDataTopic(message.TopicId, sendMessage, symbolId, connectionName);

                        case 낖.냡:
                            return new OpenPriceProvider(message.TopicId, sendMessage, symbolId, connectionName);

                        case 낖.낙:
                            return new HighDataTopic(message.TopicId, sendMessage, symbolId, connectionName);

                        case 낖.너:
                            return new LowPriceProvider(message.TopicId, sendMessage, symbolId, connectionName);

                        case 낖.날:
                            return new PrevClosePriceProvider(message.TopicId, sendMessage, symbolId, connectionName);

                        case 낖.남:
                            return new PrevSettlementPriceProvider(message.TopicId, sendMessage, symbolId, connectionName);

                        // These six share one provider type and differ only by the constant passed
                        // as the last argument.
                        case 낖.낺:
                            return new GreekDataTopic(message.TopicId, sendMessage, symbolId, connectionName, 낖.냼냯);

                        case 낖.냄:
                            return new GreekDataTopic(message.TopicId, sendMessage, symbolId, connectionName, 낖.냼냬);

                        case 낖.냋:
                            return new GreekDataTopic(message.TopicId, sendMessage, symbolId, connectionName, 낖.냼납);

                        case 낖.낟:
                            return new GreekDataTopic(message.TopicId, sendMessage, symbolId, connectionName, 낖.냼낷);

                        case 낖.낗:
                            return new GreekDataTopic(message.TopicId, sendMessage, symbolId, connectionName, 낖.냼냂);

                        case 낖.난:
                            return new GreekDataTopic(message.TopicId, sendMessage, symbolId, connectionName, 낖.냼낤);
                    }
                    throw new ArgumentException(낖.낚 + field + 낖.냸);
                }
                case 낖.냎: {
                    string symbolId = message.Strings.ElementAtOrDefault(1);

                    if (string.IsNullOrEmpty(symbolId)) {
                        throw new ArgumentException(낖.낷);
                    }
                    string field = message.Strings.ElementAtOrDefault(2);

                    if (string.IsNullOrEmpty(field)) {
                        field = 낖.냂;
                    }
                    // For book requests the fourth string is the depth and the connection moves to
                    // the fifth.
                    string levelText = message.Strings.ElementAtOrDefault(3);

                    // The depth must parse as an integer; for example "2" selects the third level,
                    // since levels count from zero.
                    if (!int.TryParse(levelText, out int level)) {
                        throw new ArgumentException(낖.낸 + levelText + 낖.냸);
                    }
                    // Negative depths are refused here; depths beyond the book are allowed and
                    // give NaN in the providers.
                    if (level < 0) {
                        throw new ArgumentException(낖.낸 + level + 낖.냸);
                    }
                    string connectionName = message.Strings.ElementAtOrDefault(4);

                    if (ForbiddenConnectionNames.Contains(connectionName)) {
                        throw new ArgumentException(낖.낤 + connectionName);
                    }

                    // Only four fields are accepted for book depth; any other field falls through
                    // to the exception below.
                    switch (field) {
                        case 낖.냂:
                            return new BidLevelPriceProvider(message.TopicId, sendMessage, symbolId, level, connectionName);

                        case 낖.냣:
                            return new BidLevelSizeProvider(message.TopicId, sendMessage, symbolId, level, connectionName);

                        case 낖.냭:
                            return new AskLevelPriceDataTopic(message.TopicId, sendMessage, symbolId, level, connectionName);

                        case 낖.넎:
                            return new AskLevelSizeDataTopic(message.TopicId, sendMessage, symbolId, level, connectionName);
                    }
                    throw new ArgumentException(낖.낚 + field + 낖.냸);
                }
                case 낖.낰: {
                    return new AccountsSubscription(message.TopicId, sendMessage);
                }
                case 낖.냯: {
                    string id = message.Strings.ElementAtOrDefault(1);

                    if (string.IsNullOrEmpty(id)) {
                        throw new ArgumentException(낖.낦);
                    }
                    string parameter1 = message.Strings.ElementAtOrDefault(2);
                    string parameter2 = message.Strings.ElementAtOrDefault(3);

                    return new AccountSubscription(message.TopicId, sendMessage, id, parameter1, parameter2);
                }
                case 낖.낭: {
                    string symbolId = message.Strings.ElementAtOrDefault(1);

                    if (string.IsNullOrEmpty(symbolId)) {
                        throw new ArgumentException(낖.낷);
                    }
                    string parameter1 = message.Strings.ElementAtOrDefault(2);
                    string parameter2 = message.Strings.ElementAtOrDefault(3);
                    string parameter3 = message.Strings.ElementAtOrDefault(4);
                    string parameter4 = message.Strings.ElementAtOrDefault(5);
                    string parameter5 = message.Strings.ElementAtOrDefault(6);
                    // This request type carries five optional parameters, so the connection name
                    // sits in the eighth string.
                    string connectionName = message.Strings.ElementAtOrDefault(7);

                    if (ForbiddenConnectionNames.Contains(connectionName)) {
                        throw new ArgumentException(낖.낤 + connectionName);
                    }
                    return new AdditionalDataSubscription(message.TopicId, sendMessage, symbolId, parameter1, parameter2, parameter3, parameter4, parameter5, connectionName);
                }
                case 낖.냬: {
                    // The second string is not read here; the table key is taken from the third.
                    string providerKey = message.Strings.ElementAtOrDefault(2);
                    string rowText = message.Strings.ElementAtOrDefault(3);
                    string columnText = message.Strings.ElementAtOrDefault(4);

                    // The key must already be registered, so a table provider has to be added
                    // before cells referring to it subscribe.
                    if (string.IsNullOrEmpty(providerKey) || !tableDataProviders.ContainsKey(providerKey)) {
                        throw new ArgumentException(낖.낽);
                    }
                    // Row and column must both parse as integers; an empty or non-numeric value
                    // throws its own message.
                    if (string.IsNullOrEmpty(rowText) || !int.TryParse(rowText, out int row)) {
                        throw new ArgumentException(낖.냵);
                    }
                    if (string.IsNullOrEmpty(columnText) || !int.TryParse(columnText, out int column)) {
                        throw new ArgumentException(낖.냚);
                    }
                    return new TableCellTopic(message.TopicId, sendMessage, row, column, providerKey);
                }
                case 낖.낣:
                    return new 낧(message.TopicId, sendMessage);

                case 낖.납:
                    return new 넂(message.TopicId, sendMessage);
            }

            // Reached for any type not listed above, including a null type from an empty request.
            throw new ArgumentException(낖.냇 + providerType + 낖.냸);
        }

        /// <summary>
        /// Releases all resources used by the current instance of the class.
        /// </summary>
        /// <remarks>Call this method when you are finished using the object to free unmanaged resources
        /// and perform other cleanup operations. After calling Dispose, the object should not be used further.</remarks>
        public virtual void Dispose() { }

        /// <summary>
        /// Connection names that requests may not name explicitly; checked by exact string match.
        /// </summary>
        private static readonly string[] ForbiddenConnectionNames =
        [
            낖.넁
        ];

    }
}
