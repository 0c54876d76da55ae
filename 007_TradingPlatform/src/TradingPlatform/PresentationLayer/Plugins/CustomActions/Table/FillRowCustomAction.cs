/*
 * Colors a table row, or chosen columns of it, on Execute and clears those colors on AntiRun. Both
 * methods take one of two paths. When the item has a QuickTableRow, they write row or cell colors
 * on it directly. Otherwise they store per-column colors in the item's CellsColor and
 * CellsForeColor collections. Column positions come from ColumnIndex and shift by one when the
 * first column definition is hidden. The Settings property carries the column list, both colors
 * and the whole-row flag, so the action can be saved and restored.
 */
namespace TradingPlatform.PresentationLayer.Plugins.CustomActions.Table
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Drawing;
    using System.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions;
    using TradingPlatform.PresentationLayer.Plugins.CustomActions;
    using TradingPlatform.PresentationLayer.Renderers.Table;

    /// <summary>
    /// CustomAction for highlighting VisualBacktester <see cref="TableItem"/>.
    /// </summary>
    public class FillRowCustomAction : TableCustomAction
    {
        /// <summary>
        /// When true, the whole row is colored whatever ColumnIndex holds; the one-argument
        /// constructor sets it to true.
        /// </summary>
        private bool fillAllColumns;
        private Color stringColor = Color.Yellow;
        private Color stringForeColor = Color.Black;

        /// <summary>
        /// List indexes of columns that should be colored
        /// </summary>
        [Browsable(false)]
        public List<int> ColumnIndex { get; set; } = new();

        /// <inheritdoc cref="CustomAction(CustomAction)" path="/param"/>
        public FillRowCustomAction(ICustomActionContext context)
            : base(context) => this.fillAllColumns = true;

        /// <param name="context"><inheritdoc cref="CustomAction(CustomAction)" path="/param"/></param>
        public FillRowCustomAction(ICustomActionContext context, bool fillAllColumns)
            : base(context) => this.fillAllColumns = fillAllColumns;

        /// <summary>
        /// Handling method 
        /// </summary>
        /// <param name="item">Current item</param>
        /// <param name="color">BackColor</param>
        /// <param name="columnIndex">Column index</param>
        public delegate void FillHandler(TableItem item, Color color, int columnIndex);

        public Color BackColor { get => stringColor; set => stringColor = value; }

        public Color ForeColor { get => stringForeColor; set => stringForeColor = value; }

        /// <inheritdoc cref="CustomAction.Type"/>
        public override CustomActionType Type
        {
            get
            {
                // Reports the kind of coloring this instance performs, so it follows any change to
                // the whole-row flag made through Settings.
                if (fillAllColumns)
                    return CustomActionType.ColoringRow;

                return CustomActionType.ColoringCell;
            }
        }

        /// <inheritdoc cref="CustomAction.Execute"/>
        public override void Execute(object obj)
        {
            // Inputs that are not a TableItem are ignored by this method and by AntiRun.
            if (obj is TableItem tableItem)
            {
                if (tableItem.QuickTableRow != null)
                {
                    // Whole-row coloring also applies when the list holds as many entries as the
                    // row has cells; for example, three indexes on a three-cell row set the row
                    // colors instead of three cell colors.
                    if (fillAllColumns || ColumnIndex.Count == tableItem.QuickTableRow.cells.Count)
                    {
                        tableItem.QuickTableRow.BackColor = BackColor;
                        tableItem.QuickTableRow.ForeColor = ForeColor;
                    }
                    else
                    {
                        // Cell colors go to BackColorRecover and ForeColorRecover of each cell,
                        // not to the row, and indexes at or past the cell count are skipped.
                        for (int i = 0; i < ColumnIndex.Count; i++)
                        {
                            int index = ColumnIndex[i];
                            // A hidden first column shifts every requested index by one, so
                            // ColumnIndex [0, 2] targets cells 1 and 3.
                            if (tableItem.ColumnsDefinition[0].Hidden)
                                index++;

                            if (index < tableItem.QuickTableRow.cells.Count)
                            {
                                tableItem.QuickTableRow.cells[index].BackColorRecover = BackColor;
                                tableItem.QuickTableRow.cells[index].ForeColorRecover = ForeColor;
                            }
                        }
                    }

                    // Returning here keeps the row-based path from also writing the CellsColor
                    // collections below.
                    return;
                }

                // Without a QuickTableRow the colors are stored on the item per column, with the
                // same hidden-column shift and a bound check against CellsColor.Count.
                for (int i = 0; i < ColumnIndex.Count; i++)
                {
                    int index = ColumnIndex[i];
                    if (tableItem.ColumnsDefinition[0].Hidden)
                        index++;

                    if (index < tableItem.CellsColor.Count)
                    {
                        tableItem.CellsColor[index] = BackColor;
                        tableItem.CellsForeColor[index] = ForeColor;
                    }
                }
            }
        }

        /// <inheritdoc cref="TableCustomAction.AntiRun"/>
        public override void AntiRun(object obj)
        {
            if (obj is TableItem tableItem)
            {
                if (tableItem.QuickTableRow != null)
                {
                    // The same test as in Execute chooses between resetting the whole row, by
                    // passing null, and resetting only the listed columns; ColumnIndex is passed
                    // as is, without the hidden-column shift.
                    if (fillAllColumns || ColumnIndex.Count == tableItem.QuickTableRow.cells.Count)
                        tableItem.ResetColors(null);
                    else
                        tableItem.ResetColors(ColumnIndex);

                    return;
                }

                // Removes the entry for each shifted index from both collections, with the same
                // bound check as in Execute.
                for (int i = 0; i < ColumnIndex.Count; i++)
                {
                    int index = ColumnIndex[i];
                    if (tableItem.ColumnsDefinition[0].Hidden)
                        index++;

                    if (index < tableItem.CellsColor.Count)
                    {
                        tableItem.CellsColor.Remove(index);
                        tableItem.CellsForeColor.Remove(index);
                    }
                }
            }
        }

        /// <inheritdoc cref="CustomAction(CustomAction)" />
        private FillRowCustomAction(FillRowCustomAction origin)
            : base(origin)
        {
            fillAllColumns = origin.fillAllColumns;
            BackColor = origin.BackColor;
            ForeColor = origin.ForeColor;
            // ToList gives the clone its own list, so editing one instance's columns leaves the
            // other unchanged.
            ColumnIndex = origin.ColumnIndex.ToList();
        }
        
        /// <inheritdoc cref="object.Clone"/>
        public override object Clone() => new FillRowCustomAction(this);

        /// <inheritdoc cref="CustomAction.Settings"/>
        #pragma warning disable CS0618 // Suppressing obsoletion warnings that appear due to the overriding of an inherited property that was marked as obsoleted.
        [Browsable(false)]
        public override IList<SettingItem> Settings
        {
            get
            {
                // Appends this action's four items to the base list: the column list as text, both
                // colors as ARGB integers and the whole-row flag.
                IList<SettingItem> settings = base.Settings;

                settings.Add(new SettingItemString(Strings.Column, ColumnIndexToString(ColumnIndex)));
                settings.Add(new SettingItemInteger(Strings.Color, BackColor.ToArgb()));
                settings.Add(new SettingItemInteger(Strings.Text_color, ForeColor.ToArgb()));
                settings.Add(new SettingItemBoolean(Strings.Color_row, fillAllColumns));
                return settings;
            }

            set
            {
                base.Settings = value;

                var settings = new SettingsHolder(value);
                // Column and Color are read without a presence check, while Text_color and
                // Color_row below are optional and keep their current values when absent.
                ColumnIndex = ParseColumnIndex(settings[Strings.Column].Value.ToString());

                int temp = (int)settings[Strings.Color].Value;
                // A stored 0 becomes Color.Empty rather than transparent black, which fits
                // Color.Empty.ToArgb() also giving 0.
                BackColor = temp == 0 ? Color.Empty : Color.FromArgb(temp);

                if (settings.TryGetValue(Strings.Text_color, out SettingItem sItem))
                {
                    temp = (int)sItem.Value;
                    ForeColor = temp == 0 ? Color.Empty : Color.FromArgb(temp);
                }

                if (settings.TryGetValue(Strings.Color_row, out sItem))
                    fillAllColumns = (bool)sItem.Value;
            }
        }
        #pragma warning restore CS0618 // Suppressing obsoletion warnings that appear due to the overriding of an inherited property that was marked as obsoleted.

        public static IList<SettingItem> ColoringCellDefaultSettings
        {
            get
            {
                // Defaults for per-cell coloring: an empty column list, which parses to no
                // columns, and the whole-row flag off.
                IList<SettingItem> settings = CustomAction.DefaultSettings;
                settings.Add(new SettingItemInteger(Strings.AtomicName, 4));
                settings.Add(new SettingItemString(Strings.Column, string.Empty));
                settings.Add(new SettingItemInteger(Strings.Color, Color.FromArgb(33, 150, 243).ToArgb()));
                settings.Add(new SettingItemInteger(Strings.Text_color, Color.FromArgb(255, 241, 118).ToArgb()));
                settings.Add(new SettingItemBoolean(Strings.Color_row, false));

                return settings;
            }
        }

        public static IList<SettingItem> ColoringRowDefaultSettings
        {
            get
            {
                // Same defaults as for cell coloring, except for the AtomicName value and the
                // whole-row flag, which is on.
                IList<SettingItem> settings = CustomAction.DefaultSettings;
                settings.Add(new SettingItemInteger(Strings.AtomicName, 9));
                settings.Add(new SettingItemString(Strings.Column, string.Empty));
                settings.Add(new SettingItemInteger(Strings.Color, Color.FromArgb(33, 150, 243).ToArgb()));
                settings.Add(new SettingItemInteger(Strings.Text_color, Color.FromArgb(255, 241, 118).ToArgb()));
                settings.Add(new SettingItemBoolean(Strings.Color_row, true));
                return settings;
            }
        }

        private static string ColumnIndexToString(List<int> columnIndex)
        {
            // Appends each index followed by Strings.column_list, then trims trailing commas; an
            // empty list gives an empty string.
            string str = string.Empty;
            for (int i = 0; i < columnIndex.Count; i++)
            {
                str += columnIndex[i].ToString() + Strings.column_list;
            }

            str = str.TrimEnd(',');
            return str;
        }

        private static List<int> ParseColumnIndex(string columnIndex)
        {
            List<int> list = new();
            // Splits on commas and drops empty pieces, so "1,,3" gives two pieces.
            string[] textIndex = columnIndex.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries);

            int index = 0;

            for (int i = 0; i < textIndex.Length; i++)
            {
                // Pieces that do not parse as integers are skipped rather than failing, so "1,x,3"
                // yields [1, 3].
                if (int.TryParse(textIndex[i], out index))
                    list.Add(index);
            }

            return list;
        }
    }
}
