/*
 * Writes one text line per depth level for a symbol into a file under Logs. Log hands the
 * formatting work to an ActionBufferedProcessor, and that work appends the formatted lines to a
 * shared queue. A timer moves the queued lines to the file once per second. Both sides guard the
 * queue with lock(this). Nothing reaches the file until Start enables the timer, and Stop halts
 * both the timer and the processor.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using TradingPlatform.BusinessLayer.Utils;

namespace BellaVio.Integration;

internal class ValratecTradeLogger : IDisposable {
    private readonly string symbol;
    private readonly Timer flushTimer;
    private readonly ActionBufferedProcessor processor;
    private readonly string filePath;
    private readonly Queue<string> lines;

    public ValratecTradeLogger(string loggedSymbol) {
        symbol = loggedSymbol;
        lines = new Queue<string>();
        // Due time and period of -1 create the timer disabled, so it does not fire before Start.
        flushTimer = new Timer(Flush, null, -1, -1);
        processor = new ActionBufferedProcessor();
        // Example: symbol "EUR/USD.X" becomes Logs/EUR_USD_X.txt, a path relative to the current
        // directory.
        filePath = Path.Combine("Logs", symbol.Replace('.', '_').Replace("/", "_") + ".txt");
    }

    private void Flush(object state) {
        lock (this) {
            if (lines.Count == 0) {
                return;
            }

            // File.AppendAllLines creates the file if it is missing but throws if the Logs
            // directory does not exist; the queue is cleared only after a successful write.
            File.AppendAllLines(filePath, lines);
            lines.Clear();
        }
    }

    internal void Start() {
        flushTimer.Change(TimeSpan.Zero, TimeSpan.FromSeconds(1));
        processor.Start();
    }

    internal void Log(ValratecDepthLevel level, DateTime time)
    {
        processor.Push(delegate {
            lock (this) {
                // A null level writes an empty line into the log.
                if (level == null) {
                    lines.Enqueue(string.Empty);
                    return;
                }

                string levelText = level.Level?.ToString() ?? "-";
                // Any missing field prints as "-", so every line keeps the same five labelled
                // columns.
                string priceText = (level.Price.HasValue ? ValratecFormatting.FormatNumber(level.Price.Value) : null) ?? "-";
                string sideText = level.Side?.ToString() ?? "-";
                string sizeText = (level.Size.HasValue ? ValratecFormatting.FormatNumber(level.Size.Value) : null) ?? "-";
                string ordersText = level.OrdersCount?.ToString() ?? "-";
                lines.Enqueue(
                    $"[{time.ToString("yyyy.MM.dd HH:mm:ss.ffffff")}] Level: {levelText}\tPrice: {priceText}\tSide: {sideText}\tSize: {sizeText}\tOrders: {ordersText}");
            }
        });
    }

    internal void Stop() {
        flushTimer.Change(-1, -1);
        processor.Stop();
    }

    /// <summary>
    /// Dispose only disposes the timer, so lines still queued at that point are not written.
    /// </summary>
    public void Dispose() { flushTimer.Dispose(); }
}
