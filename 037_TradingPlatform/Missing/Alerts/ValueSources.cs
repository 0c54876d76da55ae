using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.ExpressionAlert.Monitor;

namespace 낙
{
    // The value sources BinaryExpressionStateObserver builds for an expression's operands (defined nowhere in the
    // sources); each joins a readable source of the part.

    /// <summary>A value source: its previous and current value and an event when they change.</summary>
    internal interface IValueSource : IDisposable
    {
        IComparable PreviousValue { get; }

        IComparable Value { get; }

        event EventHandler OnValueChanged;

        /// <summary>Starts following the value.</summary>
        void Initialize();
    }

    internal static class ValueSourceEvents
    {
        /// <summary>Adds a handler of the value's changes.</summary>
        public static void AddValueChangedHandler(this IValueSource source, EventHandler handler) => source.OnValueChanged += handler;

        /// <summary>Removes a handler of the value's changes.</summary>
        public static void RemoveValueChangedHandler(this IValueSource source, EventHandler handler) => source.OnValueChanged -= handler;
    }

    /// <summary>A value read from a symbol's quotes, trades, marks or day bars (SymbolRecord_AlertMonitor).</summary>
    internal class SymbolValueSource<T> : SymbolRecord_AlertMonitor<T> where T : IComparable
    {
        public SymbolValueSource(Symbol symbol)
            : base(symbol)
        {
        }
    }

    /// <summary>A value of an entity's additional info field (AdditionalInfoEntityDataSource).</summary>
    internal class AdditionalInfoValueSource<TEntity, T> : AdditionalInfoEntityDataSource<TEntity, T>
        where TEntity : IAdditionalInfoEntity, IUpdatableNotifierEntity<TEntity>
        where T : IComparable
    {
        public AdditionalInfoValueSource(TEntity entity, string field)
            : base(entity, field)
        {
        }
    }

    /// <summary>An account's balance (AccountBalanceDataSource).</summary>
    internal class AccountBalanceValueSource : AccountBalanceDataSource
    {
        public AccountBalanceValueSource(Account account)
            : base(account)
        {
        }
    }

    /// <summary>A constant (FixedValueDataSource).</summary>
    internal class FixedValueSource : FixedValueDataSource
    {
        public FixedValueSource(IComparable value)
            : base(value)
        {
        }
    }
}

namespace TradingPlatform.PresentationLayer.ExpressionAlert.Monitor
{
    /// <summary>
    /// The base SymbolRecordEntity_AlertMonitor names (absent from the sources): a value source whose Configure starts
    /// following the entity and whose UpdateValue sets the value.
    /// </summary>
    internal abstract class SimpleEntity_AlertMonitor<T> : 낙.ValueDataSource<T> where T : IComparable
    {
        public override void Initialize()
        {
            base.Initialize();
            Configure();
        }

        public virtual void Configure()
        {
        }

        protected void UpdateValue(T value) => SetValue(value);
    }
}
