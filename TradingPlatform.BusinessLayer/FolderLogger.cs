using System.Globalization;

namespace TradingPlatform.BusinessLayer;

/// <summary>
/// A logger writing to a file named after it in its config's output folder (one line an entry: UTC ticks, level, text),
/// so entries of earlier runs are read back from it; without a folder it keeps its entries in memory only.
/// </summary>
internal sealed class FolderLogger : ILogger
{
    private readonly object locker = new();
    private readonly List<LoggerEvent> events = new();
    private readonly string filePath;
    private bool disposed;

    public FolderLogger(LoggerConfig config)
    {
        if (!string.IsNullOrEmpty(config?.OutputFolderPath))
            this.filePath = Path.Combine(config.OutputFolderPath, (string.IsNullOrEmpty(config.LoggerName) ? "log" : config.LoggerName) + ".log");
        this.events.AddRange(this.ReadFile());
    }

    public void Log(string message, DateTime date, LoggingLevel level)
    {
        var loggerEvent = new LoggerEvent { Date = date, Type = level, Event = message };
        lock (this.locker)
        {
            if (this.disposed)
                return;
            this.events.Add(loggerEvent);
            if (this.filePath == null)
                return;
            try
            {
                Directory.CreateDirectory(Path.GetDirectoryName(this.filePath));
                File.AppendAllText(this.filePath, string.Join("\t", date.ToUniversalTime().Ticks.ToString(CultureInfo.InvariantCulture), level, Escape(message)) + Environment.NewLine);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }
    }

    public IEnumerable<LoggerEvent> GetHistory(DateTime from, DateTime to)
    {
        lock (this.locker)
            return this.events.Where(e => e.Date >= from && e.Date <= to).ToList();
    }

    public void Dispose()
    {
        lock (this.locker)
            this.disposed = true;
    }

    private IEnumerable<LoggerEvent> ReadFile()
    {
        if (this.filePath == null || !File.Exists(this.filePath))
            yield break;
        foreach (var line in File.ReadLines(this.filePath))
        {
            var parts = line.Split('\t', 3);
            if (parts.Length < 3 || !long.TryParse(parts[0], NumberStyles.Integer, CultureInfo.InvariantCulture, out var ticks) || !Enum.TryParse<LoggingLevel>(parts[1], out var level))
                continue;
            yield return new LoggerEvent { Date = new DateTime(ticks, DateTimeKind.Utc), Type = level, Event = Unescape(parts[2]) };
        }
    }

    private static string Escape(string text) => text?.Replace("\\", "\\\\").Replace("\t", "\\t").Replace("\r", "\\r").Replace("\n", "\\n") ?? string.Empty;

    private static string Unescape(string text)
    {
        var result = new System.Text.StringBuilder(text.Length);
        for (int i = 0; i < text.Length; i++)
        {
            if (text[i] == '\\' && i + 1 < text.Length)
            {
                char next = text[++i];
                result.Append(next switch { 't' => '\t', 'r' => '\r', 'n' => '\n', _ => next });
            }
            else
                result.Append(text[i]);
        }
        return result.ToString();
    }
}
