/*
 * Builds and caches trading-session containers for schedule ids over one fixed date range. A
 * lookup checks the concurrent cache first; ids not found there are sent together in one JSON
 * POST, and each returned schedule is turned into a container cached under the id the response
 * used. Sessions are deduplicated by their open and close time of day, and dates sharing the same
 * set of sessions are merged into one SessionsSet. Holiday days become HolidayInfo entries instead
 * of sessions.
 */
using DxFeedVendor.SessionsManagers.Models;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Json;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Text.Json.Serialization;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Integration;

namespace DxFeedVendor.SessionsManagers;

class DxFeedSymbolSessionsManager : IDisposable
{
    internal DateTime FromTime { get; }
    internal DateTime ToTime { get; }
    /// <summary>
    /// Returns a snapshot array, so later fetches don't change a collection already handed out.
    /// </summary>
    internal IReadOnlyCollection<MessageSessionsContainer> Containers => containersCache.Values.ToArray();

    internal static string REQUEST_URI = "https://tools.dxfeed.com/schedule-view/per-calendar-day";
    private const string DATE_REQUEST_FORMAT = "yyyy-MM-dd";
    private const string TIMEZONE_REQUEST = "UTC";

    private readonly HttpClient httpClient;
    /// <summary>
    /// Applied only when reading the response, so its booleans and dates go through the custom
    /// converters; the request body is serialized without them.
    /// </summary>
    private readonly JsonSerializerOptions serializerOptions;
    private readonly IDictionary<string, MessageSessionsContainer> containersCache;

    public DxFeedSymbolSessionsManager(DateTime from, DateTime to)
    {
        FromTime = from;
        ToTime = to;

        httpClient = new HttpClient();
        containersCache = new ConcurrentDictionary<string, MessageSessionsContainer>();

        serializerOptions = new JsonSerializerOptions();
        serializerOptions.Converters.AddRange(new JsonConverter[]
        {
            new API.JsonConverters.DxFeedJsonBoolConverter(),
            new API.JsonConverters.DxFeedJsonDateTimeConverter()
        });
    }

    internal void Populate(IEnumerable<string> scheduleIds)
    {
        GetSessionContainers(scheduleIds.ToArray());
    }

    /// <summary>
    /// A cache hit returns at once; otherwise a one-id fetch runs, and null comes back when it
    /// yields no container.
    /// </summary>
    internal MessageSessionsContainer GetSessionContainer(string scheduleId)
    {
        if (containersCache.TryGetValue(scheduleId, out var container))
            return container;

        var containers = GetSessionContainers(scheduleId);
        if (containers == null)
            return null;

        return containers.FirstOrDefault();
    }

    /// <summary>
    /// The result lists cached containers first, then fetched ones, so it need not follow the order
    /// of scheduleIds.
    /// </summary>
    internal IEnumerable<MessageSessionsContainer> GetSessionContainers(params string[] scheduleIds)
    {
        var containers = new List<MessageSessionsContainer>();
        var requestSheduleIds = new List<string>();

        foreach (var scheduleId in scheduleIds)
        {
            if (containersCache.TryGetValue(scheduleId, out var container))
            {
                containers.Add(container);

                continue;
            }

            requestSheduleIds.Add(scheduleId);
        }

        if (requestSheduleIds.Count > 0)
        {
            var sessions = GetSessions(requestSheduleIds, FromTime, ToTime);
            foreach (var session in sessions)
            {
                // Containers are keyed by ids from the response, not the request; a requested id
                // absent from the response stays uncached and is requested again on the next
                // lookup.
                if (TryCreateSessionContainer(session.Key, session.Value.Schedule, out var container))
                {
                    containersCache[session.Key] = container;

                    containers.Add(container);
                }
            }
        }

        return containers;
    }

    /// <summary>
    /// After logging, returns an empty dictionary on a non-OK status or on an exception, so callers
    /// can't tell a failure from an id with no data.
    /// </summary>
    private IDictionary<string, DxFeedSessionsResponse> GetSessions(IEnumerable<string> schedules, System.DateTime fromUtc, System.DateTime toUtc)
    {
        var sessions = new Dictionary<string, DxFeedSessionsResponse>();

        try
        {
            // Only the date part goes out: a time of 14:30 is dropped, leaving the day in
            // yyyy-MM-dd form, read by the service in UTC.
            var request = new DxFeedGetSettionsRequest
            {
                Start = fromUtc.Date.ToString(DATE_REQUEST_FORMAT),
                Stop = toUtc.Date.ToString(DATE_REQUEST_FORMAT),
                TimeZone = TIMEZONE_REQUEST,
                Schedules = schedules.ToArray()
            };

            // The 30-second token bounds only the POST; the body read below isn't given it, and
            // each .Result blocks the calling thread.
            using (var stopTokenSource = new CancellationTokenSource(TimeSpan.FromSeconds(30)))
            {
                var response = httpClient.PostAsJsonAsync(REQUEST_URI, request, stopTokenSource.Token).Result;
                if (response.StatusCode == HttpStatusCode.OK)
                {
                    // The body is an array of objects mapping schedule ids to responses, flattened
                    // into one dictionary; an id repeated across them makes Add throw, and the
                    // catch returns the entries added so far.
                    var data = response.Content.ReadFromJsonAsync<IDictionary<string, DxFeedSessionsResponse>[]>(serializerOptions).Result;
                    foreach (var item in data)
                    {
                        foreach (var pair in item)
                            sessions.Add(pair.Key, pair.Value);
                    }
                }
                else
                {
                    var message = response.Content.ReadAsStringAsync().Result;
                    Core.Instance.Loggers.Log(
                        "GetSessions",
                        message,
                        TradingPlatform.BusinessLayer.LoggingLevel.System,
                        "dxFeed"
                    );
                }
            }
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(
                ex,
                "GetSessions",
                TradingPlatform.BusinessLayer.LoggingLevel.System,
                "dxFeed"
            );
        }

        return sessions;
    }

    /// <summary>
    /// Example: Monday and Tuesday both listing 09:30–16:00 regular and 16:00–20:00 post-market
    /// share two Session objects and one set, giving CertainDates for both dates and Days {Monday,
    /// Tuesday}; a Friday listing only 09:30–13:00 gets its own set.
    /// </summary>
    private static bool TryCreateSessionContainer(string scheduleId, DxFeedSessionsSchedule schedule, out MessageSessionsContainer container)
    {
        var holidays = new List<HolidayInfo>();
        var sessionsMap = new Dictionary<int, Session>();
        var sessionsSetMap = new Dictionary<System.DateTime, HashSet<Session>>();

        foreach (var day in schedule.Days)
        {
            // Days whose id doesn't parse as a date are skipped without logging.
            if (!DateTime.TryParse(day.Date, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal, out var date))
                continue;

            if (day.IsHoliday)
            {
                // A holiday day is recorded whether or not it lists sessions.
                holidays.Add(new HolidayInfo
                {
                    Date = date,
                });

                continue;
            }

            foreach (var sessionInfo in day.Sessions)
            {
                // A day listing only NO_TRADING entries gets no set, so it appears neither as a
                // trading date nor as a holiday.
                if (sessionInfo.SessionType == DxFeedSessionType.NoTrading)
                    continue;

                // The key is the time of day alone, so sessions with equal hours but another type
                // share the first Session made, with its name and IsPrimary.
                var hashCode = CreateHashCode(sessionInfo.StartTime, sessionInfo.EndTime);

                if (!sessionsMap.TryGetValue(hashCode, out var session))
                    sessionsMap[hashCode] = session = CreateSession(schedule, sessionInfo);

                if (!sessionsSetMap.TryGetValue(date, out var set))
                    sessionsSetMap[date] = set = new HashSet<Session>();
                set.Add(session);
            }
        }

        var builders = new Dictionary<int, SessionSetBuilder>();
        foreach (var pair in sessionsSetMap)
        {
            var hashCode = CreateHashCode(pair.Value);
            if (!builders.TryGetValue(hashCode, out var builder))
                builders[hashCode] = builder = new SessionSetBuilder
                {
                    Sessions = pair.Value.ToList()
                };

            builder.DateTimes.Add(pair.Key);
        }

        // The outer ToArray runs the projection now, before the builders are emptied below; a lazy
        // sequence would read cleared lists later.
        container = new MessageSessionsContainer
        {
            Id = scheduleId,
            Holidays = holidays.ToArray(),
            Name = schedule.Name,
            SessionsSets = builders.Values.Select(set => new SessionsSet
            {
                CertainDates = set.DateTimes.ToArray(),
                Days = set.DateTimes.Select(d => d.DayOfWeek).Distinct().ToArray(),
                Sessions = set.Sessions.ToArray()
            }).ToArray(),
        };

        holidays.Clear();
        sessionsMap.Clear();
        sessionsSetMap.Clear();
        foreach (var pair in builders)
            pair.Value.Dispose();
        builders.Clear();

        return container is not null;
    }

    private static Session CreateSession(DxFeedSessionsSchedule schedule, DxFeedSession session)
    {
        var formattedName = GetFormattedSessionName(schedule.Name, session.SessionType);
        var type = GetSessionType(session);

        return new Session(formattedName, session.StartTime.TimeOfDay, session.EndTime.TimeOfDay, type, false)
        {
            IsPrimary = session.SessionType == DxFeedSessionType.Regular,
        };
    }

    /// <summary>
    /// Everything except pre- and post-market, including Undefined from an unrecognised type
    /// string, maps to Regular.
    /// </summary>
    private static SessionType GetSessionType(DxFeedSession session)
    {
        return session.SessionType switch
        {
            DxFeedSessionType.PreMarket => SessionType.PreMarket,
            DxFeedSessionType.PostMarket => SessionType.PostMarket,
            _ => SessionType.Regular,
        };
    }

    private static string GetFormattedSessionName(string scheduleName, DxFeedSessionType sessionType)
    {
        if (sessionType == DxFeedSessionType.NoTrading)
            return new StringBuilder()
                .Append(scheduleName)
                .Append(' ')
                .Append('(')
                .Append(sessionType.GetDescription())
                .Append(')')
                .ToString();

        return scheduleName;
    }

    /// <summary>
    /// Adds the per-session hashes in the set's enumeration order, so sets filled with the same
    /// sessions in the same order hash alike.
    /// </summary>
    private static int CreateHashCode(HashSet<Session> set)
    {
        var hashCode = new HashCode();
        foreach (var session in set)
        {
            hashCode.Add(CreateHashCode(session.OpenTime, session.CloseTime));
        }

        return hashCode.ToHashCode();
    }

    private static int CreateHashCode(TimeSpan open, TimeSpan close)
    {
        return HashCode.Combine(open, close);
    }

    private static int CreateHashCode(DateTime open, DateTime close)
    {
        return CreateHashCode(open.TimeOfDay, close.TimeOfDay);
    }

    public void Dispose()
    {
        httpClient?.Dispose();
        containersCache?.Clear();
    }
}
