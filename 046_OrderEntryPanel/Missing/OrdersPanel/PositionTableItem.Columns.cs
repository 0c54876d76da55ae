namespace OrdersPanel.Positions
{
    public partial class PositionTableItem
    {
        /// <summary>
        /// Columns of the positions table the panel sets up by index (this item's column list): the stop-loss column
        /// gets the trailing-stop renderer, the "Time" column the time-format setting, the button columns their buttons.
        /// </summary>
        public enum Columns
        {
            TrailingStop = 14,
            TimeAdditionalColumn = TIME_COLUMN_INDEX,
            CloseButton = CLOSE_COLUMN_INDEX,
            CloseAllButton = FLATTEN_COLUMN_INDEX,
            CancelBuyButton = CANCEL_BUY_COLUMN_INDEX,
            CancelSellButton = CANCEL_SELL_COLUMN_INDEX,
            CancelAllButton = CANCEL_ALL_COLUMN_INDEX,
        }
    }
}
