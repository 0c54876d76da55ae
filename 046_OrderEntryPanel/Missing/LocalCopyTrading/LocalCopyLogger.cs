using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using LocalCopyTradingPanel.Misc;
using TradingPlatform.BusinessLayer;

namespace LocalCopyTradingPanel.BusinessLayer.Logging;

/// <summary>
/// A copy-trading bot's log: each entry is kept (for the logs table's ranges), appended to a file in the bot's logs
/// folder (one line: UTC ticks, level, connection, text) and announced by NewLog. Entries written by earlier runs are
/// read back from that file. Debug entries are written only while the bot's settings enable debug logs.
/// </summary>
internal sealed class LocalCopyLogger : ILocalCopyLogger
{
    private const string FILE_NAME = "log.txt";

    private readonly LoggerConfig config;
    private readonly LocalCopyTradingBotSettings settings;
    private readonly List<LocalCopyTradingLoggerEvent> events = new();
    private readonly object locker = new();
    private string folderPath;
    private bool disposed;

    public event EventHandler<LocalCopyTradingEventArgs> NewLog;

    public LocalCopyLogger(LoggerConfig config, LocalCopyTradingBotSettings settings)
    {
        this.config = config;
        this.settings = settings;
        this.folderPath = config?.OutputFolderPath;
        this.events.AddRange(this.ReadFile());
    }

    /// <summary>The bot's folder changed (renamed bot): the log goes on in the same-named subfolder of the new one.</summary>
    public void ChangeFolderPath(string folderPath)
    {
        lock (this.locker)
        {
            var subfolder = string.IsNullOrEmpty(this.folderPath) ? null : Path.GetFileName(this.folderPath);
            this.folderPath = string.IsNullOrEmpty(subfolder) ? folderPath : Path.Combine(folderPath, subfolder);
        }
    }

    public void LogSystem(string connectionName, string message, [CallerMemberName] string callerName = null)
        => this.Log(LoggingLevel.System, connectionName, message, null);

    public void LogTrading(string connectionName, string message, [CallerMemberName] string callerName = null)
        => this.Log(LoggingLevel.Trading, connectionName, message, null);

    public void LogError(string connectionName, string errorText, PlaceOrderRequestParameters requestParameters = null, [CallerMemberName] string callerName = null)
        => this.Log(LoggingLevel.Error, connectionName, errorText, requestParameters);

    public void DebugLog(string connectionName, string message, [CallerMemberName] string callerName = null)
    {
        if (this.settings?.DebugLogsEnabled == true)
            this.Log(LoggingLevel.Debug, connectionName, $"[{callerName}] {message}", null);
    }

    public List<LocalCopyTradingLoggerEvent> GetHistory(DateTime from, DateTime to)
    {
        lock (this.locker)
            return this.events.Where(e => e.Date >= from && e.Date <= to).ToList();
    }

    public void Dispose() => this.disposed = true;

    private void Log(LoggingLevel level, string connectionName, string message, PlaceOrderRequestParameters request)
    {
        if (this.disposed)
            return;

        var loggerEvent = new LocalCopyTradingLoggerEvent
        {
            Date = Core.Instance.TimeUtils.DateTimeUtcNow,
            Type = level,
            Event = message,
            ConnectionName = connectionName,
            OrderRequestParameters = request,
        };

        lock (this.locker)
        {
            this.events.Add(loggerEvent);
            this.WriteLine(loggerEvent);
        }

        this.NewLog?.Invoke(this, new LocalCopyTradingEventArgs(loggerEvent));
    }

    private void WriteLine(LocalCopyTradingLoggerEvent e)
    {
        if (string.IsNullOrEmpty(this.folderPath))
            return;
        try
        {
            Directory.CreateDirectory(this.folderPath);
            var line = string.Join("\t", e.Date.Ticks.ToString(CultureInfo.InvariantCulture), e.Type, Escape(e.ConnectionName), Escape(e.Event));
            File.AppendAllText(Path.Combine(this.folderPath, FILE_NAME), line + Environment.NewLine);
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex);
        }
    }

    private IEnumerable<LocalCopyTradingLoggerEvent> ReadFile()
    {
        var path = string.IsNullOrEmpty(this.folderPath) ? null : Path.Combine(this.folderPath, FILE_NAME);
        if (path == null || !File.Exists(path))
            yield break;

        foreach (var line in File.ReadLines(path))
        {
            var parts = line.Split('\t');
            if (parts.Length < 4 || !long.TryParse(parts[0], NumberStyles.Integer, CultureInfo.InvariantCulture, out var ticks)
                || !Enum.TryParse<LoggingLevel>(parts[1], out var level))
                continue;
            yield return new LocalCopyTradingLoggerEvent
            {
                Date = new DateTime(ticks, DateTimeKind.Utc),
                Type = level,
                ConnectionName = Unescape(parts[2]),
                Event = Unescape(string.Join("\t", parts.Skip(3))),
            };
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
