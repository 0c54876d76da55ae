using System;
using TradingPlatform.BusinessLayer;

namespace 낙
{
    /// <summary>
    /// Base class for value source that provides a storage and events to propagate it.
    /// </summary>
    /// <typeparam name="T">Type of value to store.</typeparam>
    internal abstract class ValueDataSource<T> : IValueSource, IDisposable
        where T : IComparable
    {
        /// <inheritdoc/>
        public IComparable PreviousValue => previousValue;

        /// <inheritdoc/>
        public IComparable Value => currentValue;

        /// <summary>
        /// Occurs when value or previous value is changed.
        /// </summary>
        public event EventHandler<ValueChangedEventArgs<T>> OnValueChanged;

        /// <inheritdoc/>
        event EventHandler IValueSource.OnValueChanged
        {
            // Each call rebinds the handler's own methods and targets, and delegates with the same
            // method and target compare equal, so remove still finds the one added.
            add => OnValueChanged += Wrap(value);
            remove => OnValueChanged -= Wrap(value);
        }

        private static EventHandler<ValueChangedEventArgs<T>> Wrap(EventHandler handler)
        {
            EventHandler<ValueChangedEventArgs<T>> result = null;
            foreach (var d in handler.GetInvocationList())
                result += (EventHandler<ValueChangedEventArgs<T>>)Delegate.CreateDelegate(typeof(EventHandler<ValueChangedEventArgs<T>>), d.Target, d.Method);
            return result;
        }

        /// <summary>
        /// Previously set value.
        /// </summary>
        protected T previousValue;

        /// <summary>
        /// Current value.
        /// </summary>
        protected T currentValue;

        private bool isInitialized;

        /// <summary>
        /// Constructor.
        /// </summary>
        protected ValueDataSource()
        {
            previousValue = default;
            currentValue = default;
        }

        /// <inheritdoc/>
        public virtual void Initialize()
        {
        }

        /// <summary>
        /// Sets a new value for the value source.
        /// </summary>
        /// <param name="value">New value.</param>
        protected void SetValue(T value)
        {
            try
            {
                previousValue = currentValue;
                currentValue = value;

                // The first value is only recorded, with no event, so startup does not look like a
                // change from default.
                if (!isInitialized)
                {
                    isInitialized = true;

                    return;
                }

                // object.Equals is used so that values that compare equal, including two nulls,
                // raise nothing; an unchanged balance therefore stays silent.
                if (object.Equals(previousValue, currentValue))
                    return;

                // Previous and current are updated before the event, so handlers that read the
                // properties see the new pair.
                RaiseValueChanged(value);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, GetType().Name);
            }
        }

        /// <inheritdoc/>
        public virtual void Dispose()
        {

        }

        /// <summary>
        /// Raises the <see cref="OnValueChanged"/> event of the value source.
        /// </summary>
        /// <param name="value">Value to set as new.</param>
        private void RaiseValueChanged(T value)
        {
            OnValueChanged?.Invoke(this, new ValueChangedEventArgs<T>
            {
                PreviousValue = previousValue,
                Value = value,
            });
        }
    }
}
