/*
 * Fetches per-day trading session schedules for a fixed date range from a remote schedule service
 * and turns each schedule into a cached MessageSessionsContainer. Callers go through GetContainer,
 * GetContainers or LoadContainers. Ids already in the thread-safe dictionary are served from it,
 * and only the rest are sent in one blocking POST by RequestSchedules. TryCreateContainer folds
 * each returned specification into distinct sessions, keyed by their start and end times of day,
 * and then into sets of dates that share the same sessions. The range is fixed in the constructor,
 * so every cached container was requested for that same range.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Text.Json;
using System.Text.Json.Serialization;
using System.Threading;
using System.Net;
using System.Text;
using System.Net.Http;
using System.Net.Http.Json;
using DxFeedVendor.API.JsonConverters;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace DxFeedVendor.API.Schedule
{
    internal class ScheduleProvider : IDisposable
    {
        /// <summary>
        /// Request dates go out as yyyy-MM-dd in UTC, and only the date part of the range is used,
        /// so a range from 14:00 to 18:00 on one day asks for that single day.
        /// </summary>
        private const string ScheduleUrl = "https://tools.dxfeed.com/schedule-view/per-calendar-day",
                             DateFormat = "yyyy-MM-dd",
                             RequestTimeZone = "UTC";

        private readonly HttpClient _httpClient;
        private readonly JsonSerializerOptions _jsonOptions;
        private readonly IDictionary<string, MessageSessionsContainer> _containers;
        private readonly DateTime _fromTime;
        private readonly DateTime _toTime;

        internal DateTime FromTime => _fromTime;
        internal DateTime ToTime => _toTime;
        
        /// <summary>
        /// Returns a copy of the current values, so callers can enumerate it while other threads
        /// add containers.
        /// </summary>
        internal IReadOnlyCollection<MessageSessionsContainer> Containers => _containers.Values.ToArray();

        public ScheduleProvider(DateTime fromTime, DateTime toTime)
        {
            _fromTime = fromTime;
            _toTime = toTime;

            _httpClient = new HttpClient();
            _containers = new ConcurrentDictionary<string, MessageSessionsContainer>();
            _jsonOptions = new JsonSerializerOptions();
            // These converters apply only when reading responses; the request body is serialized
            // with default options and relies on its property attributes.
            _jsonOptions.Converters.AddRange([new DxFeedJsonBoolConverter(), new DxFeedJsonDateTimeConverter()]);
        }

        internal void LoadContainers(IEnumerable<string> scheduleIds) => GetContainers(scheduleIds.ToArray());

        /// <summary>
        /// A cache hit returns directly. Otherwise a fetch is made, and because GetContainers
        /// returns an empty list when the service fails or omits the id, the result is then null.
        /// </summary>
        internal MessageSessionsContainer GetContainer(string scheduleId) => _containers.TryGetValue(scheduleId, out var container) ? container : GetContainers(scheduleId)?.FirstOrDefault();

        internal IEnumerable<MessageSessionsContainer> GetContainers(params string[] scheduleIds)
        {
            List<MessageSessionsContainer> result = new List<MessageSessionsContainer>();
            List<string> missingIds = new List<string>();
            
            foreach (var scheduleId in scheduleIds)
            {
                if(_containers.TryGetValue(scheduleId, out var container))
                    result.Add(container);
                else
                    missingIds.Add(scheduleId);
            }

            // All missing ids go out in a single request. Ids the service does not return are
            // simply absent from the result, so a later call requests them again. Cached
            // containers come first in the result, so its order can differ from the input order.
            if (missingIds.Count > 0)
                foreach (var response in RequestSchedules(missingIds, FromTime, ToTime))
                {
                    if (TryCreateContainer(response.Key, response.Value.Schedule, out MessageSessionsContainer container))
                    {
                        // The indexer write overwrites an entry added meanwhile by another thread
                        // instead of throwing.
                        _containers[response.Key] = container;
                        result.Add(container);
                    }
                }

            return result;
        }

        /// <summary>
        /// Failures do not reach the caller: an exception, a timeout or a non-OK status is logged,
        /// and the caller gets an empty or partly filled dictionary.
        /// </summary>
        private IDictionary<string, ScheduleSessionsResponse> RequestSchedules(IEnumerable<string> scheduleIds, DateTime from, DateTime to)
        {
            Dictionary<string, ScheduleSessionsResponse> result = [];
            
            try
            {
                ScheduleSessionsRequest request = new ScheduleSessionsRequest
                {
                    Start = from.Date.ToString(DateFormat),
                    Stop = to.Date.ToString(DateFormat),
                    TimeZone = RequestTimeZone,
                    Schedules = scheduleIds.ToArray()
                };
                
                // The 30-second token bounds only the send, and a cancellation surfaces as an
                // exception caught below. Blocking on Result makes every caller wait
                // synchronously.
                using var cancellation = new CancellationTokenSource(TimeSpan.FromSeconds(30));
                var response = _httpClient.PostAsJsonAsync(ScheduleUrl, request, cancellation.Token).Result;

                if (response.StatusCode == HttpStatusCode.OK)
                {
                    // The body is a JSON array whose items map schedule ids to responses, and all
                    // items are merged into one dictionary. A repeated id makes Add throw, which
                    // ends in the catch with whatever was merged so far.
                    var items = response.Content.ReadFromJsonAsync<IDictionary<string, ScheduleSessionsResponse>[]>(_jsonOptions).Result;
                
                    foreach (var item in items)
                        foreach (var pair in item)
                            result.Add(pair.Key, pair.Value);
                }
                else
                {
                    string content = response.Content.ReadAsStringAsync().Result;
                    Core.Instance.Loggers.Log("DxFeed Vendor (Session Schedule Container) error", content, LoggingLevel.Error, "DxFeed");
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, "DxFeed Vendor (Session Schedule Container) error", LoggingLevel.Error, "DxFeed");
            }

            return result;
        }

        /// <summary>
        /// Works in three passes: collect holidays and distinct sessions per date, group dates that
        /// have identical session sets, then copy everything into arrays on the container.
        /// </summary>
        private static bool TryCreateContainer(string scheduleId, ScheduleMarketSpecification specification, out MessageSessionsContainer container)
        {
            List<HolidayInfo> holidays = [];
            Dictionary<int, Session> sessionsByHash = new();
            Dictionary<DateTime, HashSet<Session>> sessionsByDate = new();

            foreach (var day in specification.Days)
            {
                if (DateTime.TryParse(day.Date, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.AdjustToUniversal, out var date))
                {
                    // A holiday is recorded only when the service still lists sessions for it, and
                    // a holiday with none is dropped entirely. In both cases its sessions join no
                    // set.
                    if (day.IsHoliday)
                    {
                        if (day.Sessions.Length > 0)
                            holidays.Add(new HolidayInfo() { Date = date });
                        continue;
                    }

                    foreach (var scheduleSession in day.Sessions)
                    {
                        //untradeable time
                        if (scheduleSession.SessionType == ScheduleSessionType.NoTrading)
                            continue;

                        // Sessions are shared across days by time of day alone, so 09:30–16:00 on
                        // Monday and Tuesday map to one Session object, and the first type seen
                        // for those times wins.
                        int sessionHash = GetHash(scheduleSession.StartTime, scheduleSession.EndTime);

                        if (false == sessionsByHash.TryGetValue(sessionHash, out var session))
                            sessionsByHash[sessionHash] = session = CreateSession(specification, scheduleSession);

                        //all unique sessions combinations per day
                        if (false == sessionsByDate.TryGetValue(date, out var daySessions))
                            sessionsByDate[date] = daySessions = [];

                        // Because daySessions is a HashSet, a session repeated within one date is
                        // kept once. A date whose sessions are all NoTrading never gets an entry
                        // and so belongs to no set.
                        daySessions.Add(session);
                    }
                }
            }

            var sessionsSets = new Dictionary<int, SessionsSetTemp>();

            foreach (var dateSessions in sessionsByDate)
            {
                // Worked case: Monday and Tuesday, each holding {04:00–09:30, 09:30–16:00}, hash
                // alike and land in one set with DateTimes [Mon, Tue] and Days [Monday, Tuesday].
                // A Friday with only 09:30–13:00 forms its own set.
                var hash = GetHash(dateSessions.Value);

                if (false == sessionsSets.TryGetValue(hash, out var sessionsSet))
                    sessionsSets[hash] = sessionsSet = new SessionsSetTemp() { Sessions = dateSessions.Value.ToList() };

                sessionsSet.DateTimes.Add(dateSessions.Key);
            }

            // Each set keeps both its exact dates and their distinct weekdays. The arrays are
            // copied here, so clearing the temporaries below leaves the container intact.
            container = new MessageSessionsContainer()
            {
                Id = scheduleId,
                Holidays = holidays.ToArray(),
                Name = specification.Name,
                SessionsSets = sessionsSets.Values.Select(v =>
                new SessionsSet()
                {
                    CertainDates = v.DateTimes.ToArray(),
                    Days = v.DateTimes.Select(z => z.DayOfWeek).Distinct().ToArray(),
                    Sessions = v.Sessions.ToArray()
                }).ToArray()
            };

            holidays.Clear();
            sessionsByHash.Clear();
            sessionsByDate.Clear();

            foreach (var sessions in sessionsSets)
                sessions.Value.Dispose();

            sessionsSets.Clear();

            return container != null;
        }

        private static Session CreateSession(ScheduleMarketSpecification specification, ScheduleSession scheduleSession)
        {
            var name = GetSessionName(specification.Name, scheduleSession.SessionType);
            var type = GetSessionType(scheduleSession);

            // Only the time of day of the start and end is kept, which lets one Session repeat
            // across days. Only Regular sessions are marked primary.
            return new (name, scheduleSession.StartTime.TimeOfDay, scheduleSession.EndTime.TimeOfDay, type, false)
            {
                IsPrimary = scheduleSession.SessionType == ScheduleSessionType.Regular
            };
        }

        private static SessionType GetSessionType(ScheduleSession scheduleSession)
        {
            // Regular and Unknown both map to Main.
            return scheduleSession.SessionType switch
            {
                ScheduleSessionType.PreMarket => SessionType.PreMarket,
                ScheduleSessionType.AfterMarket => SessionType.AfterMarket,
                _ => SessionType.Main
            };
        }
        
        private static string GetSessionName(string name, ScheduleSessionType sessionType)
        {
            // Only NoTrading gets its type description appended in parentheses; every other type
            // returns the schedule name unchanged.
            if (sessionType == ScheduleSessionType.NoTrading)
                return new StringBuilder().Append(name).Append(' ').Append('(').Append(sessionType.GetDescription()).Append(')').ToString();

            return name;
        }

        /// <summary>
        /// Combines the per-session time hashes, so two dates with the same open/close pairs
        /// produce the same set hash.
        /// </summary>
        private static int GetHash(HashSet<Session> sessions)
        {
            HashCode hashCode = new HashCode();

            foreach (var x in sessions)
                hashCode.Add(GetHash(x.OpenTime, x.CloseTime));

            return hashCode.ToHashCode();
        }

        private static int GetHash(TimeSpan open, TimeSpan close) => HashCode.Combine(open, close);
        /// <summary>
        /// Reduces to time of day, so identical times on different dates hash equal, which is what
        /// merges sessions across days.
        /// </summary>
        private static int GetHash(DateTime open, DateTime close) => GetHash(open.TimeOfDay, close.TimeOfDay);

        /// <summary>
        /// Disposes the HTTP client and empties the cache, so Containers then returns an empty
        /// array.
        /// </summary>
        public void Dispose()
        {
            _httpClient?.Dispose();
            _containers?.Clear();
        }
    }
}
