/*
 * Defines the JSON shapes exchanged with the schedule service. The request names schedule ids and
 * a date range. The response nests a named specification, its days and their typed sessions, and
 * attributes map each property to its JSON name.
 */
using System;
using System.Text.Json.Serialization;

namespace DxFeedVendor.API.Schedule
{
    /// <summary>
    /// Unknown covers any type string not matched below. The provider gives it the Main session
    /// type but never marks it primary.
    /// </summary>
    internal enum ScheduleSessionType
    {
        Unknown,
        NoTrading,
        PreMarket,
        Regular,
        AfterMarket
    }

    //https://github.com/dxFeed/schedule-view/blob/main/src/api/ScheduleSessionsRequest.php
    internal class ScheduleSessionsRequest
    {
        /// <summary>
        /// Start and Stop carry yyyy-MM-dd dates that the provider fills from the date part of its
        /// range.
        /// </summary>
        [JsonPropertyName("start")]
        public string Start { get; set; }

        [JsonPropertyName("stop")]
        public string Stop { get; set; }

        [JsonPropertyName("schedules")]
        public string[] Schedules { get; set; }

        [JsonPropertyName("tz")]
        public string TimeZone { get; set; }
    }
    
    //https://github.com/dxFeed/schedule-view/blob/main/src/api/ScheduleSessionsResponse.php
    internal class ScheduleSession
    {
        private const string NoTrading = "NO_TRADING", PreMarket = "PRE_MARKET", Regular = "REGULAR", AfterMarket = "AFTER_MARKET";

        /// <summary>
        /// Only the time of day of these values is kept when sessions are built.
        /// </summary>
        [JsonPropertyName("startTime")]
        public DateTime StartTime { get; set; }

        [JsonPropertyName("endTime")]
        public DateTime EndTime { get; set; }

        [JsonPropertyName("type")]
        public string Type { get; set; }

        /// <summary>
        /// Matches the service's strings exactly and case-sensitively; anything else, including
        /// null, maps to Unknown.
        /// </summary>
        public ScheduleSessionType SessionType => Type switch
        {
            "NO_TRADING" => ScheduleSessionType.NoTrading,
            "PRE_MARKET" => ScheduleSessionType.PreMarket,
            "REGULAR" => ScheduleSessionType.Regular,
            "AFTER_MARKET" => ScheduleSessionType.AfterMarket,
            _ => ScheduleSessionType.Unknown
        };
    }

    //https://github.com/dxFeed/schedule-view/blob/main/src/api/ScheduleSessionsResponse.php
    internal class ScheduleDay
    {
        /// <summary>
        /// The day's date arrives as a string under the JSON name id and is parsed later with
        /// invariant culture.
        /// </summary>
        [JsonPropertyName("id")]
        public string Date { get; set; }

        [JsonPropertyName("isHoliday")]
        public bool IsHoliday { get; set; }

        [JsonPropertyName("isShort")]
        public bool IsShort { get; set; }

        [JsonPropertyName("sessions")]
        public ScheduleSession[] Sessions { get; set; }
    }

    //https://github.com/dxFeed/schedule-view/blob/main/src/api/ScheduleSessionsResponse.php
    internal class ScheduleSessionsResponse
    {
        [JsonPropertyName("schedule")]
        public ScheduleMarketSpecification Schedule { get; set; }
    }

    //https://github.com/dxFeed/schedule-view/blob/main/src/api/ScheduleMarketSpecificationsResponse.php
    internal class ScheduleMarketSpecification
    {
        [JsonPropertyName("name")]
        public string Name { get; set; }

        [JsonPropertyName("timeZone")]
        public string TimeZoneName { get; set; }

        [JsonPropertyName("days")]
        public ScheduleDay[] Days { get; set; }
    }
}
