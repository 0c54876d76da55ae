using System;
using System.Collections.Generic;
using EmulatorBasedHelper;
using 낒;
using TradingPlatform.BusinessLayer.Integration;

namespace TradingEmulator.Clearing
{
    /// <summary>
    /// Cash mode: clearing produces no messages and touches no positions.
    /// </summary>
    internal sealed class CashClearingManager : ClearingManagerBase
    {
        #region Constructors

        public CashClearingManager(MessageSessionsContainer sessionsContainer) : base(sessionsContainer)
        {
        }

        #endregion

        internal override IEnumerable<Message> 낿(DomWrapper dom, IEnumerable<낒낒> positionGroups, 낿.OrderMatchingEngine requestProcessor, ICollection<DomWrapper> additionalQuotes)
        {
            return Array.Empty<Message>();
        }
    }
}
