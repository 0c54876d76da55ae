namespace OptionAnalyticsPanel
{
    /// <summary>
    /// Column indexes of the option desk (positions in OptionDeskVerticalTableItem's column list, which its GetCellValue
    /// switches on). The expiry/strike column is the middle one (STRIKES_COLUMN_INDEX): calls to its left, puts to its
    /// right.
    /// </summary>
    internal enum OptionDeskColumns
    {
        CALL_POSITION = 0,
        CALL_VOLUME = 15,
        CALL_OPEN_INTEREST = 27,
        OPT_EXPIRY_DATE = OptionDeskVerticalTableItem.STRIKES_COLUMN_INDEX,
        PUT_OPEN_INTEREST = 35,
        PUT_VOLUME = 47,
        PUT_POSITION = 62,
    }
}
