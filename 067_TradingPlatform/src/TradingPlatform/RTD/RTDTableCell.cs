namespace TradingPlatform.RTD
{
    /// <summary>
    /// Represents the coordinates and metadata for a specific cell within an RTD table.
    /// </summary>
    /// <remarks>This class encapsulates information about a cell's position in a table, including its row
    /// identifier, column index, and the associated data provider identifier. It is typically used to track or
    /// reference cell metadata in data-driven grid or tabular interfaces.</remarks>
    public sealed class RTDTableCell
    {
        /// <summary>
        /// Gets the identifier associated with the data provider for this cell.
        /// </summary>
        public string DataProviderId { get; private set; }

        /// <summary>
        /// Gets the zero-based index of the column that this cell belongs to.
        /// </summary>
        public int ColumnIndex { get; private set; }

        /// <summary>
        /// Gets the identifier of the row where the cell is located.
        /// </summary>
        public string RowIndex { get; private set; }
        /// <summary>
        /// Initializes a new instance of the RTDTableCell class with the specified row identifier, column index, and data
        /// provider identifier.
        /// </summary>
        /// <param name="rowIndex">The identifier of the row in which the cell is located.</param>
        /// <param name="columnIndex">The zero-based index of the column in which the cell is located.</param>
        /// <param name="dataProviderId">The identifier of the data provider associated with this cell.</param>
        public RTDTableCell(string rowIndex, int columnIndex, string dataProviderId)
        {
            // The row is kept as a string identifier, while the column is a numeric index; the two
            // are not interchangeable.
            RowIndex = rowIndex;
            ColumnIndex = columnIndex;
            DataProviderId = dataProviderId;
        }
    }
}
