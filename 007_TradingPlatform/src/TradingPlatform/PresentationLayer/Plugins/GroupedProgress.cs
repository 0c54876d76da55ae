using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using TradingPlatform.BusinessLayer;
using G = TradingPlatform.PresentationLayer.Plugins.GroupedProgressData;

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Decorator <see cref="Progress{T}"/> to allow report of rescanning process in all connections.
    /// </summary>
    public sealed class GroupedProgress : Progress<string>, IDisposable
    {
        /// <summary>
        /// <see cref="Progress{T}"/> cache where key <see cref="Connection"/> is generator of progress.
        /// </summary>
        public readonly Dictionary<Connection, Progress<float>> progressCache;
        private readonly ConcurrentDictionary<Connection, float> connectionProgress;

        /// <summary>Gets or sets the value that indicates that the instance has already been disposed.</summary>
        public bool isDisposed { get; private set; }

        /// <summary>Creates the <see cref="GroupedProgress"/> with the specified callback.</summary>
        public GroupedProgress(IEnumerable<Connection> connections, CancellationToken token, Action<string> handler)
            : base(handler)
        {
            progressCache = [];
            connectionProgress = [];
            foreach (var connection in connections)
            {
                progressCache[connection] = new Progress<float>(p =>
                {
                    try
                    {
                        // After Dispose or cancellation, late callbacks are dropped instead of
                        // sending more text to the handler.
                        if (isDisposed)
                        {
                            return;
                        }
                        if (token.IsCancellationRequested)
                        {
                            return;
                        }
                        // Reports arrive as percentages and are stored as fractions, so 45 becomes
                        // 0.4500 in the text.
                        connectionProgress[connection] = p / 100f;
                        // Every report lists all connections, including ones still at their
                        // initial zero.
                        IEnumerable<string> progressReport = connectionProgress.Select(e => $"{e.Key.Name}: {e.Value:N4}");
                        this.OnReport($"{loc._(G.LoadData, null, G.DateFormat)}{G.Separator}{string.Join(G.Comma, progressReport)}");
                    }
                    catch (Exception ex)
                    {
                        Core.Instance.Loggers.Log(ex);
                    }
                });
                // Seeding zero makes every connection appear in the report from the first update.
                connectionProgress[connection] = 0;
            }
        }

        /// <summary>Marks the instance as disposed so that further progress reports are ignored.</summary>
        public void Dispose()
        {
            isDisposed = true;
        }
    }
}
