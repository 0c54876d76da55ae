/*
 * Cash clearing does nothing: on every quote it returns no messages and leaves positions, the
 * order queue and the extra quote list untouched.
 */
using System;
using System.Collections.Generic;
using EmulatorBasedHelper;
using TradingEmulator.PositionKeeping;
using TradingPlatform.BusinessLayer.Integration;

namespace TradingEmulator.Clearing
{
    internal sealed class CashClearingManager : ClearingManagerBase
    {
        #region Constructors

        public CashClearingManager(MessageSessionsContainer sessionsContainer) : base(sessionsContainer)
        {
        }

        #endregion

        internal override IEnumerable<Message> 낿(DomWrapper dom, IEnumerable<PositionKeeper> positionGroups, OrderMatching.OrderMatchingEngine requestProcessor, ICollection<DomWrapper> additionalQuotes)
        {
            // Unlike the other managers, it never calls IsActivateClearing, so the base's
            // lastSession and IsClearingNow are never updated for cash clearing.
            return Array.Empty<Message>();
        }
    }
}
