/*
 * Decides, for each table row it is given, whether the row meets this alert's condition groups,
 * and turns that into one-shot action runs. The public Check casts the item and evaluates the user
 * groups, then the system groups, through the static Check. It then consults triggerStates so
 * enabled actions are queued into the caller's list only when a row goes from not matching to
 * matching. TableCustomAction instances get AntiRun when a row stops matching or is first seen not
 * matching. The static Check ORs groups and ANDs conditions, comparing a cell with a constant or
 * another cell obtained through GetConditionValue, while crossing operators read and write
 * previousValues per row and condition. Any exception during evaluation disables the alert, and
 * ClearCache resets the per-row caches for all rows or for one.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    using System;
    using System.Collections.Generic;
    using System.Collections.Concurrent;
    using System.Linq;
    using BusinessLayer.Utils;
    using TradingPlatform.PresentationLayer.Plugins.CustomActions;
    using TradingPlatform.PresentationLayer.Plugins.CustomActions.Table;
    using BusinessLayer;

    /// <summary>
    /// Represents an alert specific to table items, containing system conditions and logic for checking and running actions.
    /// </summary>
    public class TableAlert : AlertBase
    {
        /// <summary>
        /// A list of system-level condition groups.
        /// </summary>
        public List<ConditionGroupBase> SystemConditions;

        /// <summary>
        /// Checks whether the provided table item satisfies alert conditions and can trigger associated actions.
        /// </summary>
        /// <param name="obj">The object to check, expected to be a TableItem.</param>
        /// <param name="actionsRun">A list to accumulate action handlers that will be run.</param>
        /// <param name="columnsDefinition">Provider of column definitions for the table.</param>
        /// <returns>True if conditions are met, otherwise false.</returns>
        public override bool Check(object obj, List<RunActionHandler> actionsRun, IColumnDefinitionProvider columnsDefinition)
        {
            // The result reports whether the row matches, not whether actions were queued: a row
            // that keeps matching returns true on every call, while its actions are added only on
            // the first matching call.
            bool conditionComplete = false;

            // Any exception thrown below lands in the catch, which turns this alert off instead of
            // passing the error to the caller. That includes a failed cast of obj or of a cell
            // value inside the static Check.
            try
            {
                // A direct cast: an object that is not a TableItem throws InvalidCastException and
                // disables the alert through the catch.
                TableItem tableItem = (TableItem)obj;

                // User condition groups are evaluated first. previousValues is handed over as the
                // same dictionary, so crossing conditions update this alert's per-row history
                // during the call.
                bool conditionIsComplited = Check(tableItem, this.ConditionGroups, FilterAlert, columnsDefinition, this.previousValues);

                // System groups are an extra gate combined with AND. They are evaluated only when
                // the user groups passed, and a null or empty list adds no restriction. Skipping
                // them after a failed first pass also leaves their crossing history unchanged on
                // that call.
                if (conditionIsComplited && this.SystemConditions != null && this.SystemConditions.Count > 0)
                {
                    conditionIsComplited = Check(tableItem, this.SystemConditions, FilterAlert, columnsDefinition, this.previousValues);
                }

                if (conditionIsComplited)
                {
                    conditionComplete = true;
                    // triggerStates holds the last outcome per ItemId. If the row was already
                    // true, its actions were queued on an earlier call, so the method returns true
                    // without queuing them again; actions fire on the change from not matching to
                    // matching, not on every update.
                    if (this.triggerStates.TryGetValue(tableItem.ItemId, out bool val))
                    {
                        if (val) return conditionComplete;
                    }

                    // Only enabled actions are collected, as delegates to their Execute methods.
                    // The caller receives them through actionsRun; this method does not invoke
                    // them.
                    for (int i = 0; i < this.actions.Count; i++)
                    {
                        if (this.actions[i].Enabled) actionsRun.Add(this.actions[i].Execute);
                    }

                    // Recorded after queuing so the next matching call for the same row takes the
                    // early return above. Example: updates true, true, false, true queue actions
                    // on the first and fourth calls only.
                    this.triggerStates.AddOrUpdate(tableItem.ItemId, true, (key, oldValue) => true);
                }
                else
                {
                    // A row already recorded as false returns at once. A row recorded as true, or
                    // never seen before, goes on to the AntiRun calls, so the first non-matching
                    // check of a new row also calls AntiRun.
                    if (this.triggerStates.TryGetValue(tableItem.ItemId, out bool val) && !val) return conditionComplete;
                    // Only actions of type TableCustomAction get AntiRun, and Enabled is not
                    // checked on this path, unlike the queuing branch.
                    foreach (var action in this.actions.OfType<TableCustomAction>())
                    {
                        action.AntiRun(tableItem);
                    }

                    // Marks the row false so repeated non-matching updates do not call AntiRun
                    // again until the row has matched once more.
                    this.triggerStates.AddOrUpdate(tableItem.ItemId, false, (key, oldValue) => false);
                }
            }
            catch (Exception ex)
            {
                // The alert is switched off and the error is logged with the alert's name. The
                // method then returns whatever conditionComplete held when the exception was
                // thrown, which is false for errors raised during evaluation.
                this.Enabled = false;
                string text = "Check table alert error for alert \"" + this.Name + "\" disabled!";
                Core.Instance.Loggers.Log(ex, text, LoggingLevel.Error);
            }

            return conditionComplete;
        }

        /// <summary>
        /// Evaluates whether the provided table item meets the conditions defined in condition groups.
        /// </summary>
        /// <param name="item">The table item to validate.</param>
        /// <param name="conditionGroups">Condition groups to apply.</param>
        /// <param name="filterAlert">Whether to filter known alert values.</param>
        /// <param name="columnsDefinition">Provider of column definitions.</param>
        /// <param name="knownAlertValues">Cache of known values indexed by item id.</param>
        /// <returns>True if all conditions are satisfied, otherwise false.</returns>
        private static bool Check(TableItem item, List<ConditionGroupBase> conditionGroups, bool filterAlert, IColumnDefinitionProvider columnsDefinition, Dictionary<string, Dictionary<int, object>> knownAlertValues)
        {
            // Combines groups with OR and the conditions inside a group with AND: it returns true
            // at the first group whose conditions all pass, and false if none does. Each condition
            // compares one cell with either a constant from its ConditionObject or another cell of
            // the same row.
            try
            {
                TableItem tableItem = item;
                // Cell count of the row, used to bound the column indexes a condition refers to; 0
                // when there is no item or no row.
                int num = ((tableItem != null && tableItem.QuickTableRow != null) ? tableItem.QuickTableRow.cells.Count : 0);
                int num2 = ((conditionGroups != null) ? conditionGroups.Count : 0);

                // With no groups the result is the filterAlert flag itself, so an empty list
                // passes or fails every row according to that flag.
                if (num2 == 0) return filterAlert;

                for (int i = 0; i < num2; i++)
                {
                    // flag starts true for each group and is only ever set to false, so a group
                    // with no conditions passes.
                    bool flag = true;
                    ConditionGroupBase conditionGroupBase = conditionGroups[i];

                    for (int j = 0; j < conditionGroupBase.Conditions.Count; j++)
                    {
                        // Every condition in these groups must be a TableAlertCondition; any other
                        // type throws here, and the exception reaches the public Check.
                        TableAlertCondition tableAlertCondition = (TableAlertCondition)conditionGroupBase.Conditions[j];
                        // Receives the per-row history dictionary in the crossing cases, where a
                        // missing entry is created.
                        Dictionary<int, object> dictionary = null;

                        // When the item or its row is null, this block is skipped for every
                        // condition and flag stays true. The first group then passes, so a
                        // row-less item matches whenever at least one group exists.
                        if (tableItem != null && tableItem.QuickTableRow != null)
                        {
                            // A Column2Index of -1 means the condition compares against its
                            // constant, so only a real second index is bounds-checked. Example:
                            // with 5 cells, ColumnIndex 5 or Column2Index 7 is out of range.
                            if (tableAlertCondition.ColumnIndex >= num || (tableAlertCondition.Column2Index != -1 && tableAlertCondition.Column2Index >= num))
                            {
                                // In filter mode an out-of-range condition is skipped and counts
                                // as passed; otherwise it fails the whole group.
                                if (filterAlert) continue;

                                flag = false;
                                break;
                            }

                            // Column definitions are indexed by the same position as the row's
                            // cells. The first column's type picks the comparison branch below.
                            TableComparingType columnType = columnsDefinition.ColumnDefinitions[tableAlertCondition.ColumnIndex].ColumnType;
                            // String columns are read through FormattedValue, so a null Value
                            // fails only numeric and date columns here.
                            if (columnType != TableComparingType.String && tableItem.QuickTableRow.cells[tableAlertCondition.ColumnIndex].Value == null)
                            {
                                flag = false;
                                break;
                            }

                            // Defaults to String when the condition has no second column;
                            // GetConditionValue then uses the constant and ignores this type.
                            TableComparingType tableComparingType = TableComparingType.String;
                            if (tableAlertCondition.Column2Index != -1)
                            {
                                tableComparingType = columnsDefinition.ColumnDefinitions[tableAlertCondition.Column2Index].ColumnType;
                                // A numeric first column cannot be compared with a string or date
                                // second column, so that pairing fails the group before any cast
                                // is tried.
                                if ((columnType == TableComparingType.Double || columnType == TableComparingType.Int || columnType == TableComparingType.Long) && (tableComparingType == TableComparingType.String || tableComparingType == TableComparingType.DateTime))
                                {
                                    flag = false;
                                    break;
                                }
                            }

                            // A failing comparison sets flag false and breaks out of the switch,
                            // which leads to the group check after it. A passing one uses continue
                            // to move straight to the next condition. An operator and column type
                            // pair with no case here leaves flag unchanged, so such a condition
                            // does not fail the group.
                            switch (tableAlertCondition.type)
                            {
                                // Both sides are lower-cased, so text equality ignores letter
                                // case. A null cell equals a null right-hand value.
                                case TableConditionType.Equal when columnType == TableComparingType.String:
                                    {
                                        string text = tableItem.QuickTableRow.cells[tableAlertCondition.ColumnIndex].FormattedValue;
                                        if (text != null) text = text.ToLower();
                                        string text2 = (string)GetConditionValue(tableAlertCondition.ConditionObject, tableItem.QuickTableRow, columnType, tableComparingType, columnsDefinition, tableAlertCondition.Column2Index, tableAlertCondition.Offset2);
                                        if (text != text2) { flag = false; break; }
                                    }
                                    continue;
                                case TableConditionType.Equal when columnType == TableComparingType.Double:
                                    {
                                        // Unboxing requires the stored value to be exactly a
                                        // double. A boxed int or long in a Double column throws
                                        // InvalidCastException, which ends in the public Check
                                        // disabling the alert.
                                        double left = (double)tableItem.QuickTableRow.cells[tableAlertCondition.ColumnIndex].Value;
                                        var indicatorInfo = columnsDefinition.ColumnDefinitions[tableAlertCondition.ColumnIndex];
                                        // For indicator columns, a positive Offset replaces the
                                        // current cell with the value GetCellValue returns for
                                        // that column and Offset; an Offset of 0 keeps the cell's
                                        // own value.
                                        if (indicatorInfo.lsIndicatorColumn && tableAlertCondition.Offset > 0)
                                            left = (double)tableItem.QuickTableRow.GetCellValue(tableAlertCondition.ColumnIndex, tableAlertCondition.Offset).Item1;
                                        // NaN is treated as 0.0 on both sides, since
                                        // GetConditionValue does the same for the right side. A
                                        // NaN cell therefore equals a condition of 0 and fails
                                        // Equal against any other number.
                                        if (double.IsNaN(left)) left = 0.0;
                                        double right = (double)GetConditionValue(tableAlertCondition.ConditionObject, tableItem.QuickTableRow, columnType, tableComparingType, columnsDefinition, tableAlertCondition.Column2Index, tableAlertCondition.Offset2);
                                        if (left != right) { flag = false; break; }
                                    }
                                    continue;
                                case TableConditionType.Equal when columnType == TableComparingType.Int:
                                    {
                                        // Int columns get no NaN mapping and no Offset handling:
                                        // the raw cell is unboxed and compared exactly.
                                        int left = (int)tableItem.QuickTableRow.cells[tableAlertCondition.ColumnIndex].Value;
                                        int right = (int)GetConditionValue(tableAlertCondition.ConditionObject, tableItem.QuickTableRow, columnType, tableComparingType, columnsDefinition, tableAlertCondition.Column2Index, tableAlertCondition.Offset2);
                                        if (left != right) { flag = false; break; }
                                    }
                                    continue;
                                case TableConditionType.Equal when columnType == TableComparingType.Long:
                                    {
                                        long left = (long)tableItem.QuickTableRow.cells[tableAlertCondition.ColumnIndex].Value;
                                        long right = (long)GetConditionValue(tableAlertCondition.ConditionObject, tableItem.QuickTableRow, columnType, tableComparingType, columnsDefinition, tableAlertCondition.Column2Index, tableAlertCondition.Offset2);
                                        if (left != right) { flag = false; break; }
                                    }
                                    continue;
                                case TableConditionType.Equal when columnType == TableComparingType.DateTime:
                                    {
                                        // Only the cell value goes through TrimSeconds; the right
                                        // side is used as GetConditionValue returns it.
                                        DateTime left = ((DateTime)tableItem.QuickTableRow.cells[tableAlertCondition.ColumnIndex].Value).TrimSeconds();
                                        DateTime right = (DateTime)GetConditionValue(tableAlertCondition.ConditionObject, tableItem.QuickTableRow, columnType, tableComparingType, columnsDefinition, tableAlertCondition.Column2Index, tableAlertCondition.Offset2);
                                        // Equality allows up to one second of difference either
                                        // way. Example: a trimmed left of 10:00:00 against
                                        // 10:00:00.8 differs by 0.8 s and passes; against 10:00:02
                                        // it differs by 2 s and fails.
                                        if (Math.Abs((left - right).TotalSeconds) > 1.0) { flag = false; break; }
                                    }
                                    continue;

                                case TableConditionType.NotEqual when columnType == TableComparingType.String:
                                    {
                                        string text3 = tableItem.QuickTableRow.cells[tableAlertCondition.ColumnIndex].FormattedValue;
                                        if (text3 != null) text3 = text3.ToLower();
                                        string text4 = (string)GetConditionValue(tableAlertCondition.ConditionObject, tableItem.QuickTableRow, columnType, tableComparingType, columnsDefinition, tableAlertCondition.Column2Index, tableAlertCondition.Offset2);
                                        // Passes when the lower-cased texts differ; two null
                                        // values count as equal and fail.
                                        if (text3 == text4) { flag = false; break; }
                                    }
                                    continue;
                                case TableConditionType.NotEqual when columnType == TableComparingType.Double:
                                    {
                                        double left = (double)tableItem.QuickTableRow.cells[tableAlertCondition.ColumnIndex].Value;
                                        var indicatorInfo = columnsDefinition.ColumnDefinitions[tableAlertCondition.ColumnIndex];
                                        if (indicatorInfo.lsIndicatorColumn && tableAlertCondition.Offset > 0)
                                            left = (double)tableItem.QuickTableRow.GetCellValue(tableAlertCondition.ColumnIndex, tableAlertCondition.Offset).Item1;
                                        if (double.IsNaN(left)) left = 0.0;
                                        double right = (double)GetConditionValue(tableAlertCondition.ConditionObject, tableItem.QuickTableRow, columnType, tableComparingType, columnsDefinition, tableAlertCondition.Column2Index, tableAlertCondition.Offset2);
                                        // NaN on the left has already become 0.0, so NotEqual
                                        // fails for a NaN cell compared with 0.
                                        if (left == right) { flag = false; break; }
                                    }
                                    continue;
                                case TableConditionType.NotEqual when columnType == TableComparingType.Int:
                                    {
                                        int left = (int)tableItem.QuickTableRow.cells[tableAlertCondition.ColumnIndex].Value;
                                        int right = (int)GetConditionValue(tableAlertCondition.ConditionObject, tableItem.QuickTableRow, columnType, tableComparingType, columnsDefinition, tableAlertCondition.Column2Index, tableAlertCondition.Offset2);
                                        if (left == right) { flag = false; break; }
                                    }
                                    continue;
                                case TableConditionType.NotEqual when columnType == TableComparingType.Long:
                                    {
                                        long left = (long)tableItem.QuickTableRow.cells[tableAlertCondition.ColumnIndex].Value;
                                        long right = (long)GetConditionValue(tableAlertCondition.ConditionObject, tableItem.QuickTableRow, columnType, tableComparingType, columnsDefinition, tableAlertCondition.Column2Index, tableAlertCondition.Offset2);
                                        if (left == right) { flag = false; break; }
                                    }
                                    continue;
                                case TableConditionType.NotEqual when columnType == TableComparingType.DateTime:
                                    {
                                        DateTime left = ((DateTime)tableItem.QuickTableRow.cells[tableAlertCondition.ColumnIndex].Value).TrimSeconds();
                                        DateTime right = (DateTime)GetConditionValue(tableAlertCondition.ConditionObject, tableItem.QuickTableRow, columnType, tableComparingType, columnsDefinition, tableAlertCondition.Column2Index, tableAlertCondition.Offset2);
                                        // Mirror of the Equal tolerance: values less than one
                                        // second apart count as equal and fail this condition.
                                        if (Math.Abs((left - right).TotalSeconds) < 1.0) { flag = false; break; }
                                    }
                                    continue;

                                // The ordered comparisons below are written as their failing test:
                                // GreaterAndEqual fails on left < right, Greater on left <= right,
                                // LessAndEqual on left > right, and Less on left >= right. They
                                // have no String cases, so a text column with one of these
                                // operators falls through without failing.
                                case TableConditionType.GreaterAndEqual when columnType == TableComparingType.Double:
                                    {
                                        double left = (double)tableItem.QuickTableRow.cells[tableAlertCondition.ColumnIndex].Value;
                                        var indicatorInfo = columnsDefinition.ColumnDefinitions[tableAlertCondition.ColumnIndex];
                                        if (indicatorInfo.lsIndicatorColumn && tableAlertCondition.Offset > 0)
                                            left = (double)tableItem.QuickTableRow.GetCellValue(tableAlertCondition.ColumnIndex, tableAlertCondition.Offset).Item1;
                                        if (double.IsNaN(left)) left = 0.0;
                                        double right = (double)GetConditionValue(tableAlertCondition.ConditionObject, tableItem.QuickTableRow, columnType, tableComparingType, columnsDefinition, tableAlertCondition.Column2Index, tableAlertCondition.Offset2);
                                        if (left < right) { flag = false; break; }
                                    }
                                    continue;
                                case TableConditionType.GreaterAndEqual when columnType == TableComparingType.Int:
                                    {
                                        int left = (int)tableItem.QuickTableRow.cells[tableAlertCondition.ColumnIndex].Value;
                                        int right = (int)GetConditionValue(tableAlertCondition.ConditionObject, tableItem.QuickTableRow, columnType, tableComparingType, columnsDefinition, tableAlertCondition.Column2Index, tableAlertCondition.Offset2);
                                        if (left < right) { flag = false; break; }
                                    }
                                    continue;
                                case TableConditionType.GreaterAndEqual when columnType == TableComparingType.Long:
                                    {
                                        long left = (long)tableItem.QuickTableRow.cells[tableAlertCondition.ColumnIndex].Value;
                                        long right = (long)GetConditionValue(tableAlertCondition.ConditionObject, tableItem.QuickTableRow, columnType, tableComparingType, columnsDefinition, tableAlertCondition.Column2Index, tableAlertCondition.Offset2);
                                        if (left < right) { flag = false; break; }
                                    }
                                    continue;
                                case TableConditionType.GreaterAndEqual when columnType == TableComparingType.DateTime:
                                    {
                                        DateTime left = ((DateTime)tableItem.QuickTableRow.cells[tableAlertCondition.ColumnIndex].Value).TrimSeconds();
                                        DateTime right = (DateTime)GetConditionValue(tableAlertCondition.ConditionObject, tableItem.QuickTableRow, columnType, tableComparingType, columnsDefinition, tableAlertCondition.Column2Index, tableAlertCondition.Offset2);
                                        // Dates are compared after trimming only the left side,
                                        // with no one-second tolerance, unlike Equal and NotEqual.
                                        if (left < right) { flag = false; break; }
                                    }
                                    continue;

                                case TableConditionType.Greater when columnType == TableComparingType.Double:
                                    {
                                        double left = (double)tableItem.QuickTableRow.cells[tableAlertCondition.ColumnIndex].Value;
                                        var indicatorInfo = columnsDefinition.ColumnDefinitions[tableAlertCondition.ColumnIndex];
                                        if (indicatorInfo.lsIndicatorColumn && tableAlertCondition.Offset > 0)
                                            left = (double)tableItem.QuickTableRow.GetCellValue(tableAlertCondition.ColumnIndex, tableAlertCondition.Offset).Item1;
                                        if (double.IsNaN(left)) left = 0.0;
                                        double right = (double)GetConditionValue(tableAlertCondition.ConditionObject, tableItem.QuickTableRow, columnType, tableComparingType, columnsDefinition, tableAlertCondition.Column2Index, tableAlertCondition.Offset2);
                                        // Example: cell 100.5 with condition 100 passes, since
                                        // 100.5 <= 100 is false. Cell 100 fails, because strict
                                        // Greater needs a value above the level.
                                        if (left <= right) { flag = false; break; }
                                    }
                                    continue;
                                case TableConditionType.Greater when columnType == TableComparingType.Int:
                                    {
                                        int left = (int)tableItem.QuickTableRow.cells[tableAlertCondition.ColumnIndex].Value;
                                        int right = (int)GetConditionValue(tableAlertCondition.ConditionObject, tableItem.QuickTableRow, columnType, tableComparingType, columnsDefinition, tableAlertCondition.Column2Index, tableAlertCondition.Offset2);
                                        if (left <= right) { flag = false; break; }
                                    }
                                    continue;
                                case TableConditionType.Greater when columnType == TableComparingType.Long:
                                    {
                                        long left = (long)tableItem.QuickTableRow.cells[tableAlertCondition.ColumnIndex].Value;
                                        long right = (long)GetConditionValue(tableAlertCondition.ConditionObject, tableItem.QuickTableRow, columnType, tableComparingType, columnsDefinition, tableAlertCondition.Column2Index, tableAlertCondition.Offset2);
                                        if (left <= right) { flag = false; break; }
                                    }
                                    continue;
                                case TableConditionType.Greater when columnType == TableComparingType.DateTime:
                                    {
                                        DateTime left = ((DateTime)tableItem.QuickTableRow.cells[tableAlertCondition.ColumnIndex].Value).TrimSeconds();
                                        DateTime right = (DateTime)GetConditionValue(tableAlertCondition.ConditionObject, tableItem.QuickTableRow, columnType, tableComparingType, columnsDefinition, tableAlertCondition.Column2Index, tableAlertCondition.Offset2);
                                        if (left <= right) { flag = false; break; }
                                    }
                                    continue;

                                case TableConditionType.LessAndEqual when columnType == TableComparingType.Double:
                                    {
                                        double left = (double)tableItem.QuickTableRow.cells[tableAlertCondition.ColumnIndex].Value;
                                        var indicatorInfo = columnsDefinition.ColumnDefinitions[tableAlertCondition.ColumnIndex];
                                        if (indicatorInfo.lsIndicatorColumn && tableAlertCondition.Offset > 0)
                                            left = (double)tableItem.QuickTableRow.GetCellValue(tableAlertCondition.ColumnIndex, tableAlertCondition.Offset).Item1;
                                        if (double.IsNaN(left)) left = 0.0;
                                        double right = (double)GetConditionValue(tableAlertCondition.ConditionObject, tableItem.QuickTableRow, columnType, tableComparingType, columnsDefinition, tableAlertCondition.Column2Index, tableAlertCondition.Offset2);
                                        if (left > right) { flag = false; break; }
                                    }
                                    continue;
                                case TableConditionType.LessAndEqual when columnType == TableComparingType.Int:
                                    {
                                        int left = (int)tableItem.QuickTableRow.cells[tableAlertCondition.ColumnIndex].Value;
                                        int right = (int)GetConditionValue(tableAlertCondition.ConditionObject, tableItem.QuickTableRow, columnType, tableComparingType, columnsDefinition, tableAlertCondition.Column2Index, tableAlertCondition.Offset2);
                                        if (left > right) { flag = false; break; }
                                    }
                                    continue;
                                case TableConditionType.LessAndEqual when columnType == TableComparingType.Long:
                                    {
                                        long left = (long)tableItem.QuickTableRow.cells[tableAlertCondition.ColumnIndex].Value;
                                        long right = (long)GetConditionValue(tableAlertCondition.ConditionObject, tableItem.QuickTableRow, columnType, tableComparingType, columnsDefinition, tableAlertCondition.Column2Index, tableAlertCondition.Offset2);
                                        if (left > right) { flag = false; break; }
                                    }
                                    continue;
                                case TableConditionType.LessAndEqual when columnType == TableComparingType.DateTime:
                                    {
                                        DateTime left = ((DateTime)tableItem.QuickTableRow.cells[tableAlertCondition.ColumnIndex].Value).TrimSeconds();
                                        DateTime right = (DateTime)GetConditionValue(tableAlertCondition.ConditionObject, tableItem.QuickTableRow, columnType, tableComparingType, columnsDefinition, tableAlertCondition.Column2Index, tableAlertCondition.Offset2);
                                        if (left > right) { flag = false; break; }
                                    }
                                    continue;

                                // Example: a NaN cell becomes 0.0, so Less than 5 passes and Less
                                // than -1 fails.
                                case TableConditionType.Less when columnType == TableComparingType.Double:
                                    {
                                        double left = (double)tableItem.QuickTableRow.cells[tableAlertCondition.ColumnIndex].Value;
                                        var indicatorInfo = columnsDefinition.ColumnDefinitions[tableAlertCondition.ColumnIndex];
                                        if (indicatorInfo.lsIndicatorColumn && tableAlertCondition.Offset > 0)
                                            left = (double)tableItem.QuickTableRow.GetCellValue(tableAlertCondition.ColumnIndex, tableAlertCondition.Offset).Item1;
                                        if (double.IsNaN(left)) left = 0.0;
                                        double right = (double)GetConditionValue(tableAlertCondition.ConditionObject, tableItem.QuickTableRow, columnType, tableComparingType, columnsDefinition, tableAlertCondition.Column2Index, tableAlertCondition.Offset2);
                                        if (left >= right) { flag = false; break; }
                                    }
                                    continue;
                                case TableConditionType.Less when columnType == TableComparingType.Int:
                                    {
                                        int left = (int)tableItem.QuickTableRow.cells[tableAlertCondition.ColumnIndex].Value;
                                        int right = (int)GetConditionValue(tableAlertCondition.ConditionObject, tableItem.QuickTableRow, columnType, tableComparingType, columnsDefinition, tableAlertCondition.Column2Index, tableAlertCondition.Offset2);
                                        if (left >= right) { flag = false; break; }
                                    }
                                    continue;
                                case TableConditionType.Less when columnType == TableComparingType.Long:
                                    {
                                        long left = (long)tableItem.QuickTableRow.cells[tableAlertCondition.ColumnIndex].Value;
                                        long right = (long)GetConditionValue(tableAlertCondition.ConditionObject, tableItem.QuickTableRow, columnType, tableComparingType, columnsDefinition, tableAlertCondition.Column2Index, tableAlertCondition.Offset2);
                                        if (left >= right) { flag = false; break; }
                                    }
                                    continue;
                                case TableConditionType.Less when columnType == TableComparingType.DateTime:
                                    {
                                        DateTime left = ((DateTime)tableItem.QuickTableRow.cells[tableAlertCondition.ColumnIndex].Value).TrimSeconds();
                                        DateTime right = (DateTime)GetConditionValue(tableAlertCondition.ConditionObject, tableItem.QuickTableRow, columnType, tableComparingType, columnsDefinition, tableAlertCondition.Column2Index, tableAlertCondition.Offset2);
                                        if (left >= right) { flag = false; break; }
                                    }
                                    continue;
                                // Crossing conditions compare the current value with the value the
                                // same condition saw for this row on the previous evaluation,
                                // stored in knownAlertValues under ItemId and condition ID. Only
                                // Double, Int and Long columns have branches; other types reach
                                // the break after the inner switch with flag untouched.
                                case TableConditionType.AscendThroughValue:
                                case TableConditionType.DescendThroughValue:
                                case TableConditionType.PassingThroughValue:
                                    {
                                        double left;
                                        double right;
                                        double num3;
                                        switch (columnType)
                                        {
                                            case TableComparingType.Double:
                                                left = (double)tableItem.QuickTableRow.cells[tableAlertCondition.ColumnIndex].Value;
                                                if (columnsDefinition.ColumnDefinitions[tableAlertCondition.ColumnIndex].lsIndicatorColumn && tableAlertCondition.Offset > 0)
                                                    left = (double)tableItem.QuickTableRow.GetCellValue(tableAlertCondition.ColumnIndex, tableAlertCondition.Offset).Item1;
                                                // A NaN reading fails the condition without touching
                                                // the stored history, so the next valid reading is
                                                // compared with the last valid one. continue skips
                                                // the group check, so later conditions in the group
                                                // are still evaluated and record their values even
                                                // though the group has already failed.
                                                if (double.IsNaN(left)) { flag = false; continue; }
                                                right = (double)GetConditionValue(tableAlertCondition.ConditionObject, tableItem.QuickTableRow, columnType, tableComparingType, columnsDefinition, tableAlertCondition.Column2Index, tableAlertCondition.Offset2);
                                                // NaN here means no previous value. A stored value
                                                // of any type other than double also counts as none.
                                                num3 = double.NaN;
                                                if (knownAlertValues.TryGetValue(tableItem.ItemId, out var known) && known.TryGetValue(tableAlertCondition.ID, out object value5) && value5 is double)
                                                {
                                                    double num4 = (double)value5;
                                                    num3 = num4;
                                                }
                                                // Creates the per-row dictionary on first use, so
                                                // the store below always finds the row key.
                                                if (!knownAlertValues.TryGetValue(tableItem.ItemId, out dictionary))
                                                {
                                                    knownAlertValues[tableItem.ItemId] = dictionary = new Dictionary<int, object>();
                                                }

                                                // The current value is saved before the decision, so
                                                // each evaluation becomes the previous value for the
                                                // next one whether or not it passes.
                                                knownAlertValues[tableItem.ItemId][tableAlertCondition.ID] = left;
                                                // The first evaluation for a row and condition has
                                                // nothing to compare with and fails, so a crossing
                                                // can be detected only from the second update on.
                                                if (double.IsNaN(num3)) { flag = false; continue; }
                                                {
                                                    // Ascend needs the value now strictly above the
                                                    // level and previously at or below it; descend needs
                                                    // it now strictly below and previously at or above.
                                                    // Example with level 100: 99 then 101 ascends, and
                                                    // 100 then 101 also ascends. 101 then 100 is
                                                    // neither, since 100 is not below 100.
                                                    var ascend = left > right && num3 <= right;
                                                    var descend = left < right && num3 >= right;
                                                    // Descend and Ascend each need their own direction,
                                                    // while PassingThroughValue accepts either. A
                                                    // failure breaks only the inner switch; the break
                                                    // after it and the group check then end the group.
                                                    if (tableAlertCondition.type == TableConditionType.DescendThroughValue && !descend) { flag = false; break; }
                                                    if (tableAlertCondition.type == TableConditionType.AscendThroughValue && !ascend) { flag = false; break; }
                                                    if (tableAlertCondition.type == TableConditionType.PassingThroughValue && ascend == false && descend == false) { flag = false; break; }
                                                }
                                                // Success continues the condition loop directly,
                                                // skipping the break after the inner switch.
                                                continue;
                                            case TableComparingType.Int:
                                                {
                                                    // The Int and Long branches read the current cell
                                                    // only; they have no indicator Offset path and no
                                                    // NaN check.
                                                    int leftInt = (int)tableItem.QuickTableRow.cells[tableAlertCondition.ColumnIndex].Value;
                                                    int rightInt = (int)GetConditionValue(tableAlertCondition.ConditionObject, tableItem.QuickTableRow, columnType, tableComparingType, columnsDefinition, tableAlertCondition.Column2Index, tableAlertCondition.Offset2);
                                                    int val;
                                                    // numInt starts at int.MinValue and keeps it unless
                                                    // history exists for this row and condition. The
                                                    // check below treats that value as no history.
                                                    int numInt = int.MinValue;
                                                    {
                                                        // Only a boxed int counts: a value stored as long or
                                                        // double under this condition ID is ignored.
                                                        if (knownAlertValues.TryGetValue(tableItem.ItemId, out var osync) && osync.TryGetValue(tableAlertCondition.ID, out var oo) && oo is int val3) { val = val3; numInt = val; }
                                                    }
                                                    if (!knownAlertValues.TryGetValue(tableItem.ItemId, out dictionary))
                                                    {
                                                        knownAlertValues[tableItem.ItemId] = dictionary = new Dictionary<int, object>();
                                                    }

                                                    knownAlertValues[tableItem.ItemId][tableAlertCondition.ID] = leftInt;
                                                    // Without history the condition fails, but the
                                                    // current value is already stored for the next call.
                                                    if (numInt == int.MinValue) { flag = false; continue; }
                                                    {
                                                        var ascend = leftInt > rightInt && numInt <= rightInt;
                                                        var descend = leftInt < rightInt && numInt >= rightInt;
                                                        if (tableAlertCondition.type == TableConditionType.DescendThroughValue && !descend) { flag = false; break; }
                                                        if (tableAlertCondition.type == TableConditionType.AscendThroughValue && !ascend) { flag = false; break; }
                                                        if (tableAlertCondition.type == TableConditionType.PassingThroughValue && ascend == false && descend == false) { flag = false; break; }
                                                    }
                                                    continue;
                                                }
                                            case TableComparingType.Long:
                                                {
                                                    long leftLong = (long)tableItem.QuickTableRow.cells[tableAlertCondition.ColumnIndex].Value;
                                                    long rightLong = (long)GetConditionValue(tableAlertCondition.ConditionObject, tableItem.QuickTableRow, columnType, tableComparingType, columnsDefinition, tableAlertCondition.Column2Index, tableAlertCondition.Offset2);
                                                    long val;
                                                    // The long history starts at int.MinValue widened to
                                                    // long, and the check below compares against that
                                                    // same value.
                                                    long numLong = int.MinValue;
                                                    {
                                                        if (knownAlertValues.TryGetValue(tableItem.ItemId, out var osync) && osync.TryGetValue(tableAlertCondition.ID, out var oo) && oo is long val3) { val = val3; numLong = val; }
                                                    }
                                                    if (!knownAlertValues.TryGetValue(tableItem.ItemId, out dictionary))
                                                    {
                                                        knownAlertValues[tableItem.ItemId] = dictionary = new Dictionary<int, object>();
                                                    }

                                                    knownAlertValues[tableItem.ItemId][tableAlertCondition.ID] = leftLong;
                                                    if (numLong == int.MinValue) { flag = false; continue; }
                                                    {
                                                        var ascend = leftLong > rightLong && numLong <= rightLong;
                                                        var descend = leftLong < rightLong && numLong >= rightLong;
                                                        if (tableAlertCondition.type == TableConditionType.DescendThroughValue && !descend) { flag = false; break; }
                                                        if (tableAlertCondition.type == TableConditionType.AscendThroughValue && !ascend) { flag = false; break; }
                                                        if (tableAlertCondition.type == TableConditionType.PassingThroughValue && ascend == false && descend == false) { flag = false; break; }
                                                    }
                                                    continue;
                                                }
                                        }

                                        // Reached when the inner switch matched no column type or
                                        // when a crossing test failed. It leaves the outer switch
                                        // so the group check runs.
                                        break;
                                    }
                                // Non-string columns fail Contains outright; a string cell passes
                                // only when it holds the condition text.
                                case TableConditionType.Contains:
                                    {
                                        if (columnType == TableComparingType.String)
                                        {
                                            // Both the cell and the condition text are lower-cased,
                                            // so Contains is case-insensitive. A null or empty cell
                                            // fails Contains.
                                            string text5 = tableItem.QuickTableRow.cells[tableAlertCondition.ColumnIndex].FormattedValue;
                                            if (text5 != null) text5 = text5.ToLower();
                                            // Example: cell text Alpha Beta with condition text
                                            // BETA passes, because both are lower-cased before the
                                            // search.
                                            if (!string.IsNullOrEmpty(text5) && text5.Contains(tableAlertCondition.ConditionObject.value.ToLower()))
                                                continue;
                                        }
                                        flag = false;
                                        break;
                                    }
                                // The inverse of Contains for string columns: it passes when the
                                // cell is null or empty or lacks the condition text. Like
                                // Contains, it fails for every non-string column.
                                case TableConditionType.NotContains:
                                    {
                                        if (columnType == TableComparingType.String)
                                        {
                                            string text6 = tableItem.QuickTableRow.cells[tableAlertCondition.ColumnIndex].FormattedValue;
                                            if (text6 != null) text6 = text6.ToLower();
                                            if (!(!string.IsNullOrEmpty(text6) && text6.Contains(tableAlertCondition.ConditionObject.value.ToLower())))
                                                continue;
                                        }
                                        flag = false;
                                        break;
                                    }
                            }

                            // Stops scanning the group at the first failed condition; the continue
                            // statements in the cases bypass this check.
                            if (!flag) break;
                        }
                    }

                    // The first fully passing group wins, so later groups, and their crossing
                    // histories, are not evaluated on that call.
                    if (flag) return true;
                }

                // Reached when every group had at least one failing condition.
                return false;
            }
            catch (Exception ex)
            {
                // Errors are passed on to the public Check, whose handler disables the alert and
                // logs the exception.
                throw ex;
            }
        }

        /// <summary>
        /// Gets the condition value for a comparison, depending on types and optionally a secondary column.
        /// </summary>
        private static object GetConditionValue(ConditionObject obj, TableRow row, TableComparingType Type1, TableComparingType Type2, IColumnDefinitionProvider columnsDefinition, int column2, int offset2)
        {
            // Produces the right-hand value for a condition, boxed in the type that matches the
            // first column's type Type1, so the caller's unboxing cast fits. A column2 of -1
            // selects the constant from obj; otherwise the value comes from that other cell in the
            // same row, converted from Type2.
            switch (Type1)
            {
                case TableComparingType.Double:
                    double res;
                    if (column2 == -1)
                    {
                        // A constant right side uses the condition's doubleValue.
                        res = obj.doubleValue;
                    }
                    else if (columnsDefinition.ColumnDefinitions[column2].lsIndicatorColumn && offset2 > 0)
                    {
                        // An indicator second column with a positive Offset2 is read through
                        // GetCellValue before the Type2 checks, so this path takes priority over
                        // them.
                        res = (double)row.GetCellValue(column2, offset2).Item1;
                    }
                    else if (Type2 == TableComparingType.Double)
                    {
                        res = (double)row.cells[column2].Value;
                    }
                    else if (Type2 == TableComparingType.Int)
                    {
                        // The int is unboxed first and then widened to double; unboxing a boxed
                        // int straight to double would throw.
                        res = (int)row.cells[column2].Value;
                    }
                    else if (Type2 == TableComparingType.Long)
                    {
                        res = (long)row.cells[column2].Value;
                    }
                    else
                    {
                        // Any other second-column type yields 0; the caller has already rejected
                        // String and DateTime second columns for numeric first columns.
                        res = 0;
                    }

                    // Matches the caller's NaN handling of the left value, so NaN on either side
                    // compares as 0.0.
                    if (double.IsNaN(res))
                        res = 0.0;

                    return res;
                case TableComparingType.Int:
                    int res2;
                    if (column2 == -1)
                    {
                        res2 = obj.intValue;
                    }
                    else if (Type2 == TableComparingType.Double)
                    {
                        // A double second column is truncated toward zero: 3.7 becomes 3 and -3.7
                        // becomes -3, so Equal on an Int cell holding 3 then passes.
                        res2 = (int)(double)row.cells[column2].Value;
                    }
                    else if (Type2 == TableComparingType.Int)
                    {
                        res2 = (int)row.cells[column2].Value;
                    }
                    else if (Type2 == TableComparingType.Long)
                    {
                        // The long is unboxed and then narrowed to int by an explicit cast.
                        res2 = (int)(long)row.cells[column2].Value;
                    }
                    else
                    {
                        res2 = 0;
                    }
                    return res2;
                case TableComparingType.Long:
                    long res3;
                    if (column2 == -1)
                    {
                        // The constant comes from longValue. Int and Long first columns have no
                        // indicator Offset2 path.
                        res3 = obj.longValue;
                    }
                    else if (Type2 == TableComparingType.Double)
                    {
                        // Truncated like the Int case: 12.9 becomes 12.
                        res3 = (long)(double)row.cells[column2].Value;
                    }
                    else if (Type2 == TableComparingType.Int)
                    {
                        // The int is unboxed and widened to long.
                        res3 = (int)row.cells[column2].Value;
                    }
                    else if (Type2 == TableComparingType.Long)
                    {
                        res3 = (long)row.cells[column2].Value;
                    }
                    else
                    {
                        res3 = 0;
                    }
                    return res3;
                case TableComparingType.String:
                    string res5;
                    if (column2 == -1)
                    {
                        // Both the constant and the cell text are lower-cased below, matching the
                        // lower-cased left side in the Equal and NotEqual cases.
                        res5 = obj.value;
                    }
                    else
                    {
                        // Uses the display text of the second cell, not its Value, whatever that
                        // column's type.
                        res5 = row.cells[column2].FormattedValue;
                    }
                    if (res5 != null)
                        res5 = res5.ToLower();

                    return res5;
                case TableComparingType.DateTime:
                    DateTime res4;
                    if (column2 == -1)
                    {
                        // The constant date is returned as it is; only the caller's left side goes
                        // through TrimSeconds.
                        res4 = obj.dateTimeValue;
                    }
                    else if (Type2 == TableComparingType.DateTime)
                    {
                        res4 = (DateTime)row.cells[column2].Value;
                    }
                    else
                    {
                        // A non-date second column gives DateTime.MinValue, so comparisons run
                        // against the earliest possible date.
                        res4 = DateTime.MinValue;
                    }
                    return res4;
                default:
                    // The static Check calls this only for the five types handled above, so this
                    // branch is not reached from it.
                    return null;
            }
        }

        /// <summary>
        /// Creates a new instance of this alert type.
        /// </summary>
        /// <returns>A new TableAlert instance.</returns>
        protected override AlertBase CreateInstance()
        {
            return new TableAlert();
        }

        /// <summary>
        /// Creates a new instance of a condition suitable for table alerts.
        /// </summary>
        /// <returns>A new TableAlertCondition instance.</returns>
        public override ConditionBase CreateConditionInstance()
        {
            return new TableAlertCondition();
        }

        /// <summary>
        /// Creates a new action instance for the specified action code and alert.
        /// </summary>
        /// <param name="code">The custom action type.</param>
        /// <param name="alert">The owning alert.</param>
        /// <returns>The created custom action instance.</returns>
        public override CustomAction CreateActionInstance(CustomActionType code, AlertBase alert)
        {
            return CustomAction.Create(code, alert);
        }

        /// <summary>
        /// Clones this alert, including system conditions.
        /// </summary>
        /// <returns>A clone of this TableAlert.</returns>
        public override object Clone()
        {
            // base.Clone supplies the AlertBase part. SystemConditions is then assigned by
            // reference, so the clone and the source share one list, and edits to that list show
            // in both.
            TableAlert tableAlert = (TableAlert)base.Clone();
            tableAlert.SystemConditions = this.SystemConditions;
            return tableAlert;
        }

        /// <summary>
        /// Last match outcome per ItemId: true after actions were queued, false after AntiRun. It
        /// drives the once-per-change behaviour of the public Check, and a missing key is treated
        /// as no earlier outcome.
        /// </summary>
        private ConcurrentDictionary<string, bool> triggerStates = new ConcurrentDictionary<string, bool>();
        /// <summary>
        /// Crossing history: maps each ItemId to a map from condition ID to the value seen on the
        /// last evaluation, filled by the static Check.
        /// </summary>
        private Dictionary<string, Dictionary<int, object>> previousValues = new Dictionary<string, Dictionary<int, object>>();

        public override void ClearCache()
        {
            // Dropping both caches makes every row behave as new: actions fire again for rows that
            // still match, and crossing conditions need a fresh first reading.
            this.triggerStates?.Clear();
            this.previousValues.Clear();
            base.ClearCache();
        }

        /// <summary>
        /// Forgets one row, so its next matching check queues actions again and its crossing
        /// conditions restart without history.
        /// </summary>
        public void ClearCache(string id)
        {
            this.triggerStates.TryRemove(id, out _);
            if (this.previousValues.ContainsKey(id)) this.previousValues.Remove(id);
        }

        public void AddAction(TableCustomAction action)
        {
            // Context links the action back to this alert before it joins the list that Check
            // walks.
            action.Context = this;
            this.actions.Add(action);
        }

        /// <summary>
        /// Collects the constant text of each user condition on the given column, in group order
        /// with duplicates kept. SystemConditions are not searched, and second-column references
        /// are ignored because only ColumnIndex is matched.
        /// </summary>
        public List<string> GetUsedInConditionsValues(int colIndex)
        {
            List<string> list = new List<string>();

            for (int i = 0; i < this.ConditionGroups.Count; i++)
            {
                for (int j = 0; j < this.ConditionGroups[i].Conditions.Count; j++)
                {
                    // Every condition is cast to TableAlertCondition, so any other condition type
                    // throws here.
                    if (((TableAlertCondition)this.ConditionGroups[i].Conditions[j]).ColumnIndex == colIndex)
                    {
                        // Adds the raw value string, possibly null, not the lower-cased form used
                        // during evaluation.
                        list.Add(this.ConditionGroups[i].Conditions[j].ConditionObject.value);
                    }
                }
            }

            return list;
        }
    }
}
