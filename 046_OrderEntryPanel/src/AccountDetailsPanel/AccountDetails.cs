/*
 * A table plugin that shows the details of one trading account as a two-column vertical table of
 * label and value rows, with the account chosen in a toolbar above the table. Initialize creates
 * the AccountDetailsDataProvider, the table, the RTD context menu and the account toolbar, so it
 * must run before Populate, OnThemeChanged, Localize or Dispose, which all use these objects.
 * Populate and account changes in the toolbar both end in the provider's Populate. The provider
 * then raises NeedRepopulateTable, which rebuilds every row, or NeedUpdateTable, which only sets a
 * flag that OnAsyncTimer applies later. Edits and link clicks in the value column go back through
 * each row's EditingInfo.ValueChanged callback.
 */
namespace AccountDetailsPanel
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics;
    using System.Drawing;
    using System.Linq;
    using System.Text;
    using System.Threading.Tasks;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.Themes;
    using TradingPlatform.PresentationLayer.Plugins.VerticalTable;
    using TradingPlatform.PresentationLayer.Renderers.Table;
    using TradingPlatform.PresentationLayer.Renderers.Toolbar;

    /// <summary>
    /// Represents account details data provider.
    /// </summary>
    public abstract class AccountDetails : TablePlugin
    {
        /// <summary>
        /// The right cell string format.
        /// </summary>
        private static readonly StringFormat rightSF;

        /// <summary>
        /// The data manager.
        /// </summary>
        private AccountDetailsDataProvider manager;

        /// <summary>
        /// The flag, which indicates is it currently populating.
        /// </summary>
        private bool isPopulating;

        /// <summary>
        /// The flag, which indicates should table be updated.
        /// </summary>
        private bool needUpdateTable;

        /// <summary>
        /// The copy RTD formula menu item.
        /// </summary>
        private NativeMenuItem copyRtdFormulaMenuItem;

        /// <summary>
        /// The copy RTD formula all menu item.
        /// </summary>
        private NativeMenuItem copyRtdFormulaRowMenuItem;

        /// <summary>
        /// The copy RTD formula label menu item.
        /// </summary>
        private NativeMenuItem copyRtdFormulaLabelMenuItem;

        /// <summary>
        /// The copy RTD formula value menu item.
        /// </summary>
        private NativeMenuItem copyRtdFormulaValueMenuItem;

        /// <summary>
        /// The top tool bar renderer.
        /// </summary>
        protected ToolBarRenderer toolBarRenderer;

        /// <summary>
        /// The account toolbar item.
        /// </summary>
        private ToolBarRendererAccountItem accountToolbarItem;

        /// <summary>
        /// Gets the tool bar renderer.
        /// </summary>
        protected override ToolBarRenderer TopToolBar => this.toolBarRenderer;

        /// <summary>
        /// Gets or sets the current account.
        /// </summary>
        public override Account CurrentAccount
        {
            // Returns null until Initialize has created the toolbar item, so callers must handle a
            // null account.
            get => this.accountToolbarItem?.SelectedAccount;
            set
            {
                // Before Initialize the assignment is silently dropped.
                if (this.accountToolbarItem != null)
                {
                    this.accountToolbarItem.SelectedAccount = value;
                }
            }
        }

        /// <summary>
        /// Gets the default size.
        /// </summary>
        public override Size DefaultSize => new Size(this.UnitSize.Width, this.UnitSize.Height * 2);

        /// <summary>
        /// Gets the associated table item.
        /// </summary>
        protected override TableItem AssociatedTableItem => new VerticalTableItem();

        /// <summary>
        /// Initializes a static.
        /// </summary>
        static AccountDetails()
        {
            // Right-aligned, vertically centred, single-line format with an ellipsis;
            // Manager_NeedRepopulateTable gives it to value cells of margin call, stop out and
            // manually triggered rows.
            rightSF = new StringFormat
            {
                LineAlignment = StringAlignment.Center,
                Alignment = StringAlignment.Far,
                FormatFlags = StringFormatFlags.NoWrap,
                Trimming = StringTrimming.EllipsisCharacter
            };
        }

        /// <summary>
        /// Starts custom initialization.
        /// </summary>
        public override void Initialize()
        {
            base.Initialize();

            // The provider's two events are the only way new data reaches the table: repopulate
            // rebuilds all rows, update only marks them for a refresh on the next timer tick.
            this.manager = new AccountDetailsDataProvider();
            this.manager.NeedRepopulateTable += this.Manager_NeedRepopulateTable;
            this.manager.NeedUpdateTable += this.Manager_NeedUpdateTable;

            this.table.AllowShowUnit = true;
            this.table.HeaderVisible = false;
            // Rows are grouped by column 2 and sorted by column 3; the raw group values are turned
            // into captions by Table_FormatGroup.
            this.table.GroupIndex = 2;
            this.table.SortIndex = 3;
            this.table.AllowSorting = false;
            this.table.DefaultExpandGroupRow = true;
            this.table.FormatGroup += this.Table_FormatGroup;
            this.table.AllowFilter = false;
            this.table.AllowHeaderContextMenu = false;
            this.table.resizeColumnType = TableResizeColumnType.AllColumns;          
            this.table.DefaultGroupRowsVisibility = true;
            this.table.DrawGroupRowBorder = true;
            this.table.ShowGrid = TableGridType.Both;
            // Value edits and link clicks both end up calling the row's EditingInfo.ValueChanged
            // callback.
            this.table.AfterEditItem += this.TableOnAfterEditItem;
            this.table.CellClicked += this.Table_CellClicked;

            
            // The Label and Value items pass column 0 or column 1 to CopyRTDFormula, and "All
            // above" passes -1, which copies every visible column in display order.
            this.copyRtdFormulaMenuItem = new NativeMenuItem()
            {
                Text = "Copy RTD formula".Localize(),
                Items = new List<NativeMenuItem>()
                {
                    (this.copyRtdFormulaLabelMenuItem = new NativeMenuItem()
                    {
                        Text = "Label".Localize(),
                        Action = _ => this.CopyRTDFormula(0)
                    }),
                    (this.copyRtdFormulaValueMenuItem = new NativeMenuItem()
                    {
                        Text = "Value".Localize(),
                        Action = _ => this.CopyRTDFormula(1)
                    }),
                    new NativeMenuSeparator(),
                    (this.copyRtdFormulaRowMenuItem = new NativeMenuItem()
                    {
                        Text = "All above".Localize(),
                        Action = _ => this.CopyRTDFormula(), // indexColumn by default = -1
                    })
                }
            };
           
            this.table.ContextMenuItems.Add(this.copyRtdFormulaMenuItem);

            this.toolBarRenderer = new ToolBarRenderer(this.Window);
            this.toolBarRenderer.Initialize();
            this.toolBarRenderer.Padding = new NativeThickness(5, 5, 0, 0);
            // The account item is both the selector and the store behind CurrentAccount, and its
            // ValueChanged drives AccountController_ValueChanged.
            this.toolBarRenderer.AddItem(this.accountToolbarItem = new ToolBarRendererAccountItem
            {
                Owner = this
            });
            this.accountToolbarItem.ValueChanged += this.AccountController_ValueChanged;

            this.CustomPluginTitle = null;

            // Runs at the end so the column colours are applied only after the table has been
            // configured.
            this.OnThemeChanged();
        }

        /// <summary>
        /// Fires on table cell click.
        /// </summary>
        /// <param name="table">The table object.</param>
        /// <param name="columnIndex">The column index.</param>
        /// <param name="rowIndex">The row index.</param>
        private void Table_CellClicked(Table table, int columnIndex, int rowIndex)
        {
            try
            {
                // Only column 1, the value column, can hold links.
                if (columnIndex != 1)
                {
                    return;
                }

                // Link behaviour is chosen from the cell's QuickTableEditingInfo, which
                // Manager_NeedRepopulateTable sets to ControlType.Link for rows whose info has
                // IsLink.
                var editingInfo = this.table.RowsArray[rowIndex].cells[1].QuickTableEditingInfo;
                if (editingInfo is null || editingInfo.ControlType != ControlType.Link)
                {
                    return;
                }

                // The row's own ValueChanged callback, if it has one, is passed on so that a value
                // that is not a URL can still be handled.
                Action<SettingItem> valueChanged = null;
                var row = this.table.RowsArray[rowIndex];
                if (row != null)
                {
                    var tableItem = row.item?.DataObject as VerticalTableInfoItem;
                    if (tableItem != null && tableItem.EditingInfo != null)
                    {
                        valueChanged = tableItem.EditingInfo.ValueChanged;
                    }
                }

                ProcessLink(this.table.RowsArray[rowIndex].cells[1].Value?.ToString(), valueChanged);
            }
            catch (Exception ex)
            {
                // Any exception, including a row index outside RowsArray, is only logged, so a bad
                // click never reaches the table.
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// Processes click on the link.
        /// </summary>
        /// <param name="url">The request url.</param>
        /// <param name="valueChanged">The on value changed action.</param>
        private static void ProcessLink(string url, Action<SettingItem> valueChanged = null)
        {
            try
            {
                if (string.IsNullOrEmpty(url))
                {
                    return;
                }

                // A well-formed absolute URI is opened through the shell, and the method returns
                // without calling valueChanged. Any other non-empty text is passed to the row's
                // callback instead.
                if (Uri.IsWellFormedUriString(url, UriKind.Absolute))
                {
                    var psi = new ProcessStartInfo
                    {
                        FileName = url,
                        UseShellExecute = true
                    };
                    Process.Start(psi);
                    return;
                }

                if (valueChanged is not null)
                {
                    // The callback receives null rather than a SettingItem and runs on the thread
                    // pool, so the UI thread does not wait for it.
                    Task.Run(() => valueChanged(null));
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// Starts populating.
        /// </summary>
        /// <param name="args">The additional parameters.</param>
        public override void Populate(PluginParameters args = null)
        {
            // While this flag is set, AccountController_ValueChanged returns early, so filling the
            // toolbar cannot trigger a second fill, and Manager_NeedRepopulateTable does not save
            // the group state.
            this.isPopulating = true;

            // The args are not forwarded; the base always receives null.
            base.Populate(null);

            this.accountToolbarItem.Populate();

            // Fills the table only for the account the toolbar ended up selecting; a null account
            // leaves the table as it was.
            this.FillAccountInfo(this.CurrentAccount);

            this.isPopulating = false;

            this.UpdateTitle();
        }

        /// <summary>
        /// Gets the first account to select.
        /// </summary>
        /// <param name="args">The additional parameters.</param>
        /// <returns>The account to select.</returns>
        protected override Account GetAccountToSelect(PluginParameters args = null)
        {
            // Precedence: the "ACCOUNT" parameter, then the current account, then the last
            // selected application account if its state is Real, and finally the base choice.
            var acc = args?.GetValue<Account>("ACCOUNT") ?? this.CurrentAccount ??
                      Application.Instance.LastSelectedAccount.IfNotNull(x => x.State == BusinessObjectState.Real ? x : null);

            return acc ?? base.GetAccountToSelect(args);
        }

        /// <summary>
        /// Custom layout updating.
        /// </summary>
        protected override void OnLayoutUpdated()
        {
            base.OnLayoutUpdated();

            if (this.table != null)
            {
                // The 30-pixel top offset matches the toolbar height set below, so the table
                // starts just under the toolbar when it is shown and fills the whole client area
                // when it is hidden.
                this.table.Layout.Margin = this.NonClientMargin.AddTop(this.ShowToolBar ? 30 : 0);
            }

            if (this.toolBarRenderer != null)
            {
                this.toolBarRenderer.Layout.Margin = this.NonClientMargin;
                this.toolBarRenderer.Layout.VerticalAlignment = NativeVerticalAlignment.Stretch;
                this.toolBarRenderer.Layout.Height = 30;
            }
        }

        /// <summary>
        /// Custom timer implementation.
        /// </summary>
        public override void OnAsyncTimer()
        {
            // Batches repeated NeedUpdateTable signals into one table refresh per tick; each row's
            // visibility is copied from its item during the refresh.
            if (this.table != null && this.needUpdateTable)
            {
                this.table.UpdateAllItems(false, row => { row.Visible = row.item.Visible; });
                this.needUpdateTable = false;
            }

            base.OnAsyncTimer();
        }

        /// <summary>
        /// Release the used resources.
        /// </summary>
        public override void Dispose()
        {
            // The provider is released first so that it cannot raise repopulate or update events
            // into a table that has already been disposed.
            this.manager.Dispose();

            if (this.table != null)
            {
                this.table.Dispose();
                this.table = null;
            }

            if (this.accountToolbarItem != null)
            {
                // Only the ValueChanged handler is detached here; the toolbar renderer that owns
                // the item is disposed next.
                this.accountToolbarItem.ValueChanged -= this.AccountController_ValueChanged;
            }

            this.toolBarRenderer?.Dispose();

            base.Dispose();
        }

        /// <summary>
        /// Gets the drag and drop supporting types.
        /// </summary>
        protected override List<Type> DragDropSupportedTypes
        {
            get
            {
                var types = base.DragDropSupportedTypes;
                // Lets objects that implement ICurrentAccount be dropped onto the panel, on top of
                // whatever types the base already accepts.
                types.Add(typeof(ICurrentAccount));
                return types;
            }
        }

        /// <summary>
        /// Custom theme changing implementation.
        /// </summary>
        public override void OnThemeChanged()
        {
            base.OnThemeChanged();

            // Column 0 holds labels in the secondary text colour, and column 1 holds values in the
            // primary colour.
            this.table.columns[0].ForeColor = Application.Instance.Themes.SelectedTheme.SecondaryTextColor;
            this.table.columns[1].ForeColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
        }

        /// <summary>
        /// Localize strings implementation.
        /// </summary>
        public override void Localize()
        {
            base.Localize();

            // The menu texts are set again because they were localized only once, when Initialize
            // built them.
            this.copyRtdFormulaMenuItem.Text = "Copy RTD formula".Localize();
            this.copyRtdFormulaLabelMenuItem.Text = "Label".Localize();
            this.copyRtdFormulaValueMenuItem.Text = "Value".Localize();
            this.copyRtdFormulaRowMenuItem.Text = "All above".Localize();
        }

        /// <summary>
        /// Shows the context menu.
        /// </summary>
        /// <param name="contextMenu">The context menu.</param>
        protected override void ShowContextMenu(NativeContextMenu contextMenu)
        {
            // The RTD submenu is shown only when the "EnableRTD" setting is on, and it is enabled
            // only when at least one row is selected.
            this.copyRtdFormulaMenuItem.Visible = (bool)Application.Instance.Settings.GetSettingValue("EnableRTD");
            this.copyRtdFormulaMenuItem.Enabled = this.table.SelectedItems.Count > 0;
            base.ShowContextMenu(contextMenu);
        }

        /// <summary>
        /// Fires when edit value was changed.
        /// </summary>
        /// <param name="sender">The sender object.</param>
        /// <param name="item">The table item.</param>
        /// <param name="index">The column index.</param>
        /// <param name="value">The new value.</param>
        /// <param name="comboindex">Combo pos if used.</param>
        private void TableOnAfterEditItem(object sender, TableItem item, int index, object value, int comboindex)
        {
            var verticalTableInfoItem = item.DataObject as VerticalTableInfoItem;

            // Rows without both a SettingItem and a ValueChanged callback are not editable through
            // this path.
            if (verticalTableInfoItem?.EditingInfo?.SettingItem is null || verticalTableInfoItem.EditingInfo?.ValueChanged is null)
            {
                return;
            }

            if (index == 1)
            {
                // The edited value is first stored in the row's SettingItem, and then a copy of
                // that item is passed to the callback.
                verticalTableInfoItem.EditingInfo.SettingItem.Value = value;
                verticalTableInfoItem.EditingInfo.ValueChanged(verticalTableInfoItem.EditingInfo.SettingItem.GetCopy());
            }
        }

        /// <summary>
        /// Fires when controller value was changed.
        /// </summary>
        private protected virtual void AccountController_ValueChanged()
        {
            // Ignores selection changes made by Populate itself, which fills the table on its own
            // afterwards.
            if (this.isPopulating)
            {
                return;
            }

            this.FillAccountInfo(this.accountToolbarItem.SelectedAccount);

            this.UpdateTitle();
        }

        /// <summary>
        /// Fills account info.
        /// </summary>
        /// <param name="acc">The account object.</param>
        private void FillAccountInfo(Account acc)
        {
            if (acc is not null)
            {
                // A null account is skipped, so the previous account's rows stay on screen.
                this.manager.Populate(acc);
            }
        }

        /// <summary>
        /// Fires when table need to update.
        /// </summary>
        private void Manager_NeedUpdateTable()
        {
            this.needUpdateTable = true;
        }

        /// <summary>
        /// Fires when table need to repopulate.
        /// </summary>
        private void Manager_NeedRepopulateTable()
        {
            if (this.isPopulating == false)
            {
                // Group state is saved only when a repopulation comes from live data; during
                // Populate the table is being built from scratch, so it is not saved.
                this.table.SaveGroupsState();
            }

            // Drawing stays suspended from the clear until after regroup and resort, so a
            // half-built table is never painted.
            this.table.SuspendDrawing = true;
            this.table.ClearAll();

            foreach (var info in this.manager.AccountDetails)
            {
                var tableItem = this.table.AddItem(new VerticalTableItem(info, this.manager));
                if (tableItem != null)
                {
                    // The label cell and the value cell share the same localized tooltip.
                    tableItem.cells[0].ToolTip = tableItem.cells[1].ToolTip = info.ToolTip.Localize();

                    // The value cell is set up by the first rule that matches: links, then
                    // combo-box editors, then right-aligned margin rows, and otherwise the default
                    // format.
                    if (info.IsLink)
                    {
                        tableItem.cells[1].ReadOnly = false;
                        tableItem.cells[1].QuickTableEditingInfo = new TableEditingInfo()
                        {
                            ControlType = ControlType.Link
                        };
                    }
                    else if (info.EditingInfo != null)
                    {
                        tableItem.cells[1].ReadOnly = false;
                        tableItem.cells[1].QuickTableEditingInfo = new TableEditingInfo()
                        {
                            ControlType = ControlType.ComboBox,
                            SettingItemFunc = () => info.EditingInfo.SettingItem,
                        };
                    }
                    else if (info.FormatingType is AdditionalInfoItemFormatingType.MarginCall or AdditionalInfoItemFormatingType.StopOut or AdditionalInfoItemFormatingType.ManuallyTriggered)
                    {
                        tableItem.cells[1].contentSF = rightSF;
                    }
                    else
                    {
                        // The format is reset explicitly because cells that go back to normal rows
                        // could otherwise keep rightSF.
                        tableItem.cells[1].contentSF = null;
                    }
                }
            }

            this.table.Regroup();

            this.table.Resort();

            this.table.SuspendDrawing = false;
        }

        /// <summary>
        /// Copies RTD formula.
        /// </summary>
        private void CopyRTDFormula(int indexColumn = -1)
        {
            if (this.table.SelectedItems.Count == 0)
            {
                return;
            }

            var result = new StringBuilder();

            try
            {
                var rtdFormula = (string)Application.Instance.Settings.GetSettingValue("RtdCustomFormula");
                var characterSeparator = (string)Application.Instance.Settings.GetSettingValue("RtdCustomSeparator");

                var indexColumns = new List<int>();

                if (indexColumn != -1)
                {
                    indexColumns.Add(indexColumn);
                }
                else
                {
                    // For -1, the visible, non-hidden columns are ordered by display position with
                    // the index as tie-breaker. For example, if both columns are visible, the
                    // result is 0 then 1.
                    indexColumns.AddRange(this.table.columns.FindAll(c => c.Visible && !c.Hidden).OrderBy(c => c.DisplayIndex).ThenBy(c => c.Index).Select(c => c.Index).ToList());
                }

                for (var index1 = 0; index1 < this.table.SelectedItems.Count; index1++)
                {
                    var row = this.table.SelectedItems[index1] as VerticalTableItem;
                    if (row is not null)
                    {
                        for (var index2 = 0; index2 < indexColumns.Count; index2++)
                        {
                            // Column 0 contributes the row's label text. Every other column
                            // contributes an RTD formula instead of the cell text.
                            if (indexColumns[index2] == 0)
                            {
                                result.Append(row.GetCellValue(0, true).Item2);
                            }
                            else
                            {
                                // The formula name and separator come from the settings, and the
                                // arguments are fixed strings plus the account id, the row's
                                // InfoKey and the connection name. For example, with formula RTD
                                // and separator "," the text is
                                // =RTD("TradingPlatform","","GetAccountInfo","<id>","<key>","<connection>").
                                var formula = $"={rtdFormula}({string.Join(
                                        characterSeparator,
                                        "\"TradingPlatform\"",
                                        "\"\"",
                                        "\"GetAccountInfo\"",
                                        $"\"{this.CurrentAccount.Id}\"",
                                        $"\"{row.InfoKey}\"",
                                        $"\"{this.CurrentAccount.Connection.Name}\"")})";

                                result.Append(formula);
                            }

                            // Every cell, including the last one in a row, is followed by a tab,
                            // and each row ends with CRLF. Two rows copied with "All above" give
                            // label, tab, formula, tab, CRLF twice, which spreadsheets paste as a
                            // grid.
                            result.Append('\x0009');
                        }

                        result.Append("\x000D\x000A");
                    }
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, "SymbolDetailsPanel:CopyRTDFormula");
            }

            // Whatever text was built before an exception is still placed on the clipboard.
            this.Window.ClipboardManager.SetTextToClipboard(result.ToString());
        }       

        /// <summary>
        /// Fires when group value need to format.
        /// </summary>
        /// <param name="groupValue">The current group value.</param>
        /// <returns>New group value.</returns>
        private string Table_FormatGroup(string groupValue)
        {
            var result = string.Empty;

            switch (groupValue)
            {
                // The four known groups map to fixed localization keys.
                case "#10.General":
                    result = loc.key("General");
                    break;
                case "#20.Margin":
                    result = loc.key("Margin");
                    break;
                case "#30.Account activity":
                    result = loc.key("Account activity");
                    break;
                case "#80.Info":
                    result = loc.key("Info");
                    break;
                default:
                    // Other "#NN.Name" values lose the number prefix, so "#50.Orders" becomes
                    // "Orders". A value that starts with "#" but has no dot gives an empty
                    // caption, and values without "#" pass through unchanged.
                    if (groupValue.StartsWith("#"))
                    {
                        var pointIndex = groupValue.IndexOf(".");
                        if (pointIndex == -1)
                        {
                            break;
                        }

                        result = groupValue.Remove(0, pointIndex + 1);
                        break;
                    }

                    result = groupValue;
                    break;
            }

            return result.Localize();
        }
    }
}
