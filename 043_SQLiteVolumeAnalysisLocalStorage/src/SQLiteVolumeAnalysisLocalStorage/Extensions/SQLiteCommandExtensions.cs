/*
 * Fills nine consecutive positional parameters of a prepared command from a VolumeAnalysisItem, in
 * the same column order the row reader uses.
 */
using System.Data.SQLite;
using TradingPlatform.BusinessLayer;

namespace SQLiteVolumeAnalysisLocalStorage.Extensions;

internal static class SQLiteCommandExtensions
{
    /// <summary>
    /// The parameters must already exist on the command; e.g. index 1 fills positions 1 to 9.
    /// </summary>
    internal static void Bind(this SQLiteCommand command, VolumeAnalysisItem item, int index)
    {
        command.Parameters[index++].Value = item.Trades;
        command.Parameters[index++].Value = item.BuyTrades;
        command.Parameters[index++].Value = item.SellTrades;
        command.Parameters[index++].Value = item.Volume;
        command.Parameters[index++].Value = item.BuyVolume;
        command.Parameters[index++].Value = item.SellVolume;
        command.Parameters[index++].Value = item.MaxOneTradeVolume;
        command.Parameters[index++].Value = item.MinDelta;
        command.Parameters[index++].Value = item.MaxDelta;
    }
}
