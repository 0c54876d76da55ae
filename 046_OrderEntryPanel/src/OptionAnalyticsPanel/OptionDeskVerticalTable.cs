/*
 * Shows an option chain as one table: call columns sit left of a central strike column and put
 * columns sit to its right, and each row is an OptionDeskVerticalTableItem refreshed on every
 * async tick with the panel's pricing model, IV price type and interest rate. Column indices are
 * fixed constants, and each call column and its put counterpart sum to 62, twice the strike index.
 * RestoreTable sets the put side's display order from DisplayMode, and column swaps, width changes
 * and header-menu clicks are repeated on a mirrored column found by index arithmetic. A context
 * menu built in Initialize turns the selected rows into tab-separated RTD formula text, which is
 * passed to RTDFormulaCreated; Initialize must run first because it sets up the columns, the RTD
 * column lists and that menu.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Table;
using System.Drawing;

namespace OptionAnalyticsPanel
{
    /// <summary>
    /// This class displays option desk instrument list as table in vertical/symmetric way.
    /// </summary>
    public class OptionDeskVerticalTable : Table, ICustomizable
    {
        /// <summary>
        /// Public column indices shared with other code. Each call index and its put counterpart
        /// sum to 62: paper 8 and 54, volume 15 and 47, open interest 27 and 35. Strike 31 sits
        /// exactly between them, so index 62 - x is the put column for call column x.
        /// </summary>
        public const int CALL_PAPER_COLUMN = 8;
        public const int CALL_VOLUME_COLUMN = 10 + 5;
        public const int CALL_OI_COLUMN = CALL_VOLUME_COLUMN + 12;
        public const int STRIKE_PRICE_COLUMN = 10 + 5 + 16;
        public const int PUT_OI_COLUMN = STRIKE_PRICE_COLUMN + 4;
        public const int PUT_VOLUME_COLUMN = PUT_OI_COLUMN + 12;
        public const int PUT_PAPER_COLUMN = PUT_VOLUME_COLUMN + 7;
        public const int GROUP_COLUMN = 10 + 53;

        /// <summary>
        /// Call quote columns at indices 1 to 4. Their put counterparts below are 61 to 58, again
        /// summing to 62 per pair (bid 1 and 61, ask size 4 and 58). All eight form the set that
        /// MirrorExcept keeps out of mirroring.
        /// </summary>
        const int CALL_BID_COLUMN = 1;
        const int CALL_BID_SIZE_COLUMN = 2;
        const int CALL_ASK_COLUMN = 3;
        const int CALL_ASK_SIZE_COLUMN = 4;

        const int PUT_BID_COLUMN = 10 + 53 - 2;
        const int PUT_BID_SIZE_COLUMN = 10 + 53 - 3;
        const int PUT_ASK_COLUMN = 10 + 53 - 4;
        const int PUT_ASK_SIZE_COLUMN = 10 + 53 - 5;

        OptionDeskVerticalTableDisplayMode displayMode;
        /// <summary>
        /// The setter reorders the put side through RestoreTable only when the mode actually
        /// changes, so assigning the current mode again leaves any user column order in place.
        /// </summary>
        public OptionDeskVerticalTableDisplayMode DisplayMode
        {
            get { return displayMode; }
            set
            {
                if (displayMode != value)
                {
                    displayMode = value;
                    RestoreTable();
                }
            }
        }
        /// <summary>
        /// These three values are passed unchanged to every row's Tick on each OnTickAsync call.
        /// </summary>
        public TradingPlatform.BusinessLayer.Options.PriceModel PricingModel { get; set; }
        public TradingPlatform.BusinessLayer.Options.OptionPriceType IVCalculationPrice { get; set; }
        public double InterestRatePercent { get; set; }

        /// <summary>
        /// The brush is rebuilt by the InTheMoneyColor setter and used to fill the in-the-money
        /// half of a row in OptionDeskVertical_PaintRow. It stays null until a color is assigned,
        /// at the latest in OnThemeChanged.
        /// </summary>
        Brush InTheMoneyBrush;
        Color inTheMoneyColor;
        public Color InTheMoneyColor
        {
            get { return inTheMoneyColor; }
            set
            {
                inTheMoneyColor = value;
                InTheMoneyBrush = new SolidBrush(value);
            }
        }

        /// <summary>
        /// Fills the half of a row that is not in the money; it is rebuilt whenever OutOfMoneyColor
        /// is set.
        /// </summary>
        Brush OutOfMoneyBrush;
        Color outOfMoneyColor;
        public Color OutOfMoneyColor
        {
            get { return outOfMoneyColor; }
            set
            {
                outOfMoneyColor = value;
                OutOfMoneyBrush = new SolidBrush(value);
            }
        }

        /// <summary>
        /// Adds a Display mode selector to the base table settings, with one entry per
        /// OptionDeskVerticalTableDisplayMode value and the current mode selected. The value stored
        /// for each entry is the enum's integer, which the setter casts back.
        /// </summary>
        public override IList<SettingItem> Settings
        {
            get
            {
                IList<SettingItem> settings = base.Settings;
                List<SelectItem> displayModes = new List<SelectItem>();
                foreach (OptionDeskVerticalTableDisplayMode mode in Enum.GetValues(typeof(OptionDeskVerticalTableDisplayMode)))
                {
                    displayModes.Add(new SelectItem(mode.GetDescription(), (int)mode) { Text = loc._(mode.GetDescription()) });
                }
                settings.Add(new SettingItemSelectorLocalized(nameof(DisplayMode), displayModes.GetItemByValue((int)DisplayMode), displayModes) { Text = loc._("Display mode") });
                return settings;
            }
            // A null list is ignored. Base settings are applied first, then the mode goes through
            // the DisplayMode property, so the put columns are reordered only if the mode differs
            // from the current one.
            set
            {
                if (value == null)
                    return;

                base.Settings = value;
                SettingsHolder settingsHolder = new SettingsHolder(value);

                if (settingsHolder.TryGetValue(nameof(DisplayMode), out SettingItem setting))
                    DisplayMode = (OptionDeskVerticalTableDisplayMode)((SelectItem)setting.Value).Value;
            }
        }

        /// <summary>
        /// Column indices offered in the Copy RTD formula submenus, filled in Initialize. The
        /// strike column 31 appears in both arrays, so it can be copied from either side.
        /// </summary>
        int[] CallColumnsAllowedForRTD;
        int[] PutColumnsAllowedForRTD;
        /// <summary>
        /// Receives the text built by CopyRTDFormula, including an empty string when an error
        /// occurs before anything was appended. It is not invoked when no rows are selected.
        /// </summary>
        public System.Action<string> RTDFormulaCreated;

        public OptionDeskVerticalTable(INativeWindow window) : base(window)
        {
        }

        /// <summary>
        /// Set-up order matters: base.Initialize runs before any columns[...] access below, the RTD
        /// arrays are filled before the menu loops read them, and RestoreTable runs last so the put
        /// side gets the order for the current DisplayMode.
        /// </summary>
        public void Initialize()
        {
            base.Initialize(new OptionDeskVerticalTableItem());
            AllowFilter = false;
            AllowGrouping = false;
            AllowSorting = false;
            // The table is kept ordered by strike ascending, while user filtering, grouping and
            // sorting are switched off.
            this.SortIndex = STRIKE_PRICE_COLUMN; //column called 'StrikePrice'
            this.Asc = true;

            this.GroupRowTextAlignment = NativeHorizontalAlignment.Center;

            this.ShowGrid = TableGridType.Horizontal | TableGridType.Vertical;
            // High/low colouring for the call quote, last and greek columns and their put
            // counterparts. Columns 20 and 21 and put columns 40 and 39 use sign colouring
            // instead.
            this.columns[CALL_BID_COLUMN].ColouringMode = ColouringModes.HighLowCells;
            this.columns[CALL_BID_SIZE_COLUMN].ColouringMode = ColouringModes.HighLowCells;
            this.columns[CALL_ASK_COLUMN].ColouringMode = ColouringModes.HighLowCells;
            this.columns[CALL_ASK_SIZE_COLUMN].ColouringMode = ColouringModes.HighLowCells;
            this.columns[5].ColouringMode = ColouringModes.HighLowCells;
            this.columns[6].ColouringMode = ColouringModes.HighLowCells;

            this.columns[9].ColouringMode = ColouringModes.HighLowCells;
            this.columns[10].ColouringMode = ColouringModes.HighLowCells;
            this.columns[11].ColouringMode = ColouringModes.HighLowCells;
            this.columns[12].ColouringMode = ColouringModes.HighLowCells;
            this.columns[13].ColouringMode = ColouringModes.HighLowCells;
            this.columns[14].ColouringMode = ColouringModes.HighLowCells;

            this.columns[17].ColouringMode = ColouringModes.HighLowCells;
            this.columns[18].ColouringMode = ColouringModes.HighLowCells;
            this.columns[19].ColouringMode = ColouringModes.HighLowCells;
            this.columns[20].ColouringMode = ColouringModes.SignCells;
            this.columns[21].ColouringMode = ColouringModes.SignCells;
            this.columns[22].ColouringMode = ColouringModes.HighLowCells;
            this.columns[23].ColouringMode = ColouringModes.HighLowCells;
            this.columns[24].ColouringMode = ColouringModes.HighLowCells;
            this.columns[PUT_ASK_COLUMN].ColouringMode = ColouringModes.HighLowCells;
            this.columns[PUT_ASK_SIZE_COLUMN].ColouringMode = ColouringModes.HighLowCells;
            this.columns[57].ColouringMode = ColouringModes.HighLowCells;
            this.columns[56].ColouringMode = ColouringModes.HighLowCells;
            this.columns[55].ColouringMode = ColouringModes.HighLowCells;
            this.columns[PUT_PAPER_COLUMN].ColouringMode = ColouringModes.HighLowCells;

            this.columns[51].ColouringMode = ColouringModes.HighLowCells;
            this.columns[50].ColouringMode = ColouringModes.HighLowCells;
            this.columns[49].ColouringMode = ColouringModes.HighLowCells;
            this.columns[48].ColouringMode = ColouringModes.HighLowCells;
            this.columns[46].ColouringMode = ColouringModes.HighLowCells;
            this.columns[43].ColouringMode = ColouringModes.HighLowCells;
            this.columns[42].ColouringMode = ColouringModes.HighLowCells;
            this.columns[41].ColouringMode = ColouringModes.HighLowCells;
            this.columns[40].ColouringMode = ColouringModes.SignCells;
            this.columns[39].ColouringMode = ColouringModes.SignCells;
            this.columns[38].ColouringMode = ColouringModes.HighLowCells;
            this.columns[37].ColouringMode = ColouringModes.HighLowCells;
            this.columns[36].ColouringMode = ColouringModes.HighLowCells;

            // Put entries are written as 63 minus offsets, so 10 + 53 - 15 is column 48 and 10 +
            // 53 - 10 is column 53. These are the put counterparts of greek columns 14 to 10 and
            // IV column 9.
            CallColumnsAllowedForRTD = new int[] { 10, 11, 12, 13, 14, CALL_BID_COLUMN, CALL_BID_SIZE_COLUMN,
                CALL_ASK_COLUMN, CALL_ASK_SIZE_COLUMN, 5, 6, 9, CALL_VOLUME_COLUMN, 20, 22, 23, 24, 25, CALL_OI_COLUMN, STRIKE_PRICE_COLUMN };

            PutColumnsAllowedForRTD = new int[]{ 10 + 53 - 15, 10 + 53 - 14, 10 + 53 - 13, 10 + 53 - 12, 10 + 53 - 11, 10 + 53 - 10, PUT_ASK_COLUMN, PUT_ASK_SIZE_COLUMN,
                PUT_BID_COLUMN, PUT_BID_SIZE_COLUMN, 57, 56, PUT_VOLUME_COLUMN, 42, 40, 39, 38, 37, PUT_OI_COLUMN, STRIKE_PRICE_COLUMN };

            // The strike column gets the theme accent background, centred text and a fixed width
            // of 100. OnThemeChanged repeats the colour part of this.
            this.columns[STRIKE_PRICE_COLUMN].BackColor = Application.Instance.Themes.SelectedTheme.AccentColor;
            this.columns[STRIKE_PRICE_COLUMN].ContentAlignment = DataGridViewContentAlignment.MiddleCenter;
            this.columns[STRIKE_PRICE_COLUMN].Width = 100;
            this.columns[STRIKE_PRICE_COLUMN].ForeColor = Application.Instance.Themes.SelectedTheme.ActiveTextColor;

            this.PaintRow += OptionDeskVertical_PaintRow;

            NativeMenuItem copyRTDFormulaContextMenu = new NativeMenuItem { Text = loc._("Copy RTD formula") };
            // Visibility is read once from the EnableRTD application setting at initialisation.
            // The cast assumes the setting holds a bool.
            copyRTDFormulaContextMenu.Visible = (bool)Application.Instance.Settings.GetSettingValue("EnableRTD");
            copyRTDFormulaContextMenu.Items = new List<NativeMenuItem>();

            NativeMenuItem copyRTDFormulaContextMenuCall = new NativeMenuItem { Text = loc._("Call") };
            copyRTDFormulaContextMenuCall.Items = new List<NativeMenuItem>();
            // Each foreach iteration gets its own columnIndex variable, so every lambda copies the
            // column it was built for. Tag keeps that index on the menu item.
            foreach (var columnIndex in CallColumnsAllowedForRTD)
            {
                copyRTDFormulaContextMenuCall.Items.Add(new NativeMenuItem
                {
                    Text = this.columns[columnIndex].HeaderText,
                    Action = (item) =>
                    {
                        CopyRTDFormula(OptionType.Call, columnIndex);
                    },
                    Tag = columnIndex
                });
            }
            copyRTDFormulaContextMenuCall.Items.Add(new NativeMenuSeparator());
            // All above copies every visible call column from CallColumnsAllowedForRTD in display
            // order. Passing -1 as the index tells CopyRTDFormula to pick the columns itself, and
            // the second variant also writes a header line.
            copyRTDFormulaContextMenuCall.Items.Add(new NativeMenuItem
            {
                Text = loc._("All above"),
                Action = (item) =>
                {
                    CopyRTDFormula(OptionType.Call);
                },
            });
            copyRTDFormulaContextMenuCall.Items.Add(new NativeMenuItem
            {
                Text = loc._("All above + Headers"),
                Action = (item) =>
                {
                    CopyRTDFormula(OptionType.Call, -1, true);
                },
            });
            copyRTDFormulaContextMenu.Items.Add(copyRTDFormulaContextMenuCall);

            NativeMenuItem copyRTDFormulaContextMenuPut = new NativeMenuItem { Text = loc._("Put") };
            copyRTDFormulaContextMenuPut.Items = new List<NativeMenuItem>();
            foreach (var columnIndex in PutColumnsAllowedForRTD)
            {
                copyRTDFormulaContextMenuPut.Items.Add(new NativeMenuItem
                {
                    Text = this.columns[columnIndex].HeaderText,
                    Action = (item) =>
                    {
                        CopyRTDFormula(OptionType.Put, columnIndex);
                    },
                    Tag = columnIndex
                });
            }
            copyRTDFormulaContextMenuPut.Items.Add(new NativeMenuSeparator());
            copyRTDFormulaContextMenuPut.Items.Add(new NativeMenuItem
            {
                Text = loc._("All above"),
                Action = (item) =>
                {
                    CopyRTDFormula(OptionType.Put);
                },
            });
            copyRTDFormulaContextMenuPut.Items.Add(new NativeMenuItem
            {
                Text = loc._("All above + Headers"),
                Action = (item) =>
                {
                    CopyRTDFormula(OptionType.Put, -1, true);
                },
            });
            copyRTDFormulaContextMenu.Items.Add(copyRTDFormulaContextMenuPut);

            // Passing null as the option type makes CopyRTDFormula take visible columns from both
            // sides, using each row's call symbol left of the strike and its put symbol elsewhere.
            NativeMenuItem copyRTDFormulaContextMenuCallPut = new NativeMenuItem
            {
                Text = loc._("Call & Put"),
                Action = (item) =>
                {
                    CopyRTDFormula(null);
                },
            };
            NativeMenuItem copyRTDFormulaContextMenuCallPutHeader = new NativeMenuItem
            {
                Text = loc._("Call & Put + Headers"),
                Action = (item) =>
                {
                    CopyRTDFormula(null, -1, true);
                },
            };
            copyRTDFormulaContextMenu.Items.Add(copyRTDFormulaContextMenuCallPut);
            copyRTDFormulaContextMenu.Items.Add(copyRTDFormulaContextMenuCallPutHeader);
            this.ContextMenuItems.Add(copyRTDFormulaContextMenu);

            RestoreTable();
        }

        /// <summary>
        /// Theme colours are re-read here. The in-the-money tint is the accent colour with alpha
        /// 120 out of 255, so it is partly transparent.
        /// </summary>
        public override void OnThemeChanged()
        {
            base.OnThemeChanged();
            InTheMoneyColor = Color.FromArgb(120, Application.Instance.Themes.SelectedTheme.AccentColor);
            OutOfMoneyColor = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
            // The guard avoids indexing column 31 before Initialize has created the columns.
            if (this.columns.Count > STRIKE_PRICE_COLUMN)
            {
                this.columns[STRIKE_PRICE_COLUMN].BackColor = Application.Instance.Themes.SelectedTheme.AccentColor;
                this.columns[STRIKE_PRICE_COLUMN].ForeColor = Application.Instance.Themes.SelectedTheme.ActiveTextColor;
            }
        }

        /// <summary>
        /// Paints the row background in two halves around the strike cell. A call half is in the
        /// money when the item type is CallStrikeLessATM, and a put half when it is
        /// PutStrikeMoreATM; every other case uses the out-of-money brush.
        /// </summary>
        private void OptionDeskVertical_PaintRow(Graphics gr, TableRow row, bool selected)
        {
            // Selected rows are left alone so the table's selection background is not overdrawn.
            if (selected)
                return;
            try
            {
                if (row.item is OptionDeskVerticalTableItem item)
                {
                    var callRectangle = row.DisplayRectangle;
                    // The call area runs from the row's left edge up to the left edge of the
                    // strike cell. The put area starts at the strike cell's right edge, so the
                    // strike cell itself is not covered by the call fill.
                    callRectangle.Width = row.cells[STRIKE_PRICE_COLUMN].DisplayRectangle.X - callRectangle.X;

                    var putRecatangle = row.DisplayRectangle;
                    putRecatangle.X = row.cells[STRIKE_PRICE_COLUMN].DisplayRectangle.Right;
                    putRecatangle.Width = putRecatangle.Right - row.cells[STRIKE_PRICE_COLUMN].DisplayRectangle.Right;

                    gr.FillRectangle(item.ItemType == OptionDeskVerticalItemType.CallStrikeLessATM ? InTheMoneyBrush : OutOfMoneyBrush, callRectangle);
                    gr.FillRectangle(item.ItemType == OptionDeskVerticalItemType.PutStrikeMoreATM ? InTheMoneyBrush : OutOfMoneyBrush, putRecatangle);
                }
            }
            catch
            {
            }
        }

        public override void OnTickAsync()
        {
            base.OnTickAsync();
            // Items that are not OptionDeskVerticalTableItem are skipped by the null-conditional
            // call. Every row is ticked whether or not it is visible.
            for (int i = 0; i < RowsArray.Count; ++i)
            {
                (RowsArray[i].item as OptionDeskVerticalTableItem)?.Tick(PricingModel, IVCalculationPrice, InterestRatePercent);
            }
        }

        /// <summary>
        /// After the base builds the header menu, entries from index 31 onward are hidden, leaving
        /// only entries 0 to 30 to choose from. Any exception is logged rather than thrown.
        /// </summary>
        public override void UpdateHeaderContextMenu()
        {
            base.UpdateHeaderContextMenu();
            try
            {
                for (int i = STRIKE_PRICE_COLUMN; i < HeaderContextMenu.Items.Count; i++)
                {
                    HeaderContextMenu.Items[i].Visible = false;
                }
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
            }
        }

        /// <summary>
        /// The clicked entry is applied first, then the entry at the mirrored position Count - 1 -
        /// index, so one click affects a matching pair. With 10 entries, clicking entry 2 also
        /// applies entry 7. An item not found in the list gives index -1 and a mirror index equal
        /// to Count, which throws and is only logged.
        /// </summary>
        protected override void HeaderContextMenu_ItemClicked(NativeMenuItem item)
        {
            base.HeaderContextMenu_ItemClicked(item);
            try
            {
                int index = HeaderContextMenu.Items.IndexOf(item);
                var mirrorIndex = HeaderContextMenu.Items.Count - 1 - index;
                base.HeaderContextMenu_ItemClicked(HeaderContextMenu.Items[mirrorIndex]);
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
            }
        }

        /// <summary>
        /// Mirror indices are taken from the column Index, which a switch does not change, computed
        /// as Count - 2 - Index; with 64 columns, switching 5 and 6 also switches 57 and 56. The
        /// mirrored pair moves in the opposite direction (!prev) so both sides stay symmetric. In
        /// Standard mode only the requested pair moves.
        /// </summary>
        protected override void SwitchDisplayIndex(TableColumn column1, TableColumn column2, bool prev)
        {
            try
            {
                var mirrorIndexColumn1 = columns.Count - 2 - column1.Index;
                var mirrorIndexColumn2 = columns.Count - 2 - column2.Index;
                base.SwitchDisplayIndex(column1, column2, prev);
                if (displayMode == OptionDeskVerticalTableDisplayMode.Mirror)
                {
                    base.SwitchDisplayIndex(columns[mirrorIndexColumn1], columns[mirrorIndexColumn2], !prev);
                }
                if (displayMode == OptionDeskVerticalTableDisplayMode.MirrorExcept)
                {
                    // In MirrorExcept mode a switch touching any bid/ask column is not copied to
                    // the other side, because those columns are laid out outside the mirror rule.
                    if (IsColumnExceptedMirror(column1.Index) || IsColumnExceptedMirror(column2.Index))
                    {
                        return;
                    }
                    else
                    {
                        base.SwitchDisplayIndex(columns[mirrorIndexColumn1], columns[mirrorIndexColumn2], !prev);
                    }
                }
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
            }
        }

        /// <summary>
        /// On top of the base check, a swap is refused when the two indices lie on opposite sides
        /// of the strike. Because both tests include 31, any swap involving the strike column
        /// itself is also refused; for example, 31 and 5 fails the second test. If anything throws,
        /// the swap is allowed.
        /// </summary>
        protected override bool IsSwitchingColumnsValid(int index1, int index2)
        {
            try
            {
                bool result = base.IsSwitchingColumnsValid(index1, index2);
                if (result)
                {
                    if (index1 <= STRIKE_PRICE_COLUMN && index2 >= STRIKE_PRICE_COLUMN)
                    {
                        result = false;
                    }
                    if (index1 >= STRIKE_PRICE_COLUMN && index2 <= STRIKE_PRICE_COLUMN)
                    {
                        result = false;
                    }
                }
                return result;
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
                return true;
            }
        }

        /// <summary>
        /// A resize applies the same width to the column and its mirror at Count - 2 - index.
        /// CorrectColumnsWidth is still called with the change, but the empty override below makes
        /// that call do nothing here.
        /// </summary>
        protected override void ApplyNewColumnWidth(int ActiveColumnIndex, double newW, double change)
        {
            columns[ActiveColumnIndex].Width = newW;
            columns[columns.Count - 2 - ActiveColumnIndex].Width = newW;
            CorrectColumnsWidth((double)(change * 1.0));
            BGIsDirty();
        }

        protected override void CorrectColumnsWidth(double change)
        {
        }

        /// <summary>
        /// Column keys beginning with "Call " or "Put " lose that prefix before translation, so
        /// both sides share one header text; for example, "Call Bid" becomes "Bid". Custom columns
        /// keep their own headers, and tooltips are translated only when a definition provides one.
        /// </summary>
        public override void Localize(string pluginFolderName = null)
        {
            for (int i = 0; i < columns.Count; ++i)
            {
                if (!columns[i].IsCustom)
                {
                    string key = AssociatedItem.GetColumnDefinition(i).HeaderKey;
                    if (key.StartsWith("Call "))
                    {
                        key = key.Substring("Call ".Length);
                    }
                    else if (key.StartsWith("Put "))
                    {
                        key = key.Substring("Put ".Length);
                    }
                    columns[i].HeaderText = loc._(key, pluginFolderName);
                    if (AssociatedItem.GetColumnDefinition(i).HeaderToolTip != null)
                    {
                        columns[i].ToolTipHeaderText = loc._(AssociatedItem.GetColumnDefinition(i).HeaderToolTip, pluginFolderName);
                    }
                }
            }
            // Rebuilding the header menu re-applies the hiding of entries from index 31 onward
            // under the new header texts.
            UpdateHeaderContextMenu();
            this.BGIsDirty();
        }

        /// <summary>
        /// Only put columns 32 to 62 are reordered; the call side, the strike and the columns
        /// outside that range keep their display indices. UpdateSortedColumns then runs for every
        /// mode, including an unknown one.
        /// </summary>
        private void RestoreTable()
        {
            switch (DisplayMode)
            {
                case OptionDeskVerticalTableDisplayMode.Standard:
                    // Standard reverses the put side, so column 32 gets display index 62 and
                    // column 62 gets 32. Put bid 61 therefore sits at 33 next to the strike, in
                    // the same left-to-right order as the call side.
                    for (int i = STRIKE_PRICE_COLUMN + 1, j = GROUP_COLUMN - 1; i <= GROUP_COLUMN - 1; ++i, --j)
                    {
                        columns[i].DisplayIndex = j;
                    }
                    break;
                case OptionDeskVerticalTableDisplayMode.Mirror:
                    // Mirror restores each put column to its own index. Since call column x and
                    // put column 62 - x are equally far from 31, the layout is symmetric around
                    // the strike; for example, call bid is at 1 and put bid at 61.
                    for (int i = STRIKE_PRICE_COLUMN + 1; i <= GROUP_COLUMN - 1; ++i)
                    {
                        columns[i].DisplayIndex = i;
                    }
                    break;
                case OptionDeskVerticalTableDisplayMode.MirrorExcept:
                    {
                        // MirrorExcept first applies the Standard reversal, then walks k up from
                        // 32 and l down from 62. Bid/ask columns at either end are stepped over
                        // and keep their Standard position, and every other k/l pair swaps display
                        // indices. First step: 32 holds 62 and 62 holds 32, so the swap gives each
                        // its own index back; then l skips 61 to 58.
                        int k = STRIKE_PRICE_COLUMN + 1;
                        int l = GROUP_COLUMN - 1;
                        int j = STRIKE_PRICE_COLUMN + 1;
                        int i = GROUP_COLUMN - 1;
                        for (; j <= GROUP_COLUMN - 1; ++j, --i)
                        {
                            columns[j].DisplayIndex = i;
                        }
                        while (k < l)
                        {
                            if (IsColumnExceptedMirror(k))
                            {
                                k++;
                            }
                            else if (IsColumnExceptedMirror(l))
                            {
                                l--;
                            }
                            else
                            {
                                int p = columns[k].DisplayIndex;
                                columns[k].DisplayIndex = columns[l].DisplayIndex;
                                columns[l].DisplayIndex = p;
                                k++;
                                l--;
                            }
                        }
                        break;
                    }
                default:
                    break;
            }
            UpdateSortedColumns();
        }

        /// <summary>
        /// Identifies the eight bid, bid size, ask and ask size columns on both sides, the ones
        /// MirrorExcept leaves in Standard order.
        /// </summary>
        private bool IsColumnExceptedMirror(int index)
        {
            if (index == PUT_ASK_SIZE_COLUMN || index == PUT_ASK_COLUMN || index == PUT_BID_SIZE_COLUMN || index == PUT_BID_COLUMN
                || index == CALL_ASK_SIZE_COLUMN || index == CALL_ASK_COLUMN || index == CALL_BID_SIZE_COLUMN || index == CALL_BID_COLUMN)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// With a specific column index only that column is written. Otherwise the visible allowed
        /// columns for the side are used; a null type uses both sides, and the strike appears once
        /// because the two lists are joined with OR. Columns are ordered by DisplayIndex, then
        /// Index.
        /// </summary>
        private void CopyRTDFormula(OptionType? optionType, int indexColumn = -1, bool includeHeaders = false)
        {
            if (SelectedItems.Count == 0)
            {
                return;
            }

            var stringBuilder = new StringBuilder();
            try
            {
                // The formula name and argument separator come from application settings and are
                // used as given when GetRTDFormulaForColumn builds each cell.
                string formula = (string)Application.Instance.Settings.GetSettingValue("RtdCustomFormula");
                string separator = (string)Application.Instance.Settings.GetSettingValue("RtdCustomSeparator");
                List<int> columnIndexes = new List<int>();

                if (indexColumn != -1)
                {
                    columnIndexes.Add(indexColumn);
                }
                else if (optionType == null)
                {
                    columnIndexes
                        .AddRange(columns.FindAll(c => !c.Hidden &&
                            (CallColumnsAllowedForRTD.Contains(c.Index) || PutColumnsAllowedForRTD.Contains(c.Index))).OrderBy(c => c.DisplayIndex).ThenBy(c => c.Index).Select(c => c.Index).ToList());
                }
                else if (optionType == OptionType.Call)
                {
                    columnIndexes
                        .AddRange(columns.FindAll(c => !c.Hidden && CallColumnsAllowedForRTD.Contains(c.Index)).OrderBy(c => c.DisplayIndex).ThenBy(c => c.Index).Select(c => c.Index).ToList());
                }
                else
                {
                    columnIndexes
                        .AddRange(columns.FindAll(c => !c.Hidden && PutColumnsAllowedForRTD.Contains(c.Index)).OrderBy(c => c.DisplayIndex).ThenBy(c => c.Index).Select(c => c.Index).ToList());
                }

                // The optional header line holds the tab-separated header texts of the chosen
                // columns, followed by CRLF.
                if (includeHeaders)
                {
                    bool start = true;
                    for (int i = 0; i < columnIndexes.Count; ++i)
                    {
                        var columnIndex = columnIndexes[i];
                        if (!start)
                        {
                            stringBuilder.Append("\t");
                        }
                        stringBuilder.Append(columns[columnIndex].HeaderText);
                        start = false;
                    }
                    stringBuilder.Append("\r\n");
                }

                // Each selected option row becomes one CRLF-ended line; selected items of any
                // other type produce nothing. Columns with a null or empty value are left out
                // without a tab, so a line can have fewer fields than the header line.
                for (int i = 0; i < SelectedItems.Count; ++i)
                {
                    if (SelectedItems[i] is OptionDeskVerticalTableItem item)
                    {
                        bool start = true;
                        for (int j = 0; j < columnIndexes.Count; ++j)
                        {
                            var index = columnIndexes[j];
                            // With a null option type the side is chosen by position: indices
                            // below 31 use the call symbol and the rest use the put symbol. For a
                            // named type, that side's symbol is used for every column.
                            var symbol = optionType == null
                                    ? (index < STRIKE_PRICE_COLUMN ? item.CallSymbol : item.PutSymbol)
                                    : (optionType == OptionType.Call ? item.CallSymbol : item.PutSymbol);
                            string value;
                            // The strike column has no formula, so the row's display text, Item2
                            // of GetCellValue, is written instead.
                            if (index == STRIKE_PRICE_COLUMN)
                            {
                                value = item.GetCellValue(index, true, true).Item2;
                            }
                            else
                            {
                                value = GetRTDFormulaForColumn(index, symbol, formula, separator);
                            }
                            if (!string.IsNullOrEmpty(value))
                            {
                                if (!start)
                                {
                                    stringBuilder.Append("\t");
                                }
                                stringBuilder.Append(value);
                                start = false;
                            }
                        }
                        stringBuilder.Append("\r\n");
                    }
                }
            }
            catch (Exception e)
            {
                // Errors are logged and whatever text was already built is still passed to
                // RTDFormulaCreated below.
                Core.Instance.Loggers.Log(e, "SymbolDetailsPanel:CopyRTDFormula");
            }
            RTDFormulaCreated?.Invoke(stringBuilder.ToString());
        }

        /// <summary>
        /// Maps a call or put column to the market-data field name it stands for; any column not
        /// listed returns null and is skipped by the caller. Call and put counterparts, which sum
        /// to 62, share a field name, and the symbol passed in decides which instrument is quoted.
        /// </summary>
        private string GetRTDFormulaForColumn(int columnIndex, Symbol symbol, string formula, string separator)
        {
            string mdsInstrument = null;
            string mdsField = null;

            switch (columnIndex)
            {
                case CALL_ASK_COLUMN: // CALL_ASK_COLUMN
                case PUT_ASK_COLUMN: // PUT_ASK_COLUMN
                    mdsInstrument = "GetMarketData";
                    mdsField = "Ask";
                    break;
                case CALL_ASK_SIZE_COLUMN: // CALL_ASK_SIZE_COLUMN
                case PUT_ASK_SIZE_COLUMN: // PUT_ASK_SIZE_COLUMN
                    mdsInstrument = "GetMarketData";
                    mdsField = "AskSize";
                    break;
                case CALL_BID_COLUMN: // CALL_BID_COLUMN
                case PUT_BID_COLUMN: // PUT_BID_COLUMN
                    mdsInstrument = "GetMarketData";
                    mdsField = "Bid";
                    break;
                case CALL_BID_SIZE_COLUMN: // CALL_BID_SIZE_COLUMN
                case PUT_BID_SIZE_COLUMN: // PUT_BID_SIZE_COLUMN
                    mdsInstrument = "GetMarketData";
                    mdsField = "BidSize";
                    break;
                case 5: // LAST PRICE
                case 57: // LAST PRICE
                    mdsInstrument = "GetMarketData";
                    mdsField = "Last";
                    break;
                case 6: // LAST SIZE
                case 56: // LAST SIZE
                    mdsInstrument = "GetMarketData";
                    mdsField = "LastSize";
                    break;
                case 9: // IV
                case 53: // IV
                    mdsInstrument = "GetMarketData";
                    mdsField = "IV";
                    break;
                case CALL_VOLUME_COLUMN: // VOLUME
                case 47: // VOLUME
                    mdsInstrument = "GetMarketData";
                    mdsField = "Volume";
                    break;
                case 20: // CHG
                case 42: // CHG
                    mdsInstrument = "GetMarketData";
                    mdsField = "Change";
                    break;
                case 22: // Open
                case 40: // Open
                    mdsInstrument = "GetMarketData";
                    mdsField = "Open";
                    break;
                case 23: // High
                case 39: // High
                    mdsInstrument = "GetMarketData";
                    mdsField = "High";
                    break;
                case 24: // Low
                case 38: // Low
                    mdsInstrument = "GetMarketData";
                    mdsField = "Low";
                    break;
                case 25: // PrevClose
                case 37: // PrevClose
                    mdsInstrument = "GetMarketData";
                    mdsField = "PrevClose";
                    break;
                case CALL_OI_COLUMN: // CALL_OI_COLUMN
                case PUT_OI_COLUMN: // PUT_OI_COLUMN
                    mdsInstrument = "GetMarketData";
                    mdsField = "OpenInterest";
                    break;
                case 10: // 10
                case 52: // 10 + 53 - 11
                    mdsInstrument = "GetMarketData";
                    mdsField = "Delta";
                    break;
                case 11: // 11
                case 51: // 10 + 53 - 12
                    mdsInstrument = "GetMarketData";
                    mdsField = "Gamma";
                    break;
                case 12: // 12
                case 50: // 10 + 53 - 13
                    mdsInstrument = "GetMarketData";
                    mdsField = "Theta";
                    break;
                case 13: // 13
                case 49: // 10 + 53 - 14
                    mdsInstrument = "GetMarketData";
                    mdsField = "Vega";
                    break;
                case 14: // 14
                case 48: // 10 + 53 - 15
                    mdsInstrument = "GetMarketData";
                    mdsField = "Rho";
                    break;
                default:
                    return null;
            }

            if (mdsInstrument != null && mdsField != null)
            {
                // Every argument is wrapped in double quotes. For a formula setting of RTD and
                // separator ",", the result is =RTD("TradingPlatform","","GetMarketData","<symbol
                // id>","Bid","<connection name>"). A symbol without a connection gives an empty
                // last argument.
                var quotedParams = new[] { "\"TradingPlatform\"", "\"\"", $"\"{mdsInstrument}\"", $"\"{symbol.Id}\"", $"\"{mdsField}\"", $"\"{symbol.Connection?.Name ?? string.Empty}\"", };
                return $"={formula}({string.Join(separator, quotedParams)})";
            }
            return null;
        }

        /// <summary>
        /// Re-applies the stored group state by delegating to the base SetGroupsState.
        /// </summary>
        public void RestoreGroupsState()
        {
            SetGroupsState();
        }
    }
}
