/*
 * Reports progress through a counted batch by events: Start fixes the count and message and
 * reports step 1, each IncreaseIndex reports the next step, and moving past the count calls
 * Finish, which resets the state and raises OnClear.
 */
using System;

namespace MarketHeatMapPanel
{
    internal class LoadingNotifier
    {
        private string message;
        private int totalCount;
        private int currentIndex;

        public event Action<string, int, int, double> OnNotify;
        public event Action OnClear;

        internal void Start(int count, string message)
        {
            this.totalCount = count;
            this.message = message;

            this.currentIndex = 1;
            this.CallOnNotify();
        }

        internal void IncreaseIndex()
        {
            // Stops advancing before Start or after Finish, since Finish empties the message.
            if (string.IsNullOrEmpty(this.message))
                return;

            this.currentIndex++;
            this.CallOnNotify();
        }

        private void CallOnNotify()
        {
            // A count of zero or less raises no event, not even OnClear.
            if (this.totalCount <= 0)
                return;

            // Percent counts completed steps, e.g. index 3 of 4 gives (3-1)*100/4 = 50.
            var percent = Math.Round((this.currentIndex - 1) * 100d / this.totalCount, 2);

            if (this.currentIndex <= this.totalCount)
            {
                this.OnNotify?.Invoke(this.message, this.currentIndex, this.totalCount, percent);
            }
            else if (this.currentIndex > this.totalCount)
            {
                this.Finish();
            }
        }

        internal void Finish()
        {
            this.currentIndex = 1;
            this.totalCount = 0;
            this.message = string.Empty;

            this.OnClear?.Invoke();
        }
    }
}
