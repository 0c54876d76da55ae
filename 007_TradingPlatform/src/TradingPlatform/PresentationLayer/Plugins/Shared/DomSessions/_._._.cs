/*
 * Defines the contract for objects that hold DOM session ranges (refresh, redraw, reset) and two
 * static helpers for building ranges. GetCurrentSessionRange finds the session active at the
 * current UTC time and returns its open-to-close window. If there is no such session, it returns a
 * zero-length range at now. GetPredefinedRanges builds a new lookup each call that maps localized
 * labels to period-based ranges.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

namespace TradingPlatform.PresentationLayer.Plugins.Shared.DomSessions;

/// <summary>
/// For internal use
/// </summary>
internal interface IDomSessionRanges
{
    void Refresh();
    void Redraw();
    void Reset();
    static DateTimeRange GetCurrentSessionRange(DOMDataModelBase a)
    {
        DateTimeRange result;
        if (a.SessionsContainer != null && a.SessionsContainer.ActiveSessions.Any())
        {
            // The lookup uses the current UTC time. A null result falls through to the zero-length
            // fallback below.
            ISession sessionForDate = a.SessionsContainer.GetSessionForDate(Core.Instance.TimeUtils.DateTimeUtcNow);
            if (sessionForDate != null)
            {
                DateTime t = Core.Instance.TimeUtils.DateTimeUtcNow.Date;
                long ticks = t.Ticks;
                DateTime dateTime;
                DateTime dateTime2;
                // A same-day session's open and close times of day are both added to today's UTC
                // midnight.
                if (sessionForDate.OpenTime < sessionForDate.CloseTime)
                {
                    dateTime = new DateTime(ticks + sessionForDate.OpenTime.Ticks, DateTimeKind.Utc);
                    dateTime2 = new DateTime(ticks + sessionForDate.CloseTime.Ticks, DateTimeKind.Utc);
                }
                else
                {
                    // Overnight session, e.g. open 22:00, close 06:00, now 01:00: today 22:00 is
                    // after now, so open becomes yesterday 22:00. Close is open + (06:00 − 22:00 =
                    // −16h) + 24h, which gives today 06:00.
                    dateTime = new DateTime(ticks + sessionForDate.OpenTime.Ticks, DateTimeKind.Utc);
                    if (dateTime > Core.Instance.TimeUtils.DateTimeUtcNow)
                    {
                        dateTime -= TimeSpan.FromDays(1.0);
                    }
                    dateTime2 = dateTime + (sessionForDate.CloseTime - sessionForDate.OpenTime) + TimeSpan.FromDays(1.0);
                }
                return new DateTimeRange(dateTime, dateTime2);
            }
        }
        // This is reached when there is no container, no active sessions or no matching session.
        DateTime t2 = Core.Instance.TimeUtils.DateTimeUtcNow;
        result = new DateTimeRange(t2, t2);
        return result;
    }
    static Dictionary<string, DateTimeRange> GetPredefinedRanges()
    {
        // The collection initializer calls Add, so two labels that localize to the same key would
        // throw.
        return new Dictionary<string, DateTimeRange>
        {
            { loc.key(g.qf.낒냮()), new DateTimeRange(Period.MIN15, DateTimeRangeType.Continuous) },
            { loc.key(g.qf.낒냴()), new DateTimeRange(Period.MIN30, DateTimeRangeType.Continuous) },
            { loc.key(g.qf.낒냖()), new DateTimeRange(Period.HOUR1, DateTimeRangeType.Continuous) },
            { loc.key(g.qf.낒냄()), new DateTimeRange(Period.DAY1, DateTimeRangeType.Continuous) },
            { loc.key(g.qf.낒냋()), new DateTimeRange(Period.DAY1, Period.DAY1, DateTimeRangeType.Continuous) },
            { loc.key(g.qf.낒낟()), new DateTimeRange(Period.WEEK1, DateTimeRangeType.Continuous) },
            { loc.key(g.qf.낒냆()), new DateTimeRange(Period.WEEK1, DateTimeRangeType.Broken) },
            { loc.key(g.qf.낒냘()), new DateTimeRange(Period.MONTH1, DateTimeRangeType.Continuous) },
            { loc.key(g.qf.낒날()), new DateTimeRange(Period.MONTH1, DateTimeRangeType.Broken) }
        };
    }
}
