using System.Data.SQLite;

namespace SQLiteOrdersHistoryLocalStorage;

/// <summary>The insert statement SQLiteOrdersHistoryLocalStorage.Insert fills, under the name it calls.</summary>
internal static class OrdersHistoryQueries
{
    /// <summary>
    /// "INSERT INTO table (the 20 orders-history columns) VALUES ", in the order Insert writes the parameters and Load
    /// reads the columns; CreateCommandN appends the rows of placeholders.
    /// </summary>
    internal static string CreateInsertInto20ValuesQuery(this SQLiteConnection connection, string tableName)
        => $"INSERT INTO {tableName} (order_id, symbol_id, account_id, last_update_time, status, original_status, order_type_id, " +
           "total_quantity, filled_quantity, side, time_in_force, expiration_time, price, trigger_price, trail_offset, " +
           "average_fill_price, position_id, group_id, comment, remarks) VALUES ";
}
