/*
 * Turns a query row into a VolumeAnalysisItem by reading nine consecutive columns from startIndex:
 * three 64-bit counts narrowed to int, then six doubles.
 */
using System.Data.Common;
using TradingPlatform.BusinessLayer;

namespace SQLiteVolumeAnalysisLocalStorage.Extensions;

public static class DbDataRecordExtensions
{
    public static VolumeAnalysisItem ToVolumeAnalysisItem(
        this DbDataRecord record,
        int startIndex)
    {
        // Column order must match Bind in SQLiteCommandExtensions; e.g. startIndex 2 reads columns
        // 2 to 10, and a NULL delta column yields 0.
        return new VolumeAnalysisItem {
            Trades = (int)record.GetInt64(startIndex++),
            BuyTrades = (int)record.GetInt64(startIndex++),
            SellTrades = (int)record.GetInt64(startIndex++),
            Volume = record.GetDouble(startIndex++),
            BuyVolume = record.GetDouble(startIndex++),
            SellVolume = record.GetDouble(startIndex++),
            MaxOneTradeVolume = record.GetDouble(startIndex++),
            MinDelta = record.IsDBNull(startIndex++) ? 0 : record.GetDouble(startIndex - 1),
            MaxDelta = record.IsDBNull(startIndex) ? 0 : record.GetDouble(startIndex++)
        };
    }
}
