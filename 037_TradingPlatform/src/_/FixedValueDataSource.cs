using System;
using TradingPlatform.BusinessLayer;

namespace 낙
{
    /// <summary>
    /// Source that doesn't provide any updates on value and have a constant value.
    /// </summary>
    internal class FixedValueDataSource : IValueSource, IDisposable
    {
        /// <inheritdoc/>
        public IComparable PreviousValue => previousValue;

        /// <inheritdoc/>
        public IComparable Value => currentValue;

        private readonly IComparable previousValue;
        private readonly IComparable currentValue;
        /// <summary>
        /// The event is stored but never raised; subscribing has no effect.
        /// </summary>
        private EventHandler onValueChanged;

        /// <summary>
        /// Occurs when value or previous value is changed.
        /// </summary>
        public event EventHandler OnValueChanged
        {
            add => onValueChanged += value;
            remove => onValueChanged -= value;
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="value">Value to set as constant.</param>
        public FixedValueDataSource(IComparable value)
            : base()
        {
            previousValue = value;
            currentValue = value;
        }

        /// <inheritdoc/>
        public void Initialize()
        {
            // nothing
        }

        /// <inheritdoc/>
        public void Dispose()
        {
            //  nothing
        }
    }
}
