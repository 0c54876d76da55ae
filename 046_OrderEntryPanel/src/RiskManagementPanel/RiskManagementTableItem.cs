/*
 * Describes each row of the risk management table, one row per risk rules assignment. All rows
 * share one static list of eight columns, and the index constants name the position of each column
 * in that list. For each column index the table asks for, GetCellValue returns a raw value and, if
 * requested, a display string. Columns that have no data (Edit, Clone, Delete) return a null
 * value, which shows as "N/A".
 */
namespace RiskManagementPanel
{
    using System.Collections.Generic;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.RiskManagement;
    using TradingPlatform.PresentationLayer.Renderers.Table;

    /// <summary>
    /// Represents item associated with table
    /// </summary>
    internal class RiskManagementTableItem : TableItem
    {
        /// <summary>
        /// One static list is shared by every row, and its order fixes the column indexes. Active,
        /// Edit, Clone and Delete have no header tooltip or menu index, so only the four middle
        /// columns set those.
        /// </summary>
        private static List<TableColumnDefinition> columnsDefinition = new()
        {
            new (loc.key("Active"), TableComparingType.None)
            { Width = 15 },

            new TableColumnDefinition(loc.key("Connection"), TableComparingType.None)
            { Width = 30,
                HeaderToolTip = loc.key("Connection"),
                MenuIndex = 100 },

            new TableColumnDefinition(loc.key("Account"), TableComparingType.None)
            { Width = 30,
                HeaderToolTip = loc.key("Account"),
                MenuIndex = 110 },

            new TableColumnDefinition(loc.key("Exchange"), TableComparingType.None)
            { Width = 30,
                HeaderToolTip = loc.key("Exchange"),
                MenuIndex = 120 },

            new TableColumnDefinition(loc.key("Template name"), TableComparingType.None)
            { Width = 30,
                HeaderToolTip = loc.key("Template name"),
                MenuIndex = 130 },

            new TableColumnDefinition(loc.key("Edit"), TableComparingType.None)
            { Width = 15 },

            new TableColumnDefinition(loc.key("Clone"), TableComparingType.None)
            { Width = 15 },

            new TableColumnDefinition(loc.key("Delete"), TableComparingType.None)
            { Width = 15 }
        };

        /// <summary>
        /// These values must match the positions in columnsDefinition. If the list is reordered,
        /// these constants and the switch in GetCellValue must change with it.
        /// </summary>
        internal const int ACTIVE_COLUMN_INDEX = 0;
        internal const int CONNECTION_COLUMN_INDEX = 1;
        internal const int ACCOUNT_COLUMN_INDEX = 2;
        internal const int EXCHANGE_COLUMN_INDEX = 3;
        internal const int NAME_COLUMN_INDEX = 4;
        internal const int EDIT_COLUMN_INDEX = 5;
        internal const int CLONE_COLUMN_INDEX = 6;
        internal const int DELETE_COLUMN_INDEX = 7;

        /// <summary>
        /// The parameterless constructor leaves this null. GetCellValue reads it only through
        /// null-conditional access, so such a row gives null values and "N/A" text.
        /// </summary>
        private readonly RiskRulesAssignment assignment;

        public RiskManagementTableItem()
        {
        }

        public RiskManagementTableItem(RiskRulesAssignment assignment)
        {
            this.assignment = assignment;
            // The table reaches the wrapped assignment through the base class's DataObject.
            DataObject = assignment;
        }

        public override List<TableColumnDefinition> ColumnsDefinition => columnsDefinition;

        public override (object value, string formatted) GetCellValue(int columnIndex, bool requireFormattedValue = true, bool showUnit = true)
        {
            string formattedValue = null;
            // A null or empty id for connection, account or exchange means the assignment covers
            // all of them. For example, an empty ConnectionId gives the upper-cased localized
            // "All" ("ALL" in English) rather than the Connection object. Any index not listed
            // here, such as EDIT_COLUMN_INDEX (5), gives null.
            object value = columnIndex switch
            {
                ACTIVE_COLUMN_INDEX => assignment?.IsActive,
                CONNECTION_COLUMN_INDEX => string.IsNullOrEmpty(assignment?.ConnectionId) ? loc._("All").ToUpperInvariant() : assignment?.Connection,
                ACCOUNT_COLUMN_INDEX => string.IsNullOrEmpty(assignment?.AccountId) ? loc._("All").ToUpperInvariant() : assignment?.Account,
                EXCHANGE_COLUMN_INDEX => string.IsNullOrEmpty(assignment?.ExchangeId) ? loc._("All").ToUpperInvariant() : assignment?.Exchange,
                NAME_COLUMN_INDEX => assignment?.Container?.Name,
                _ => null,
            };

            // When no formatted value is requested, the string part stays null. Otherwise a null
            // value becomes "N/A" and anything else uses ToString, so an inactive assignment in
            // column 0 gives "False".
            if (requireFormattedValue)
            {
                formattedValue = value?.ToString() ?? "N/A";
            }

            return (value, formattedValue);
        }
    }
}
