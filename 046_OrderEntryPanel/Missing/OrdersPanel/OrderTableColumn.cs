namespace OrdersPanel.Orders
{
    /// <summary>
    /// Columns of the orders table the panel sets up by index (OrderTableItem's column list): the stop-loss column
    /// gets the trailing-stop renderer, the "Time" column (OrderTableItem.TIME_COLUMN_INDEX) the time-format setting.
    /// </summary>
    public enum OrderTableColumn
    {
        TrailingStop = 17,
        UpdatingTime = OrderTableItem.TIME_COLUMN_INDEX,
    }
}
