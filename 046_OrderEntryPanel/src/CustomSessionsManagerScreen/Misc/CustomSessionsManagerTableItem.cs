/*
 * One table row per CustomSessionsAssignment. The column index constants give positions in the
 * static columnDefinitions list shared by all rows, and GetCellValue switches on them to produce
 * each cell. Empty connection, exchange and symbol ids are shown as the localized word "All" in
 * upper case, and the status text comes from IsActive. Columns without a case, such as Edit, Clone
 * and Delete, return a null value that is formatted as "N/A".
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace CustomSessionsManagerScreen.Misc
{
    /// <summary>Provides a table item for displayung CustomSessionsAssignment entity.</summary>
    public class CustomSessionsManagerTableItem : TableItem
    {
        /// <summary>
        /// These indexes must match the order of columnDefinitions; inserting a column there means
        /// renumbering every constant after it.
        /// </summary>
        internal const int ACTIVE_COLUMN_INDEX = 0;
        internal const int CONNECTION_COLUMN_INDEX = 1;
        internal const int EXCHANGE_COLUMN_INDEX = 2;
        internal const int SYMBOL_COLUMN_INDEX = 3;
        internal const int SESSION_COLUMN_INDEX = 4;
        internal const int STATUS_COLUMN_INDEX = 5;
        internal const int EDIT_COLUMN_INDEX = 6;
        internal const int CLONE_COLUMN_INDEX = 7;
        internal const int DELETE_COLUMN_INDEX = 8;
        /// <summary>
        /// Stays null when a row is made with the parameterless constructor. GetCellValue then
        /// shows "ALL" for connection, exchange and symbol, "Disabled" for status, and "N/A"
        /// elsewhere.
        /// </summary>
        private readonly CustomSessionsAssignment assignment;
        /// <summary>
        /// Static, so every row returns the same list instance.
        /// </summary>
        private static readonly List<TableColumnDefinition> columnDefinitions = new List<TableColumnDefinition>()
        {
            new TableColumnDefinition(loc.key("Active"), TableComparingType.String, 70, true, false) { Width = 15 },
            new TableColumnDefinition(loc.key("Connection"), TableComparingType.String, 70, true, false) { Width = 30 },
            new TableColumnDefinition(loc.key("Exchange"), TableComparingType.String, 70, true, false) { Width = 30 },
            new TableColumnDefinition(loc.key("Symbol"), TableComparingType.String, 70, true, false) { Width = 30 },
            new TableColumnDefinition(loc.key("Custom sessions template"), TableComparingType.String, 70, true, false) { Width = 45 },
            new TableColumnDefinition(loc.key("Status"), TableComparingType.String, 70, true, false) { Width = 30 },
            new TableColumnDefinition(loc.key("Edit"), TableComparingType.String, 70, true, false) { Width = 15 },
            new TableColumnDefinition(loc.key("Clone"), TableComparingType.String, 70, true, false) { Width = 15 },
            new TableColumnDefinition(loc.key("Delete"), TableComparingType.String, 70, true, false) { Width = 15 },
        };

        /// <inheritdoc/>
        public override List<TableColumnDefinition> ColumnsDefinition => columnDefinitions;

        /// <summary>Initializes a new instance of <see cref="CustomSessionsManagerTableItem"/>.</summary>
        public CustomSessionsManagerTableItem()
        { }

        /// <summary>Initializes a new instance of <see cref="CustomSessionsManagerTableItem"/>.</summary>
        /// <param name="assignment">The assignment.</param>
        public CustomSessionsManagerTableItem(CustomSessionsAssignment assignment)
        {
            // The same assignment is stored as the row's DataObject and in the private field read
            // by GetCellValue.
            DataObject = assignment;
            this.assignment = assignment;
        }

        /// <inheritdoc/>
        public override (object value, string formatted) GetCellValue(int columnIndex, bool requireFormattedValue = true, bool showUnit = true)
        {
            // Stays null when the caller does not ask for a formatted value.
            string cellStringValue = null;
            // The symbol cell looks up the symbol through Core using only the assignment's
            // SymbolId and ConnectionId. A null assignment counts as disabled for the status cell.
            object cellValue = columnIndex switch
            {
                ACTIVE_COLUMN_INDEX => assignment?.IsActive,
                CONNECTION_COLUMN_INDEX => string.IsNullOrEmpty(assignment?.ConnectionId)
                    ? loc._("All").ToUpperInvariant()
                    : assignment?.Connection,
                EXCHANGE_COLUMN_INDEX => string.IsNullOrEmpty(assignment?.ExchangeId)
                    ? loc._("All").ToUpperInvariant()
                    : assignment?.Exchange,
                SYMBOL_COLUMN_INDEX => string.IsNullOrEmpty(assignment?.SymbolId)
                    ? loc._("All").ToUpperInvariant()
                    : Core.Instance.GetSymbol(new()
                    {
                        SymbolId = assignment?.SymbolId
                    }, assignment?.ConnectionId),
                SESSION_COLUMN_INDEX => assignment?.Container,
                STATUS_COLUMN_INDEX => (assignment?.IsActive ?? false)
                    ? loc._("Active")
                    : loc._("Disabled"),
                _ => null,
            };

            if (requireFormattedValue)
            {
                // A null cell value, for example from the Edit column, is shown as "N/A".
                cellStringValue = cellValue?.ToString() ?? "N/A";
            }

            return new(cellValue, cellStringValue);
        }
    }
}
