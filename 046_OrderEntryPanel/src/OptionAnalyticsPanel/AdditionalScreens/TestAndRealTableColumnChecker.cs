namespace OptionAnalyticsPanel.AdditionalScreens
{
    /// <summary>
    /// Implements current column checker
    /// Contains constants with index different columns
    /// </summary>
    internal class TestAndRealTableColumnChecker
    {
        /// <summary>
        /// Token to display failed column check
        /// </summary>
        public const int NO_COLUMN_ID = int.MinValue;

        /// <summary>
        /// Place column id
        /// </summary>
        public virtual int PlaceColumnId => 32;

        /// <summary>
        /// Strike column id
        /// </summary>
        public virtual int StrikeColumnId => 5;

        /// <summary>
        /// Side column id
        /// </summary>
        public virtual int SideColumnId => 6;

        /// <summary>
        /// Quantity column id
        /// </summary>
        public virtual int QuantityColumnId => 7;

        /// <summary>
        /// Open price column id
        /// </summary>
        public virtual int OpenPriceColumnId => 8; 

        /// <summary>
        /// Order type column id
        /// </summary>
        public virtual int OrderTypeColumnId => 21;
        /// <summary>
        /// Trigger price column id
        /// </summary>
        public virtual int TriggerPriceColumnId => 22;
        /// <summary>
        /// Analyze column id
        /// </summary>
        public virtual int AnalyzeColumnId => 31;
        /// <summary>
        /// Remove column id
        /// </summary>
        public virtual int RemoveColumnId => 33;

        /// <summary>
        /// Group column id
        /// </summary>
        public virtual int GroupColumnId => 34;

        /// <summary>
        /// Is table has a place column
        /// </summary>
        public bool HasPlaceColumn => HasColumn(PlaceColumnId);
        
        /// <summary>
        /// Is table has a strike column
        /// </summary>
        public bool HasStrikeColumn => HasColumn(StrikeColumnId);
        
        /// <summary>
        /// Is table has a Side column
        /// </summary>
        public bool HasSideColumn => HasColumn(SideColumnId);
        
        /// <summary>
        /// Is table has a Quantity column
        /// </summary>
        public bool HasQuantityColumn => HasColumn(QuantityColumnId);
        
        /// <summary>
        /// Is table has a Open price column 
        /// </summary>
        public bool HasOpenPriceColumn => HasColumn(OpenPriceColumnId);
        
        /// <summary>
        /// Is table has order type column
        /// </summary>
        public bool HasOrderTypeColumn => HasColumn(OrderTypeColumnId);
        /// <summary>
        /// Is table has a Trigger price column
        /// </summary>
        public bool HasTriggerPriceColumn => HasColumn(TriggerPriceColumnId);
        /// <summary>
        /// Is table has analyze column
        /// </summary>
        public bool HasAnalyzeColumn => HasColumn(AnalyzeColumnId);
        /// <summary>
        /// Is table has a remove column
        /// </summary>
        public bool HasRemoveColumn => HasColumn(RemoveColumnId);

        /// <summary>
        /// Is table has column with the specified id 
        /// </summary>
        /// <param name="columnIndex">Column id</param>
        /// <returns>True if table contains column, false - otherwise</returns>
        public bool HasColumn(int columnIndex)
        {
            // Only the sentinel NO_COLUMN_ID counts as absent, so any other value, including zero
            // or a negative index, reports the column as present. A subclass hides a column by
            // overriding its id property to return NO_COLUMN_ID, which turns the matching Has
            // property false without further code.
            return NO_COLUMN_ID != columnIndex;
        }
    }
}
