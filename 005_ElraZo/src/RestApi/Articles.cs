namespace ElraZo.RestApi
{
    /// <summary>
    /// Envelope for the corporate calendar response; the array is null when the key is absent.
    /// </summary>
    public class CorporateCalendarTables
    {
        /// <summary>
        /// A collection of "corporate_calendar" tables
        /// </summary>
        [System.Text.Json.Serialization.JsonPropertyName("corporate_calendars")]
        public CorporateCalendar[] CorporateCalendars { get; set; }
    }

    public class CorporateCalendar
    {
        /// <summary>
        /// The id of the company
        /// </summary>
        [System.Text.Json.Serialization.JsonPropertyName("company_id")]
        public string CompanyId { get; set; }
        /// <summary>
        /// The start date and time of the event
        /// </summary>
        [System.Text.Json.Serialization.JsonPropertyName("begin_date_time")]
        public string BeginDateTime { get; set; }
        /// <summary>
        /// The end date and time of the event
        /// </summary>
        [System.Text.Json.Serialization.JsonPropertyName("end_date_time")]
        public string EndFateTime { get; set; }
        /// <summary>
        /// The ID of the type of calendar event
        /// </summary>
        [System.Text.Json.Serialization.JsonPropertyName("event_type")]
        public int EventType { get; set; }
        /// <summary>
        /// An estimated date for the next event of the same type.
        /// </summary>
        [System.Text.Json.Serialization.JsonPropertyName("estimated_date_for_next_event")]
        public string EstimatedDateForNextEvent { get; set; }
        /// <summary>
        /// The name of the calendar event
        /// </summary>
        [System.Text.Json.Serialization.JsonPropertyName("_event")]
        public string Event { get; set; }
        /// <summary>
        /// The ID of the fiscal year
        /// </summary>
        [System.Text.Json.Serialization.JsonPropertyName("event_fiscal_year")]
        public int EventFiscalYear { get; set; }
        /// <summary>
        /// An indicator of whether the calendar event is confirmed or estimated
        /// </summary>
        [System.Text.Json.Serialization.JsonPropertyName("event_status")]
        public string EventStatus { get; set; }
        /// <summary>
        /// Time zone where the event takes place
        /// </summary>
        [System.Text.Json.Serialization.JsonPropertyName("time_zone")]
        public string TimeZone { get; set; }
    }
}
