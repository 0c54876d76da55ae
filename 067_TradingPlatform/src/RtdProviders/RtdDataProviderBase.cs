using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using TradingPlatform.RTD;
using TradingPlatform.RTD.Protocol;
using TradingPlatform.BusinessLayer;
using Protocol = TradingPlatform.RTD.Protocol;

namespace RtdProviders
{
    /// <summary>
    /// Adds a cancellation source that lives as long as the provider and ends on disposal.
    /// </summary>
    internal abstract class RtdDataProviderBase: RtdDataProvider
    {
        /// <summary>
        /// The source is set in the constructor, so the fallback to None only matters if it is read
        /// before then.
        /// </summary>
        protected CancellationToken cancellationToken => cancellationTokenSource?.Token ?? CancellationToken.None;
        private readonly CancellationTokenSource cancellationTokenSource;

        /// <summary>
        /// Initializes a new instance of the RtdDataProviderBase class with the specified topic
        /// ID.
        /// </summary>
        /// <param name="topicId">The unique identifier for the RTD topic associated with this data provider.</param>
        /// <param name="sendMessage">The action used to deliver RTD messages.</param>
        public RtdDataProviderBase(int topicId, Action<RtdMessageDataBase> sendMessage)
            : base(topicId, sendMessage)
        {
            cancellationTokenSource = new CancellationTokenSource();
        }

        /// <summary>
        /// Releases all resources used by the current instance of the class.
        /// </summary>
        /// <remarks>Call this method when you are finished using the object to free unmanaged resources
        /// and perform other cleanup operations. After calling Dispose, the object should not be used further.</remarks>
        public override void Dispose()
        {
            // Cancel runs before Dispose so running work sees the cancellation before the source
            // goes away.
            cancellationTokenSource.Cancel();
            cancellationTokenSource.Dispose();
            base.Dispose();
        }

        /// <summary>
        /// Retrieves the symbol associated with the specified symbol identifier and connection.
        /// </summary>
        /// <param name="symbolId">The unique identifier of the symbol to retrieve.</param>
        /// <param name="connectionName">The name of the connection to use when retrieving the symbol. If null or empty, the method searches across
        /// all available connections.</param>
        /// <returns>The symbol that matches the specified identifier and connection, or null if no matching symbol is found.</returns>
        protected static Symbol ResolveSymbol(string symbolId, string connectionName)
        {
            // With no connection given, every connection is searched and the symbol must be found
            // in at most one.
            if (string.IsNullOrEmpty(connectionName)) {
                Connection[] connections = Core.Instance.Connections.All;
                List<Symbol> symbols = new List<Symbol>();

                foreach (var connection in connections) {
                    var symbol = Core.Instance.GetSymbol(new GetSymbolRequestParameters() { SymbolId = symbolId },
                        connection.Id, NonFixedListDownload.Default);

                    if (symbol != null) {
                        symbols.Add(symbol);
                    }
                }
                // Two or more matches are refused to avoid picking a connection arbitrarily; zero
                // matches returns null.
                if (symbols.Count > 1) {
                    throw new ArgumentException("Symbol requested in several connections, specify service name");
                }
                return symbols.FirstOrDefault();
            }
            else {
                // The name must match exactly; an unknown name throws instead of returning null.
                var connection = Core.Instance.Connections.All.FirstOrDefault(x => x.Name == connectionName);

                if (connection == null) {
                    throw new ArgumentException("Requested symbol variable instance id should exist within the requested linked scenario. " + $"Instance of the type '{connectionName}' not found");
                }
                // A known connection that lacks the symbol still returns null, so callers must
                // handle both outcomes.
                return Core.Instance.GetSymbol(new GetSymbolRequestParameters() { SymbolId = symbolId }, connection.Id, NonFixedListDownload.Default);
            }
        }

    }
}
