/*
 * Writes history items to a semicolon-separated text file, appending across calls. The constructor
 * picks a header for bar, last or tick items and throws for any other type. SaveHistory creates
 * the folder if needed and writes the header only when the file does not exist yet. It then writes
 * one line per item, with invariant-culture numbers and millisecond timestamps.
 */
namespace HistoryExporterPlugin;

using System;
using System.Globalization;
using System.IO;
using TradingPlatform.BusinessLayer;

internal sealed class ExportHistoryCsvFile : IHistoryDataReceiver
{
    private readonly string filePath;

    private readonly string headerText;

    public ExportHistoryCsvFile(string filePath, Type hItemType)
    {
        this.filePath = filePath;
        // The type must match exactly, so a derived item type falls through to the exception.
        if (hItemType == typeof(HistoryItemBar))
        {
            headerText = "Time left;Time right;Open;High;Median;Low;Close;Typical;Volume;Quote asset volume;Weighted;";
        }
        else if (hItemType == typeof(HistoryItemLast))
        {
            headerText = "Time left;Price;Volume;Aggressor flag;";
        }
        else if (hItemType == typeof(HistoryItemTick))
        {
            headerText = "Time left;Ask;Ask size;Bid;Bid size;";
        }
        else
        {
            throw new Exception($"Not supported HistoryItem type: {hItemType}");
        }
    }

    public void SaveHistory(HistoryHolder historyFromProvider)
    {
        var dir = Path.GetDirectoryName(this.filePath);
        if (!Directory.Exists(dir))
        {
            Directory.CreateDirectory(dir);
        }

        // Checked before opening, because FileMode.Append creates the file and it would then
        // always exist.
        var writeHeader = !File.Exists(filePath);

        using FileStream fileStream = new(filePath, FileMode.Append, FileAccess.Write);
        using StreamWriter outputWriter = new(fileStream);
        if (writeHeader)
        {
            outputWriter.WriteLine(headerText);
        }

        foreach (var history in historyFromProvider.History)
        {
            // The format is chosen per item by its runtime type, not by the type given to the
            // constructor; an unsupported item throws, and disposal still flushes the lines
            // already written.
            string strHItem = history switch
            {
                HistoryItemBar historyItemBar => $"" +
                $"{historyItemBar.TimeLeft.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)};" +
                $"{historyItemBar.TimeRight.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)};" +
                $"{historyItemBar.Open.ToString(CultureInfo.InvariantCulture)};" +
                $"{historyItemBar.High.ToString(CultureInfo.InvariantCulture)};" +
                $"{historyItemBar.Median.ToString(CultureInfo.InvariantCulture)};" +
                $"{historyItemBar.Low.ToString(CultureInfo.InvariantCulture)};" +
                $"{historyItemBar.Close.ToString(CultureInfo.InvariantCulture)};" +
                $"{historyItemBar.Typical.ToString(CultureInfo.InvariantCulture)};" +
                $"{historyItemBar.Volume.ToString(CultureInfo.InvariantCulture)};" +
                $"{historyItemBar.QuoteAssetVolume.ToString(CultureInfo.InvariantCulture)};" +
                $"{historyItemBar.Weighted.ToString(CultureInfo.InvariantCulture)}",

                HistoryItemLast historyItemLast => $"" +
                $"{historyItemLast.TimeLeft.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)};" +
                $"{historyItemLast.Price.ToString(CultureInfo.InvariantCulture)};" +
                $"{historyItemLast.Volume.ToString(CultureInfo.InvariantCulture)};" +
                $"{historyItemLast.AggressorFlag}",

                HistoryItemTick historyItemTick => $"" +
                $"{historyItemTick.TimeLeft.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)};" +
                $"{historyItemTick.Ask.ToString(CultureInfo.InvariantCulture)};" +
                $"{historyItemTick.AskSize.ToString(CultureInfo.InvariantCulture)};" +
                $"{historyItemTick.Bid.ToString(CultureInfo.InvariantCulture)};" +
                $"{historyItemTick.BidSize.ToString(CultureInfo.InvariantCulture)}",
                _ => throw new ArgumentException("Not supported history item type")
            };

            // Field order matches the header, and invariant culture keeps the decimal point, so
            // 1234.5 is written as 1234.5 in any locale.
            outputWriter.WriteLine(strHItem);
        }

        outputWriter.Flush();
        fileStream.Flush();
    }
}
