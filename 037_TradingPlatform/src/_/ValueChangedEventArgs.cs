using System;
using TradingPlatform.BusinessLayer;

namespace 낙
{
    /// <summary>
    /// Event data that carries the previous and the current value of a value source.
    /// </summary>
    /// <typeparam name="T">Type of the value.</typeparam>
    internal class ValueChangedEventArgs<T> : EventArgs
    {
        private readonly T previousValue;
        private readonly T currentValue;

        public T PreviousValue
        {
            get
            {
                return previousValue;
            }
            // Init-only, so the pair is fixed once the event arguments are built and handlers
            // cannot change what others see.
            init
            {
                previousValue = value;
            }
        }

        public T Value
        {
            get
            {
                return currentValue;
            }
            init
            {
                currentValue = value;
            }
        }
    }
}
