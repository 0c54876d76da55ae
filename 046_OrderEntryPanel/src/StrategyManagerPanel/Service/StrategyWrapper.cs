/*
 * Wraps one core Strategy for the panel. It sets a display name with an instance index, keeps the
 * strategy's log list, and starts or stops the strategy on a thread-pool task when its state
 * allows. It also builds an OpenTelemetry meter provider for the meter named
 * "Strategy.{key}.{id}", whose in-memory exporter fills ExportedItems. FlushMetrics refreshes that
 * list and Dispose releases the provider.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using OpenTelemetry.Metrics;
using OpenTelemetry;

namespace StrategyManagerPanel.Service
{
    class StrategyWrapper : IDisposable
    {
        public readonly List<Metric> ExportedItems;
        private readonly MeterProvider meterProvider;
        public Strategy Strategy { get; private set; }

        public string CustomStrategyName { get; private set; }

        public int Index { get; private set; }

        /// <summary>
        /// PendingStop still counts as running, so the Stop action stays on offer until the core
        /// reports another state.
        /// </summary>
        public bool IsRunning => Strategy.State is StrategyState.Running or StrategyState.PendingStop;

        public string CurrentActiveActionText => IsRunning ? loc._("Stop") : loc._("Run");

        public IList<LoggerEvent> Logs { get; private set; }

        public bool NewVersionAvailable => this.Strategy.NewVersionAvailable;

        public StrategyWrapper(Strategy strategy, int index)
        {
            this.Logs = new List<LoggerEvent>();
            this.Strategy = strategy;

            this.Index = index;
            this.CustomStrategyName = this.Strategy.Name;

            // Index 1 keeps the plain name; e.g. index 3 shows as "Name (3)".
            if (index > 1)
                this.CustomStrategyName += $" ({index})";

            this.ExportedItems = new List<Metric>();
            this.meterProvider = Sdk.CreateMeterProviderBuilder()
                                 .AddMeter($"{nameof(Strategy)}." +
                                           $"{this.Strategy.Key}." +
                                           $"{this.Strategy.Id}")
                                        .AddInMemoryExporter(this.ExportedItems)
                                        .Build();
        }

        public bool RunStrategyAsync()
        {
            // a strategy not run yet is NotStarted in the core: it starts as a stopped one does
            if (this.Strategy.State != StrategyState.Launching &&
                this.Strategy.State != StrategyState.Stopped && this.Strategy.State != StrategyState.NotStarted)
            {
                return false;
            }

            // Run executes on a thread-pool task that is not awaited; true means only that a run
            // was requested.
            Task.Factory.StartNew(Strategy.Run);
            return true;
        }

        public bool StopStrategyAsync()
        {
            if (this.Strategy.State != StrategyState.Running &&
                this.Strategy.State != StrategyState.PendingStop)
            {
                return false;
            }

            Task.Factory.StartNew(Strategy.Stop);
            return true;
        }

        public void Dispose()
        {
            this.meterProvider.Dispose();
        }

        public void FlushMetrics()
        {
            // Clearing first leaves the list holding only what this flush exports.
            this.ExportedItems.Clear();
            this.meterProvider.ForceFlush();
        }
    }
}
