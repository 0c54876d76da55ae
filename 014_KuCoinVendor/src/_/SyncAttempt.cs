/*
 * Holds the retry state for one subscription during a funding-time sync: a counter of remaining
 * attempts that starts at 2 and a success flag, both changed by the caller.
 */
namespace 냬
{
    internal class SyncAttempt
    {
        private int attemptsNumber;
        private readonly FundingSubscription synchronizableItem;
        private bool isSuccess;

        public int AttemptsNumber
        {
            get => attemptsNumber;
            set => attemptsNumber = value;
        }

        public FundingSubscription SynchronizableItem => synchronizableItem;

        public bool IsSuccess
        {
            get => isSuccess;
            set => isSuccess = value;
        }

        public SyncAttempt(FundingSubscription item)
        {
            AttemptsNumber = 2;
            synchronizableItem = item;
            IsSuccess = false;
        }
    }
}
