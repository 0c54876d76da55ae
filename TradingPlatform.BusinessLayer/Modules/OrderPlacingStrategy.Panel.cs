namespace TradingPlatform.BusinessLayer.Modules
{
    /// <summary>The order placing strategies panel's view of a strategy: when it was made and its log of a period.</summary>
    public abstract partial class OrderPlacingStrategy
    {
        public DateTime CreationTime { get; } = DateTime.UtcNow;

        /// <summary>The log entries written from <paramref name="from"/> to <paramref name="to"/> (UTC), oldest first.</summary>
        public LoggerEvent[] GetLogs(DateTime from, DateTime to) => this.Logs.Where(l => l.Date >= from && l.Date <= to).ToArray();
    }
}
