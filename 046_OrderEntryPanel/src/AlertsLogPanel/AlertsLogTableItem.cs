/*
 * Represents one fired alert as a row in the alerts log table. All rows share one static list of
 * column definitions, and the index constants pick a column in GetCellValue, which returns a raw
 * value for comparing plus display text for each cell. The symbol's market values are copied once
 * in the constructor, so the row shows the symbol's state at the time the row was built. Rows
 * whose alert carries a confirm action get Confirm and Ignore push buttons when initialized, and
 * HideActionButtons switches them off again and clears WaitToConfirm.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace AlertsLogPanel
{
    internal class AlertsLogTableItem : TableItem
    {
        #region Fields

        /// <summary>
        /// Each index equals the position of its definition in columnsDefinition and the case it
        /// selects in GetCellValue, so adding or reordering a column means changing the list, the
        /// constants and the switch together.
        /// </summary>
        internal const int DATE_TIME_COLUMN_INDEX = 0;
        internal const int TEXT_COLUMN_INDEX = 1;
        internal const int SYMBOL_NAME_COLUMN_INDEX = 2;
        internal const int CONNECTION_NAME_COLUMN_INDEX = 3;
        internal const int ALERT_NAME_COLUMN_INDEX = 4;
        internal const int CONFIRN_COLUMN_INDEX = 5;
        internal const int IGNORE_COLUMN_INDEX = 6;
        internal const int LAST_COLUMN_INDEX = 7;
        internal const int VOLUME_COLUMN_INDEX = 8;
        internal const int OPEN_INTEREST_COLUMN_INDEX = 9;
        internal const int CHANGE_COLUMN_INDEX = 10;
        internal const int CHANGE_PERCENTAGE_COLUMN_INDEX = 11;
        internal const int DATE_COLUMN_INDEX = 12;
        internal const int TIME_COLUMN_INDEX = 13;
        internal const int UNDERLIER_COLUMN_INDEX = 14;

        /// <summary>
        /// Backs CurrentSymbol and may be null, in which case the number columns and Underlier show
        /// blank text.
        /// </summary>
        private Symbol symbol;
        private readonly Alert alert;

        /// <summary>
        /// Shared by every row and listed in index order. MenuIndex orders the column menu
        /// independently of that position: Date (index 12) has MenuIndex 1 and Time has 2, so both
        /// follow Date/Time (0) in the menu. Columns with Visible = false start hidden.
        /// </summary>
        private static readonly List<TableColumnDefinition> columnsDefinition = new()
        {
            new(loc.key("Date/Time"), TableComparingType.Time, 70)
            {
                HeaderToolTip = loc.key("Date/Time when event happened"),
                Width = 40,
                MenuIndex = 0
            },
            new(loc.key("Text"), TableComparingType.Text, 70)
            {
                HeaderToolTip = loc.key(""),
                Width = 90,
                MenuIndex = 10
            },
            new(loc.key("Symbol"), TableComparingType.Text, 70)
            {
                HeaderToolTip = loc.key("The name of symbol"),
                Width = 30,
                MenuIndex = 20
            },
            new(loc.key("Connection name"), TableComparingType.Text, 70)
            {
                Visible = false,
                HeaderToolTip = loc.key("The name of connection"),
                Width = 25,
                MenuIndex = 80
            },
            new(loc.key("Alert name"), TableComparingType.Text, 70)
            {
                HeaderToolTip = loc.key("The name of alert"),
                Width = 30,
                MenuIndex = 90
            },
            new(loc.key("Confirm action"), TableComparingType.Text, 70)
            {
                Visible = true,
                Width = 20,
                MenuIndex = 100
            },
            new(loc.key("Ignore action"), TableComparingType.Text, 70)
            {
                Visible = true,
                Width = 20,
                MenuIndex = 110
            },
            new(loc.key("Last"), TableComparingType.Number, 70)
            {
                HeaderToolTip = loc.key("The last tradable price"),
                Width = 30,
                MenuIndex = 30
            },
            new(loc.key("Volume"), TableComparingType.Number, 70)
            {
                HeaderToolTip = loc.key("The volume when event happened"),
                Visible = false,
                Width = 30,
                MenuIndex = 40
            },
            new(loc.key("Open Interest"), TableComparingType.Number, 70)
            {
                HeaderToolTip = loc.key("The open interest when event happened"),
                Visible = false,
                Width = 30,
                MenuIndex = 50
            },
            new(loc.key("Change"), TableComparingType.Number, 70)
            {
                HeaderToolTip = loc.key("The change when event happened"),
                Visible = false,
                Width = 30,
                MenuIndex = 60
            },
            new(loc.key("Change %"), TableComparingType.Number, 70)
            {
                HeaderToolTip = loc.key("The change % when event happened"),
                Visible = false,
                Width = 30,
                MenuIndex = 70
            },
            new(loc.key("Date"), TableComparingType.Time, 70)
            {
                HeaderToolTip = loc.key("Date when event happened"),
                Visible = false,
                Width = 40,
                MenuIndex = 1
            },
            new(loc.key("Time"), TableComparingType.Time, 70)
            {
                HeaderToolTip = loc.key("Time when event happened"),
                Visible = false,
                Width = 40,
                MenuIndex = 2
            },
            new(loc.key("Underlier"), TableComparingType.Text, 70)
            {
                Visible = false,
                AllowGrouping = true,
                HeaderToolTip = loc.key("Underlier name"),
                MenuIndex = 21
            }
        };
        #endregion Fields

        /// <summary>
        /// Set from the alert's ActionOnConfirm in the constructor and cleared by
        /// HideActionButtons. It decides both the Confirm/Ignore cell texts and whether Initialize
        /// adds buttons.
        /// </summary>
        internal bool WaitToConfirm { get; private set; }

        /// <summary>
        /// Like the four values below, this is copied from the symbol once in the constructor and
        /// is never refreshed. It stays 0 when no symbol was given.
        /// </summary>
        internal double Last { get; private set; }

        internal double Volume { get; private set; }

        internal double OpenInterest { get; private set; }

        internal double Change { get; private set; }

        internal double ChangePercentage { get; private set; }

        #region Properties

        public override Symbol CurrentSymbol { get => symbol; set => symbol = value; }

        /// <summary>
        /// Passed to DateTime.ToString with the TimeUtils culture for the Date/Time column.
        /// TimeFormat below does the same for the Time column.
        /// </summary>
        public string DateTimeFormat { get; set; }

        public string TimeFormat { get; set; }

        #endregion Properties

        #region Constructors

        /// <summary>
        /// Leaves the alert, symbol and formats unset.
        /// </summary>
        public AlertsLogTableItem()
        {
        }

        public AlertsLogTableItem(Alert alert, Symbol symbol, string timeFormat, string dateTimeFormat) : this()
        {
            // Exposes the alert to the table framework as the row's data object.
            DataObject = alert;
            CurrentSymbol = symbol;
            this.alert = alert;
            // An alert without a confirm action has nothing to confirm, so it gets no buttons and
            // its action cells stay empty.
            WaitToConfirm = alert.ActionOnConfirm != null;
            TimeFormat = timeFormat;
            DateTimeFormat = dateTimeFormat;

            // Without a symbol the market values keep their default of 0, which GetCellValue then
            // shows as blank.
            if (CurrentSymbol != null)
            {
                Last = CurrentSymbol.Last;
                Volume = CurrentSymbol.Volume;
                OpenInterest = CurrentSymbol.OpenInterest;
                Change = CurrentSymbol.Change;
                ChangePercentage = CurrentSymbol.ChangePercentage;
            }
        }
        #endregion Constructors

        public override List<TableColumnDefinition> ColumnsDefinition => columnsDefinition;

        /// <summary>
        /// Push buttons are only set up for rows still waiting on confirmation, and only after the
        /// base initialization has run. Other rows keep the cells the base leaves them.
        /// </summary>
        public override void Initialize()
        {
            base.Initialize();

            if (WaitToConfirm)
                ShowActionButtons();
        }

        /// <summary>
        /// Returns a raw value used for comparing under the column's TableComparingType, together
        /// with its display text. An index with no case yields (null, null).
        /// </summary>
        public override (object, string) GetCellValue(int columnIndex, bool RequireFormattedValue = true, bool showUnit = true)
        {
            string formattedValue = null;
            object cellvalue = null;

            switch (columnIndex)
            {
                // CreatedAt is converted from UTC into the user's selected time zone. The
                // converted DateTime is the raw value, so sorting is chronological and not by
                // text.
                case DATE_TIME_COLUMN_INDEX: // {"Date/Time", TableComparingType.Time, 70 }
                    var realEventTime = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(alert.CreatedAt);
                    cellvalue = realEventTime;
                    formattedValue = realEventTime.ToString(DateTimeFormat, Core.Instance.TimeUtils.CultureInfo);
                    break;
                case TEXT_COLUMN_INDEX: // {"Text", TableComparingType.Text, 70 }
                    cellvalue = alert?.Text;
                    break;
                case SYMBOL_NAME_COLUMN_INDEX: // {"Symbol", TableComparingType.Text, 70 }
                    cellvalue = alert?.SymbolName;
                    break;
                case CONNECTION_NAME_COLUMN_INDEX: // {"Connection name", TableComparingType.Text, 70 }
                    cellvalue = alert?.ConnectionName;
                    break;
                case ALERT_NAME_COLUMN_INDEX: // {"Alert name", TableComparingType.Text, 70 }
                    cellvalue = alert?.Name;
                    break;
                case CONFIRN_COLUMN_INDEX: // {"Confirm action", TableComparingType.Text, 70 }
                    // The localized label shows only while WaitToConfirm is true. Once
                    // HideActionButtons clears the flag, a null value leaves the cell empty.
                    cellvalue = WaitToConfirm ? loc._("Confirm") : null;
                    break;
                case IGNORE_COLUMN_INDEX: // {"Ignore action", TableComparingType.Text, 70 }
                    cellvalue = WaitToConfirm ? loc._("Ignore") : null;
                    break;
                case LAST_COLUMN_INDEX: // {"Last", TableComparingType.Number, 70 }
                    // When IsNanOrDefault reports the snapshot as unset, or no symbol exists, the
                    // raw value is 0 for sorting and the text is empty. Because the text is empty
                    // and not null, the fallback at the end does not turn it into "0". The four
                    // number columns below follow the same rule.
                    if (Last.IsNanOrDefault() || CurrentSymbol == null)
                    {
                        cellvalue = 0;
                        formattedValue = string.Empty;
                    }
                    else
                    {
                        cellvalue = Last;
                        // Price formatting comes from the symbol, so its own precision applies.
                        // Volume and Open Interest use FormatQuantity instead.
                        formattedValue = CurrentSymbol.FormatPrice(Last);
                    }
                    break;
                case VOLUME_COLUMN_INDEX: // {"Volume", TableComparingType.Number, 70 }
                    if (Volume.IsNanOrDefault() || CurrentSymbol == null)
                    {
                        cellvalue = 0;
                        formattedValue = string.Empty;
                    }
                    else
                    {
                        cellvalue = Volume;
                        formattedValue = CurrentSymbol.FormatQuantity(Volume);
                    }
                    break;
                case OPEN_INTEREST_COLUMN_INDEX: // {"Open Interest", TableComparingType.Number, 70 }
                    if (OpenInterest.IsNanOrDefault() || CurrentSymbol == null)
                    {
                        cellvalue = 0;
                        formattedValue = string.Empty;
                    }
                    else
                    {
                        cellvalue = OpenInterest;
                        formattedValue = CurrentSymbol.FormatQuantity(OpenInterest);
                    }
                    break;
                case CHANGE_COLUMN_INDEX: // {"Change", TableComparingType.Number, 70 }
                    if (Change.IsNanOrDefault() || CurrentSymbol == null)
                    {
                        cellvalue = 0;
                        formattedValue = string.Empty;
                    }
                    else
                    {
                        cellvalue = Change;
                        formattedValue = CurrentSymbol.FormatPrice(Change);
                    }
                    break;
                case CHANGE_PERCENTAGE_COLUMN_INDEX: // {"Change %", TableComparingType.Number, 70 }
                    if (ChangePercentage.IsNanOrDefault() || CurrentSymbol == null)
                    {
                        cellvalue = 0;
                        formattedValue = string.Empty;
                    }
                    else
                    {
                        cellvalue = ChangePercentage;
                        // Percentages are not symbol-specific, so they use the generic Format
                        // extension with a percent sign added, not the symbol's formatting.
                        formattedValue = ChangePercentage.Format(2, false) + "%";
                    }
                    break;
                case DATE_COLUMN_INDEX: // {"Date", TableComparingType.Time, 70 }
                    // The Date column formats through TimeUtils.GetFormatedDate and not through a
                    // format property. It shares the same zone-converted timestamp as Date/Time
                    // and Time.
                    var date = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(alert.CreatedAt);
                    cellvalue = date;
                    formattedValue = Core.Instance.TimeUtils.GetFormatedDate(date);
                    break;
                case TIME_COLUMN_INDEX: // {"Time", TableComparingType.Time, 70 }
                    var time = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(alert.CreatedAt);
                    cellvalue = time;
                    formattedValue = time.ToString(TimeFormat, Core.Instance.TimeUtils.CultureInfo);
                    break;
                case UNDERLIER_COLUMN_INDEX: // {"Underlier", TableComparingType.Text, 70 }
                    // The raw value may be null, but the text is forced to an empty string. This
                    // way a missing root never shows a fallback text.
                    cellvalue = CurrentSymbol?.Root;
                    if (string.IsNullOrEmpty(CurrentSymbol?.Root))
                    {
                        formattedValue = string.Empty;
                    }
                    else
                    {
                        formattedValue = CurrentSymbol.Root;
                    }
                    break;
            }

            // Text columns only set a raw value, so their display text comes from here. For
            // example, an alert Text "Price above 100" becomes both the raw value and the
            // displayed string. A null raw value leaves the text null.
            if (RequireFormattedValue && formattedValue == null && cellvalue != null)
                formattedValue = cellvalue.ToString();

            return (cellvalue, formattedValue);
        }

        /// <summary>
        /// Clearing WaitToConfirm makes GetCellValue return null for both action columns. Making
        /// the cells read-only and dropping their editing info removes the buttons. QuickTableRow
        /// must already be assigned.
        /// </summary>
        internal void HideActionButtons()
        {
            WaitToConfirm = false;

            QuickTableRow.cells[CONFIRN_COLUMN_INDEX].ReadOnly = true;
            QuickTableRow.cells[CONFIRN_COLUMN_INDEX].QuickTableEditingInfo = null;

            QuickTableRow.cells[IGNORE_COLUMN_INDEX].ReadOnly = true;
            QuickTableRow.cells[IGNORE_COLUMN_INDEX].QuickTableEditingInfo = null;
        }

        /// <summary>
        /// Turns both action cells into editable push buttons, red for Confirm and orange for
        /// Ignore. It reads QuickTableRow.cells, so it can only run once the row exists, as it does
        /// from Initialize.
        /// </summary>
        internal void ShowActionButtons()
        {
            QuickTableRow.cells[CONFIRN_COLUMN_INDEX].ReadOnly = false;
            QuickTableRow.cells[CONFIRN_COLUMN_INDEX].QuickTableEditingInfo = new()
            {
                ControlType = ControlType.PushButton,
                ButtonColor = TableEditingInfoButtonColor.Red
            };

            QuickTableRow.cells[IGNORE_COLUMN_INDEX].ReadOnly = false;
            QuickTableRow.cells[IGNORE_COLUMN_INDEX].QuickTableEditingInfo = new()
            {
                ControlType = ControlType.PushButton,
                ButtonColor = TableEditingInfoButtonColor.Orange
            };
        }
    }
}
