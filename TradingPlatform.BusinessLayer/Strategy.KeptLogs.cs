namespace TradingPlatform.BusinessLayer
{
    /// <summary>A strategy is one of the scripts the core runs: it is disposed as they are (OnDispose), tells its
    /// listeners when its settings are applied, and keeps its log lines for those that open later (GetLogs).</summary>
    public abstract partial class Strategy : ExecutionEntity
    {
        private const int KEPT_LOGS_LIMIT = 1000;
        private readonly List<LoggerEvent> keptLogs = new();

        /// <summary>Raised after a settings list has been applied to the strategy.</summary>
        public event Action<Strategy> SettingsChanged;

        /// <summary>The strategy's log lines dated within [from, to], oldest first.</summary>
        public List<LoggerEvent> GetLogs(DateTime from, DateTime to)
        {
            lock (this.keptLogs)
                return this.keptLogs.Where(l => l.Date >= from && l.Date <= to).ToList();
        }

        private void KeepLog(LoggerEvent loggerEvent)
        {
            lock (this.keptLogs)
            {
                this.keptLogs.Add(loggerEvent);
                if (this.keptLogs.Count > KEPT_LOGS_LIMIT)
                    this.keptLogs.RemoveAt(0);
            }
        }
    }
}
