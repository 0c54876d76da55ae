/*
 * An order-placing strategy that manages stop-loss and take-profit locally instead of on the
 * server. OnPlaceOrder stores the request in the shared context, validates it, chooses the simple
 * or advanced processor by mode and runs it; the finally block logs and releases the symbol
 * reservation. A static set guarded by a lock limits every instance to one running strategy per
 * symbol, recording the symbol id and, when one exists, the trading symbol id. The class also
 * serves as the context's logger.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Modules;
using LocalBracketsPlacingStrategy.Models;
using LocalBracketsPlacingStrategy.Processors;

namespace LocalBracketsPlacingStrategy
{
    public sealed class LocalBracketsPlacingStrategy : OrderPlacingStrategy, ILocalBracketsStrategyLogger
    {
        /// <summary>
        /// Static, so the set is shared by all strategy instances; all access goes through the lock
        /// on locker.
        /// </summary>
        private static readonly HashSet<string> workingStrategiesSymbols;
        private static readonly object locker;
        static LocalBracketsPlacingStrategy()
        {
            workingStrategiesSymbols = new();
            locker = new();
        }

        private readonly LocalBracketsContext context;
        private LocalBracketsProcessor processor;
        /// <summary>
        /// Set only after this instance has added its symbol id, so the finally block removes
        /// entries only when this instance reserved them, not when a duplicate was rejected.
        /// </summary>
        private bool isSymbolRegistered;

        public override IList<SettingItem> Settings
        {
            get
            {
                // Base items come first, then the context's items, in one combined list.
                var settings = base.Settings;
                settings.AddRange(context.Settings);
                return settings;
            }

            set
            {
                // Both receive the full list; the context picks out its own items by name and
                // separator key.
                base.Settings = value;
                context.Settings = value;
            }
        }

        public LocalBracketsPlacingStrategy()
            : base()
        {
            this.Name = "Local SL/TP";
            // The strategy passes itself as the context's logger.
            context = new LocalBracketsContext(this);
        }

        protected override void OnPlaceOrder(PlaceOrderRequestParameters requestParameters)
        {
            try
            {
                // Must be set before Validate and the log call, since both read it from the
                // context.
                context.InitialParameters = requestParameters;

                this.Validate();

                Loggers.Log($"{Name} strategy launched",
                    $"Parameters: {FormatParameters()}. Order request: {requestParameters.Message}");

                // Kept in a field so OnCancel can dispose it.
                this.processor = context.Mode == LocalBracketsMode.Advanced
                    ? new AdvancedLocalBracketsProcessor(context)
                    : new SimpleLocalBracketsProcessor(context);

                this.processor.Process(requestParameters);
            }
            finally
            {
                Loggers.Log($"{Name} strategy finished",
                    $"Parameters: {FormatParameters()}. Order request: {requestParameters.Message}");

                if (isSymbolRegistered && context?.InitialParameters?.Symbol != null)
                {
                    lock (locker)
                    {
                        workingStrategiesSymbols.Remove(context.InitialParameters.Symbol.Id);
                        if (context.InitialParameters.Symbol.TryGetTradingSymbolId(out var id))
                        {
                            workingStrategiesSymbols.Remove(id);
                        }
                    }

                    isSymbolRegistered = false;
                }
            }
        }

        /// <summary>
        /// The null-conditional covers a cancel that arrives before any processor has been created.
        /// </summary>
        protected override void OnCancel()
        {
            this.processor?.Dispose();
        }

        public override string FormatParameters()
        {
            return context.FormatSettings();
        }

        private void Validate()
        {
            lock (locker)
            {
                // HashSet.Add returns false when the id is already present, which means another
                // run holds this symbol.
                if (!workingStrategiesSymbols.Add(context.InitialParameters.SymbolId))
                {
                    throw new InvalidOperationException($"There is already running strategy for {context.InitialParameters.SymbolId}. Only one strategy can be running for each symbol");
                }

                isSymbolRegistered = true;

                if (context.InitialParameters.Symbol.TryGetTradingSymbolId(out var id))
                {
                    workingStrategiesSymbols.Add(id);
                }
            }

            // These checks run after the reservation, so when one of them throws,
            // isSymbolRegistered is already true and the finally block releases the ids.
            this.ValidateServerBracketsNotExist();
            this.ValidateMinQuantity();
            this.ValidateQuantityPercentSum();
        }

        private void ValidateServerBracketsNotExist()
        {
            if (context.InitialParameters.StopLossItems.Any() || context.InitialParameters.TakeProfitItems.Any())
            {
                throw new ArgumentException("You can't use server side and local sl/tp at the same time");
            }
        }

        /// <summary>
        /// Only enabled tiers count. For example, 50 + 30 + 20 passes, while 50 + 30 = 80 throws.
        /// Simple mode skips the check.
        /// </summary>
        private void ValidateQuantityPercentSum()
        {
            if (context.Mode != LocalBracketsMode.Advanced)
                return;

            var quantityPercentSum = context
                .TiersSettings
                .Where(ts => ts.Enabled)
                .Sum(ts => ts.QuantityPercent);

            if (quantityPercentSum != 100)
            {
                throw new ArgumentException("Invalid quantity settings (Sum should be equals 100%)");
            }
        }

        private void ValidateMinQuantity()
        {
            if (context.Mode != LocalBracketsMode.Advanced)
                return;

            // Quantity divided by lot step is the number of lot steps in the order, and each
            // enabled tier needs at least one. For example, quantity 2 with lot step 1 and 3
            // enabled tiers gives 2 < 3 and throws.
            if (context.InitialParameters.Quantity / context.InitialParameters.Symbol.LotStep <
                context.TiersSettings.Count(ts => ts.Enabled))
            {
                throw new AggregateException("Quantity is too low according to enabled tiers count");
            }
        }

        /// <summary>
        /// Explicit interface implementation that forwards the context's log calls to the
        /// strategy's own Log.
        /// </summary>
        void ILocalBracketsStrategyLogger.Log(string message, StrategyLoggingLevel level)
        {
            this.Log(message, level);
        }
    }
}
