using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer;

/// <summary>A symbol's sessions container as its vendor gives it: the holidays, and the sessions of a date.</summary>
public class SymbolSessionsInfo
{
    private readonly MessageSessionsContainer container;

    public SymbolSessionsInfo(MessageSessionsContainer container)
    {
        this.container = container;
    }

    public string Name => this.container.Name;

    public HolidayInfo[] Holidays => this.container.Holidays;

    /// <summary>The sessions of the sets that hold the (UTC) date's day of week or the date itself, with their UTC open and close times on it.</summary>
    public IEnumerable<SymbolSessionOfDate> GetSessionsForDate(DateTime utc)
    {
        var date = utc.Date;
        foreach (var set in this.container.SessionsSets ?? Array.Empty<SessionsSet>())
        {
            bool matches = (set.Days?.Contains(date.DayOfWeek) ?? false) || (set.CertainDates?.Any(d => d.Date == date) ?? false);
            if (!matches)
                continue;
            foreach (var session in set.Sessions ?? Array.Empty<Session>())
            {
                var open = DateTime.SpecifyKind(date + session.OpenTime, DateTimeKind.Utc);
                var close = DateTime.SpecifyKind(date + session.CloseTime, DateTimeKind.Utc);
                if (close <= open)
                    close = close.AddDays(1);
                yield return new SymbolSessionOfDate(session.Name, open, close, session.Type, session.IsPrimary);
            }
        }
    }
}

/// <summary>One session on a date: its name, UTC open and close times, type and whether it is primary.</summary>
public record SymbolSessionOfDate(string Name, DateTime OpenTime, DateTime CloseTime, SessionType Type, bool IsPrimary);
