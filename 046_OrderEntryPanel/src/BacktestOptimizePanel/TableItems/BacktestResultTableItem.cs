/*
 * Adapts one backtest result into a table row. A static set of nine column definitions is shared
 * by every row, GetCellValue maps a column index to a raw value and display text, and the result's
 * two events make the row refresh itself. The row keeps its handlers on the result from
 * construction until Dispose, which detaches them before base cleanup.
 */
namespace BacktestOptimizePanel.TableItems
{
    using System.Collections.Generic;
    using System.Globalization;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Renderers.Table;

    internal sealed class BacktestResultTableItem : TableItem
    {
        /// <summary>
        /// Must match the position of the Comment entry in columnsDefinition (index 5). The
        /// Visualize (7) and Remove (8) constants below must match their positions in the same way.
        /// </summary>
        internal const int COMMENT_COLUMN_INDEX = 5;

        internal const int VISUALIZE_COLUMN_INDEX = 7;
        internal const int REMOVE_COLUMN_INDEX = 8;

        /// <summary>
        /// The order here defines the column indices used by GetCellValue and the constants above.
        /// The list is static, so all rows share one instance. Version starts hidden, and Visualize
        /// and Remove carry header tooltips and menu positions 600 and 700.
        /// </summary>
        private static readonly List<TableColumnDefinition> columnsDefinition = new()
        {
            new TableColumnDefinition(loc.key("Backtest id"), TableComparingType.Text, 70, true),
            new TableColumnDefinition(loc.key("Optimization id"), TableComparingType.Text, 70, true){ AllowGrouping = true },
            new TableColumnDefinition(loc.key("Time"), TableComparingType.DateTime, 70, true),
            new TableColumnDefinition(loc.key("Status"), TableComparingType.Text, 70, true){ AllowGrouping = true },
            new TableColumnDefinition(loc.key("Target"), TableComparingType.Number, 70, true),
            new TableColumnDefinition(loc.key("Comment"), TableComparingType.Text, 70, true){ AllowGrouping = true },
            new TableColumnDefinition(loc.key("Version"), TableComparingType.Text, 70, true){ Visible = false },
            new TableColumnDefinition(loc.key("Visualize"), TableComparingType.Text, 70, true){ HeaderToolTip = loc.key("Visualize"), Visible = true, MenuIndex = 600 },
            new TableColumnDefinition(loc.key("Remove"), TableComparingType.Text, 70, true){ HeaderToolTip = loc.key("Remove"), Visible = true, MenuIndex = 700 }
        };

        private readonly BacktestResult backtestResult;

        public override List<TableColumnDefinition> ColumnsDefinition => columnsDefinition;

        /// <summary>
        /// Row identity comes from the result's metadata id, so a result must be set. The
        /// parameterless constructor leaves it null.
        /// </summary>
        public override string ItemId => this.backtestResult.Metadata.Id.ToString();

        public BacktestResultTableItem()
        {
        }

        public BacktestResultTableItem(BacktestResult backtestResult)
        {
            this.backtestResult = backtestResult;

            // DataObject exposes the wrapped result itself to the table for this row.
            this.DataObject = backtestResult;

            // Both handlers only call OnUpdate, so any state change or progress tick redraws the
            // row. Dispose removes the same two handlers.
            this.backtestResult.StateChanged += this.BacktestResult_StateChanged;
            this.backtestResult.ProgressUpdated += this.BacktestResult_ProgressUpdated;
        }

        public override void Dispose()
        {
            this.backtestResult.StateChanged -= this.BacktestResult_StateChanged;
            this.backtestResult.ProgressUpdated -= this.BacktestResult_ProgressUpdated;

            base.Dispose();
        }

        /// <summary>
        /// Columns 7 and 8 have no case, so they return (null, null). When the switch leaves fvalue
        /// null and a value exists, the text falls back to value.ToString() if
        /// RequireFormattedValue is set; otherwise fvalue stays null.
        /// </summary>
        public override (object, string) GetCellValue(int columnIndex, bool RequireFormattedValue = true, bool showUnit = true)
        {
            string fvalue = null;
            object value = null;

            switch (columnIndex)
            {
                case 0:
                    value = this.backtestResult.Metadata.Id;
                    break;
                case 1:
                    value = this.backtestResult.Metadata.OptimizationId;
                    break;
                case 2:
                    value = this.backtestResult.Metadata.Date;
                    // The raw value keeps the stored date, while the text is converted from UTC to
                    // the selected time zone before formatting.
                    fvalue = Core.Instance.TimeUtils.GetFormatedDateTime(Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(this.backtestResult.Metadata.Date));
                    break;
                case 3:
                    value = this.backtestResult.State;
                    // While processing, progress is appended with the P2 format, which scales by
                    // 100. For example, a progress value of 0.4567 shows as "Processing : 45.67
                    // %", with spacing and symbol depending on the culture. Other states show only
                    // their name.
                    fvalue = this.backtestResult.State == BacktestingState.Processing ? $"{this.backtestResult.State} : {this.backtestResult.interaction.CurrentProgressValuePercent.ToString("P2", CultureInfo.DefaultThreadCurrentUICulture)}" : this.backtestResult.State.ToString();
                    break;
                case 4:
                    value = this.backtestResult.Metadata.TargetFunctionValue;
                    // The raw number is kept as the value, while the text uses maximum-precision
                    // price formatting.
                    fvalue = this.backtestResult.Metadata.TargetFunctionValue.FormatPriceWithMaxPrecision();
                    break;
                case 5:
                    value = this.backtestResult.Metadata.Comment;
                    fvalue = this.backtestResult.Metadata.Comment;
                    break;
                case 6:
                    value = this.backtestResult.Metadata.Version;
                    break;
            }

            if (RequireFormattedValue && fvalue == null && (value != null))
            {
                fvalue = value.ToString();
            }

            return (value, fvalue);
        }

        private void BacktestResult_StateChanged(BacktestResult arg1, BacktestingState arg2)
        {
            this.OnUpdate();
        }

        private void BacktestResult_ProgressUpdated()
        {
            this.OnUpdate();
        }
    }
}
