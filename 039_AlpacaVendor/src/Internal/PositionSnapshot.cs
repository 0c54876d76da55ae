/*
 * Pairs an Alpaca position with a DateTime chosen by the caller. The constructor sets both, and
 * afterwards only the position can be replaced, because the time setter is private.
 */
using Alpaca.Markets;

namespace AlpacaVendor.Internal
{
    internal class PositionSnapshot
    {
        /// <summary>
        /// The default! only silences the nullable checker; the constructor assigns the field
        /// before anyone can read it.
        /// </summary>
        private IPosition basePosition = default!;
        private DateTime createdAt = default;

        public IPosition BasePosition
        {
            get
            {
                return basePosition;
            }
            set
            {
                basePosition = value;
            }
        }
        public DateTime CreateAt
        {
            get
            {
                return createdAt;
            }
            private set
            {
                createdAt = value;
            }
        }

        public PositionSnapshot(IPosition position, DateTime createdAt)
        {
            BasePosition = position;
            CreateAt = createdAt;
        }
    }
}
