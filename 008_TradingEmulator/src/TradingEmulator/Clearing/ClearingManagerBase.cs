/*
 * Shared base for the clearing strategies, plus a factory that builds one from ClearingParameters.
 * The factory refuses every non-cash type unless some sessions set contains a Clearing session.
 * Derived managers call IsActivateClearing once per quote. It finds the session containing the
 * quote time, using holidays first, then date-specific sets, then weekday sets, and caches that
 * session in lastSession. It reports whether a clearing session is current or was jumped over
 * between two consecutive quotes. Each derived manager compares that result with IsClearingNow so
 * it acts only when the clearing state changes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using EmulatorBasedHelper;
using TradingEmulator.PositionKeeping;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingEmulator.OrderMatching;

namespace TradingEmulator.Clearing
{
    public abstract class ClearingManagerBase
    {
        #region Private fields

        /// <summary>
        /// Schedule source: holidays and session sets are read again on every GetSessions call.
        /// </summary>
        private readonly MessageSessionsContainer messageSessions;

        /// <summary>
        /// Session that contained the previous quote; null before the first call and after a quote
        /// that fell outside every session.
        /// </summary>
        private ISession lastSession;

        #endregion

        /// <summary>
        /// Clearing state as last stored by a derived manager; the base only reads it indirectly
        /// through derived code and never writes it.
        /// </summary>
        protected bool IsClearingNow;

        #region Abstract methods

        internal abstract IEnumerable<Message> 낿(DomWrapper dom, IEnumerable<PositionKeeper> positionGroups, OrderMatching.OrderMatchingEngine requestProcessor, ICollection<DomWrapper> additionalQuotes);

        #endregion

        #region Static methods

        public static ClearingManagerBase Create(ClearingParameters clearingParameters, MessageSessionsContainer sessionsContainer)
        {
            // Only Cash may be created without any Clearing session; VariationMargin, Swap,
            // FutureDelivered and unknown types all throw here when no set has one.
            if (clearingParameters.ClearingType != ClearingType.Cash && sessionsContainer.SessionsSets.Any(x => x.Sessions.Any(y => y.Type == SessionType.Clearing)) != true)
            {
                throw new Exception(a.aa.냘());
            }

            return clearingParameters.ClearingType switch
            {
                ClearingType.Cash => new CashClearingManager(sessionsContainer),
                ClearingType.VariationMargin => new VariationMarginClearingManager(sessionsContainer, clearingParameters.GenerateAdditionalQuotesForClearing),
                ClearingType.Swap => new SwapClearingManager(sessionsContainer, clearingParameters.SwapCalculationSettings),
                ClearingType.FutureDelivered => new FutureDeliveryClearingManager(sessionsContainer, clearingParameters.DeliveryDays),
                _ => throw new Exception(a.aa.날()),
            };
        }

        #endregion

        #region Constructors

        protected ClearingManagerBase(MessageSessionsContainer sessionsContainer)
        {
            messageSessions = sessionsContainer;
        }

        #endregion

        #region Protected methods

        protected bool IsActivateClearing(DomWrapper dom)
        {
            var existedSession = lastSession;
            // lastSession is overwritten before any check, so every call moves the cached state
            // forward, even one that returns false.
            var session = lastSession = GetSession(dom.QuoteTime);

            // Still in the same session as the previous quote, so clearing is active exactly when
            // that session is a clearing one.
            if (ReferenceEquals(existedSession, session))
            {
                return session.Type == SessionType.Clearing;
            }

            if (session.Type == SessionType.Clearing)
            {
                return true;
            }

            // The quote moved past a session boundary. Clearing is reported if a Clearing session
            // of the current day opens after the previous session closed and closes before the
            // current one opens. For example, previous close 18:00, clearing 18:05–18:30, current
            // open 19:00 gives true. With no previous session the result is false.
            var isClearingNow = existedSession is not null && GetSessions(dom.QuoteTime)
                .Where(x => x.Type == SessionType.Clearing)
                .Where(x => x.OpenTime > existedSession.CloseTime)
                .Where(x => x.CloseTime < session.OpenTime)
                .ToArray()
                .Any();

            return isClearingNow;
        }

        #endregion

        #region Private methods

        private IEnumerable<ISession> GetSessions(DateTime time)
        {
            // Holidays may be null, so the result is a nullable bool that is true only when a
            // holiday date matches.
            var isHoliday = messageSessions.Holidays?.Any(x => x.Date.Date == time.Date);
            if (isHoliday == true)
            {
                return Array.Empty<ISession>();
            }

            var currentDayOfWeek = time.DayOfWeek;
            // A set listing the exact date takes precedence over one listing the weekday; when
            // neither matches, the day has no sessions.
            var forToday = messageSessions.SessionsSets.FirstOrDefault(x => x.CertainDates?.Any(x => x.Date == time.Date) == true)
                           ?? messageSessions.SessionsSets.FirstOrDefault(x => x.Days?.Any(x => x == currentDayOfWeek) == true);

            return forToday?.Sessions.Cast<ISession>() ?? Array.Empty<ISession>();
        }

        private ISession GetSession(DateTime time)
        {
            // First session of the day whose ContainsDate accepts the time; null between sessions,
            // on holidays or on unscheduled days.
            return GetSessions(time).FirstOrDefault(x => x.ContainsDate(time));
        }

        #endregion
    }
}
