namespace TradingPlatform.BusinessLayer
{
    public partial class HistoryRequestParameters
    {
        /// <summary>Whether items outside the sessions are left out of the history (a chart showing only its
        /// sessions).</summary>
        public bool ExcludeOutOfSession { get; set; }
    }
}
