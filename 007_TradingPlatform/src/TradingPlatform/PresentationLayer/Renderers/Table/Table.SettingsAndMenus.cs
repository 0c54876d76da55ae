/*
 * Converts the table's state into other shapes and builds its context menu. It turns alert
 * definitions into `AlertData` and visible rows into `ExporterData`. The `Settings` property turns
 * the layout into a nested `SettingItem` tree and back. The getter writes general options,
 * per-column groups, saved group expansion and the sort index. The setter applies whichever of
 * these it finds by name and then rebuilds columns, header menu, grouping and sort in a fixed
 * order. These members share the `columns` list (looked up both by list position and by
 * `HeaderKey`), `groupsState`, `GroupIndex` and the selection.
 */
using System;
using System.Collections;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Exporting;
using TradingPlatform.PresentationLayer.Plugins;

#pragma warning disable CS8618
namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    public partial class Table : BackgroundRenderer, IDisposable, ICustomizable, IColumnDefinitionProvider
    {
        /// <summary>
        /// Builds one `AlertData` per entry of `alerts.alerts`, copying scalar flags directly.
        /// Conditions are nested three levels deep in the alert's Conditions setting: a list of
        /// groups, each a list of conditions, each a list of named items. Conditions store column
        /// positions, so each is resolved against `columns` into a `ColumnBaseInformation` (key,
        /// base type, header, custom flag).
        /// </summary>
        public List<AlertData> GetAletrsData()
        { 
            List<AlertData> toSerrializeAlerts = new List<AlertData>();
            foreach (var alert in alerts.alerts) 
            {
                AlertData data = new AlertData()
                {
                    Columns = GetColumnsInformation(),
                    Name = alert.Name,
                    Groups = new List<ConditionGroup>(),
                    IsColoringAlert = alert.IsColoringAlert, 
                    NeedConfirmTrading =  alert.NeedConfirmTrading,
                    RepeatAlertActions = alert.RepeatAlertActions, 
                    RepeatMaxCount = alert.RepeatMaxCount, 
                    RepeatPeriodMinutes = alert.RepeatPeriodMinutes, 
                    Expire = alert.Expire, 
                    ExpiryTime = alert.ExpiryTime, 
                    FilterAlert = alert.FilterAlert, 
                    SearchAlert = alert.SearchAlert,
                    ID = alert.UniqueId,
                    Enabled = alert.Enabled
                };
                var st = alert.Settings.GetItemByName(AlertBase.SettingItemNames.Conditions);
                var conditionsNames = st.Value as List<SettingItem>;
                foreach (SettingItem condGroup in conditionsNames)
                {
                    ConditionGroup group = new ConditionGroup();

                    var conds = condGroup.Value as List<SettingItem>;
                    if (conds == null) 
                    {
                        continue;
                    }
                    group.ConditionItems = new List<ConditionItem>();
                    foreach (var condition in conds)
                    {
                        var cond = condition.Value as List<SettingItem>;

                        // The casts require the stored values to be boxed ints; `conditionValue`
                        // is passed on untyped.
                        var coldIndex = (int)cond.GetItemByName(GroupsSetting.ColumnId).Value;
                        var colc2dIndex = (int)cond.GetItemByName(GroupsSetting.Column2Id).Value;
                        var conditionType = (int)cond.GetItemByName(GroupsSetting.TableConditionId).Value;
                        var conditionValue = cond.GetItemByName(GroupsSetting.Value).Value;
                        var c1offset = (int)cond.GetItemByName(GroupsSetting.Column1Offset).Value;
                        var c2offset = (int)cond.GetItemByName(GroupsSetting.Column2Offset).Value;
                        // The first column position is checked only against the upper bound. A
                        // second column position that is negative or too large yields null. For
                        // example, `Column2Id` = -1 gives a condition with no second column.
                        TableColumn column = coldIndex < columns.Count ? columns[coldIndex] : null;
                        TableColumn column2 = colc2dIndex >= 0 && colc2dIndex < columns.Count ? columns[colc2dIndex] : null;

                        if (column != null) 
                        {
                            group.ConditionItems.Add(new ConditionItem()
                            {
                                Column = new ColumnBaseInformation(column.HeaderKey, GetTableBaseType(column.SortRule), column.HeaderText, column.IsCustom), 
                                Column2 = column2 == null ? null : new ColumnBaseInformation(column2.HeaderKey, GetTableBaseType(column2.SortRule), column2.HeaderText, column2.IsCustom), 
                                ConditionType = (TableConditionType)conditionType,
                                ConditionValue = conditionValue, 
                                Column1Offset = c1offset, 
                                Column2Offset = c2offset
                            });
                        }
                    }
                    data.Groups.Add(group);
                }
                // Each alert action is carried over only through its `Settings`, wrapped in an
                // `ActionWrapper`.
                data.Actions = new List<ActionWrapper>();
                foreach (var action in alert.actions)
                {
                    data.Actions.Add(new ActionWrapper(action.Settings));
                }
                toSerrializeAlerts.Add(data);
            }

            return toSerrializeAlerts;
        }

        /// <summary>
        /// Maps the column sort rule to the base type used in `ColumnBaseInformation`. `Text` and
        /// every unlisted rule both map to `String`.
        /// </summary>
        private TableBaseType GetTableBaseType(AdvancedDataGridViewTextBoxColumnSortRule rule) 
        {
            switch (rule)
            { 
                case AdvancedDataGridViewTextBoxColumnSortRule.Numeric:
                    return TableBaseType.Numeric;
                case AdvancedDataGridViewTextBoxColumnSortRule.Date:
                    return TableBaseType.DateTime;
                case AdvancedDataGridViewTextBoxColumnSortRule.Text:
                    return TableBaseType.String;
                default:
                    return TableBaseType.String;
            }
        }

        public string GetHeaderText()
        {
            try
            {
                string text = GroupsSetting.HeaderDefault;
                int indexCount = rowsLocker.Count;
                text = GroupsSetting.HeaderPrefix + indexCount.ToString() + GroupsSetting.HeaderSuffix;

                int rIndex = GetRowsCount(TableRowType.CountFiltered);

                text = GroupsSetting.HeaderPrefix + rIndex.ToString() + GroupsSetting.HeaderSuffix;

                bool filterAlertEnabled = filterAlert != null && filterAlert.Enabled;
                bool searchAlertEnabled = searchAlert != null && searchAlert.Enabled;
                bool alert = filterAlertEnabled || searchAlertEnabled;
                string extendedText = GroupsSetting.HeaderPrefix + (rIndex.ToString() + GroupsSetting.HeaderSeparator +  rowsLocker.Count.ToString()).ToString() + GroupsSetting.HeaderSuffix;
                return alert ? extendedText : text;

            }
            catch 
            {

            }
            return string.Empty;
        }

        /// <summary>
        /// Removes every selected item by id, then clears the selection and marks the render
        /// context dirty so the next frame redraws. Exceptions are logged and not rethrown.
        /// </summary>
        public void RemoveSelectedItems()
        {
            try
            {
                // An empty selection returns before `SuspendDrawing` or the dirty flag is touched.
                if (selectedItemIds.Count == 0)
                {
                    return;
                }
                // Drawing is suspended for the whole removal loop and switched back on before the
                // selection list is cleared.
                SuspendDrawing = true;
                for (int index = 0; index < selectedItemIds.Count; index++)
                {
                    RemoveItem(selectedItemIds[index]);
                }
                SuspendDrawing = false;
                selectedItemIds.Clear();
                RenderContext.IsDirty = true;
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// Calls `SaveGroupsState` first so `groupsState` holds the current expansion of each
        /// group. It then emits one hidden boolean item per group name. It returns null when there
        /// is no state, and the `Settings` getter then leaves out the `LastGroupState` group.
        /// </summary>
        private IList<SettingItem> GetGroupsStateItems()
        {
            SaveGroupsState();
            if (groupsState == null)
            {
                return null;
            }

            var list = new List<SettingItem>();
            foreach (var kv in groupsState) 
            {
                list.Add(new SettingItemBoolean(kv.Key, kv.Value, 0));
            }
            return list;
        }

        /// <summary>
        /// The getter always builds a fresh tree; the setter accepts any subset of it. Names from
        /// `GroupsSetting` are the keys on both sides, so a key renamed on one side stops
        /// round-tripping.
        /// </summary>
        public virtual IList<SettingItem> Settings
        {
            get
            {
                IList<SettingItem> SettingItems = new List<SettingItem>();

                // Each option's value is the integer of a `TableGridType`; the setter casts the
                // chosen `SelectItem` value back to the enum.
                var showGridsValues = new List<SelectItem>()
                {
                    new SelectItem(loc._(GroupsSetting.Horizontal), (int)TableGridType.HorizontalOnly),
                    new SelectItem(loc._(GroupsSetting.Vertical), (int)TableGridType.VerticalOnly),
                    new SelectItem(loc._(GroupsSetting.Both), (int)TableGridType.Both),
                    new SelectItem(loc._(GroupsSetting.All), (int)TableGridType.None)
                };

                var lineSpacings = new List<SelectItem>()
                {
                    new SelectItem(loc._(GroupsSetting.Normal), (int)TableLineSpacing.Normal),
                    new SelectItem(loc._(GroupsSetting.Narrow), (int)TableLineSpacing.Narrow),
                    new SelectItem(loc._(GroupsSetting.extended), (int)TableLineSpacing.Wide)
                };

                string refToCondition = GroupsSetting.ShowGrid;
                // Ties the enablement of the grid colour item to the `ShowGrid` selector. It lists
                // the three grid options whose value is not `TableGridType.None`.
                SettingItemRelationEnability fontRelation =  new SettingItemRelationEnability(refToCondition,showGridsValues.Where(s=>(int)s.Value != (int)TableGridType.None).ToArray());

                // General options use `SortIndex` to fix their display order. `HederUnderlying`
                // and `FGroupIndex` are hidden, so their values are saved and restored without
                // being shown. Auto-size, auto-sort and unit items are shown only when the
                // matching `Allow` flag is set.
                SettingItems.Add(
                    new SettingItemGroup(
                        GroupsSetting.GeneralSettings,
                        new List<SettingItem>()
                        {

                            new SettingItemFont(GroupsSetting.Font, Font, 0)
                            {
                                Text = loc._(GroupsSetting.Font),
                                SortIndex = 0,
                            },
                            new SettingItemSelectorLocalized(GroupsSetting.LineSpacing,
                                lineSpacings.GetItemByValue((int)this.LineSpacing),
                                lineSpacings,
                                0)
                            {
                                Text = loc._(GroupsSetting.LineSpacingText),
                                SortIndex = 2,
                            },
                            new SettingItemSelectorLocalized(GroupsSetting.ShowGrid,
                                showGridsValues.GetItemByValue((int)ShowGrid),
                                showGridsValues,
                                0)
                            {
                                Text = loc._(GroupsSetting.ShowGridText),  
                                SortIndex = 10,
                            },
                            new SettingItemColor(GroupsSetting.GridColor, GridColor,0)
                            {
                                Text = loc._(GroupsSetting.GridColorText),
                                Relation = fontRelation,
                                SortIndex = 11,
                            },
                            new SettingItemBoolean(GroupsSetting.HederUnderlying, this.Asc,0)
                            {
                                Text = loc._(GroupsSetting.HederUnderlyingText),
                                SortIndex = 20,
                                VisibilityMode = VisibilityMode.Hidden,
                            },
                            new SettingItemBoolean(GroupsSetting.AutoSizeColumns, this.Autosize, 0)
                            {
                                Text = loc._(GroupsSetting.AutoSizeColumnsText),
                                SortIndex = 30,
                                VisibilityMode = AllowAutoSize? VisibilityMode.Enabled: VisibilityMode.Hidden,
                            },

                            new SettingItemBoolean(GroupsSetting.AutoSort, this.AutoSort,0)
                            {
                                Text = loc._(GroupsSetting.AutoSortText),
                                SortIndex = 40,
                                VisibilityMode = AllowAutoSort? VisibilityMode.Enabled : VisibilityMode.Hidden,
                            },

                            new SettingItemBoolean(GroupsSetting.ShowUnit, this.ShowUnit,0)
                            {
                                Text = loc._(GroupsSetting.ShowUnitText),
                                SortIndex = 45,
                                VisibilityMode = AllowShowUnit? VisibilityMode.Enabled : VisibilityMode.Hidden,
                            },

                            new SettingItemBoolean(GroupsSetting.UseSticking, UseSticking,0)
                            {
                                Text = loc._(GroupsSetting.UseStickingText),
                                SortIndex = 50,
                            },

                            new SettingItemInteger(GroupsSetting.FGroupIndex, this.fGroupIndex,0)
                            {
                                VisibilityMode = VisibilityMode.Hidden,
                            }
                        },
                        0));

                // One group per column, ordered by `DisplayIndex` and keyed by `HeaderKey`, holds
                // the column's own `Settings`. A header that is null, empty or whitespace falls
                // back to a localized default name. Hidden columns stay in the tree but are not
                // displayed.
                var columnsSettings = new List<SettingItem>();
                foreach (TableColumn column in columns.OrderBy(c => c.DisplayIndex))
                {

                    columnsSettings.Add(
                        new SettingItemGroup(column.HeaderKey, 
                            column.Settings,
                            column.DisplayIndex)
                        {
                            Text = (column.HeaderText == null || string.IsNullOrEmpty(column.HeaderText.Trim()))? loc._(GroupsSetting.SettingName) : column.HeaderText,
                            VisibilityMode = column.Hidden? VisibilityMode.Hidden : VisibilityMode.Enabled,
                        });
                } 

                SettingItems.Add(new SettingItemGroup(GroupsSetting.Columns, columnsSettings, 0)
                {
                    Text = loc._(GroupsSetting.Columns)
                });

                // This local holds the items from `GetGroupsStateItems`, not the `groupsState`
                // field.
                var groupsState = GetGroupsStateItems();
                if (groupsState != null) 
                {
                    SettingItems.Add(new SettingItemGroup(GroupsSetting.LastGroupState, groupsState, 0) 
                    {
                        VisibilityMode = VisibilityMode.Hidden,
                    });
                }

                // The sort index is stored as a hidden item so it survives a save and load.
                SettingItems.Add(
                    new SettingItemInteger(GroupsSetting.SortIndex, this.SortIndex, 0)
                    {
                        VisibilityMode = VisibilityMode.Hidden,
                    });
                  
                return SettingItems;
            }

            // `SettingsHolder` wraps the incoming list for lookup by name. Every key is optional,
            // so a partial list changes only the values it contains. The casts below expect the
            // types the getter writes (bool, `SelectItem`, `Color`, int); any other type throws
            // `InvalidCastException`.
            set
            {
                SettingItem sItem = null;
                var settings = new SettingsHolder(value);

                if (settings.TryGetValue(GroupsSetting.GeneralSettings, out var generalSettingItem))
                {
                    var generalSettings = new SettingsHolder(generalSettingItem.Value as IList<SettingItem>);
                    // Besides the text font, `GlyphsFont` is rebuilt from the icon font family at
                    // the new size so glyphs scale with the text.
                    if (generalSettings.TryGetValue(GroupsSetting.Font, out sItem) && sItem.Value is Font newFont) 
                    {
                        Font = newFont;
                        GlyphsFont = new Font(Resources.Fonts.IconsFont9.FontFamily, Font.Size);
                    }

                    if (generalSettings.TryGetValue(GroupsSetting.HederUnderlying, out sItem))
                    {
                        Asc = (bool)sItem.Value;
                    }

                    if (generalSettings.TryGetValue(GroupsSetting.AutoSizeColumns, out sItem))
                    {
                        Autosize = (bool)sItem.Value;
                    }

                    if (generalSettings.TryGetValue(GroupsSetting.AutoSort, out sItem))
                    {
                        AutoSort = (bool)sItem.Value;
                    }

                    if (generalSettings.TryGetValue(GroupsSetting.ShowUnit, out sItem))
                    {
                        ShowUnit = (bool)sItem.Value;
                    }

                    if (generalSettings.TryGetValue(GroupsSetting.ShowGrid, out sItem))
                    {
                        // The selector's value is the chosen `SelectItem`, whose `Value` is the
                        // enum integer set in the getter's option list.
                        ShowGrid = (TableGridType)((SelectItem)sItem.Value).Value;
                    }

                    if (generalSettings.TryGetValue(GroupsSetting.LineSpacing, out sItem))
                    {
                        LineSpacing = (TableLineSpacing)((SelectItem)sItem.Value).Value;
                    }

                    if (generalSettings.TryGetValue(GroupsSetting.GridColor, out sItem))
                    {
                        GridColor = (Color)sItem.Value;
                    }

                    if (generalSettings.TryGetValue(GroupsSetting.UseSticking, out sItem))
                    {
                        UseSticking = (bool)sItem.Value;
                    }

                    if (generalSettings.TryGetValue(GroupsSetting.FGroupIndex, out sItem))
                    {
                        this.fGroupIndex = (int)sItem.Value;
                    }
                }
                // Column groups are matched to columns by `HeaderKey`; keys with no matching
                // column are ignored. `ColorColumns` runs once, after all column settings are
                // assigned.
                if (settings.TryGetValue(GroupsSetting.Columns, out var columnsItem))
                {
                    var columnsSettings = new SettingsHolder(columnsItem.Value as IList<SettingItem>);

                    foreach (var row in columnsSettings)
                    {
                        var column = columns.FirstOrDefault(c => c.HeaderKey == row.Key);
                        if (column != null)
                        {
                            column.Settings = row.Value.Value as IList<SettingItem>;
                        }
                    }
                    ColorColumns();
                }

                // Saved expansion states are merged into `groupsState`, which is created if null.
                // Group names absent from the list keep their current value. `SetGroupsState` then
                // applies the merged map.
                if (settings.TryGetValue(GroupsSetting.LastGroupState, out sItem))
                {
                    var gr_sItem = sItem as SettingItemGroup;
                    if (gr_sItem != null)
                    {
                        var gr_sItem_list = gr_sItem.Value as List<SettingItem>;
                        if (gr_sItem_list == null) 
                        {
                            // If the group's value is not a `List<SettingItem>`, the setter
                            // returns here. The sort index and the refresh calls below are then
                            // skipped.
                            return;
                        }
                        if (groupsState == null) 
                        {
                            groupsState = new Dictionary<string, bool>();
                        }
                        foreach (var item in gr_sItem_list)
                        {
                            groupsState[item.Name] = (bool)item.Value;
                        }
                        this.SetGroupsState();
                    }
                }

                // The sort index is assigned through the property; the bound check then reads the
                // `sortIndex` field.
                if (settings.TryGetValue(GroupsSetting.SortIndex, out sItem))
                {
                    SortIndex = (int)sItem.Value;
                }

                // A sort index at or past the column count is reset to 1. For example, with 5
                // columns a saved index of 7 becomes 1.
                if (sortIndex >= columns.Count) 
                { 
                    sortIndex = 1;
                }

                // These refresh steps run after every value above is applied, whether or not any
                // key was present. They rebuild force-update columns, sorted columns and the
                // header menu, then regroup and re-sort the rows.
                UpdateForceUpdateColumns();

                UpdateSortedColumns();

                UpdateHeaderContextMenu();

                Regroup();

                Resort();
            }
        }

        /// <summary>
        /// Rebuilt on every read, in this order: a grouping submenu with collapse/expand entries
        /// and a separator, a columns submenu, a create-alert entry, and a settings entry. Each
        /// part appears only when its own flag allows it.
        /// </summary>
        protected override IEnumerable<NativeMenuItem> CommonMenuItems
        {
            get
            {
                List<NativeMenuItem> menuItems = new List<NativeMenuItem>();

                if (AllowGroupContextMenu) 
                {
                    NativeMenuItem gItem = new NativeMenuItem
                    {
                        Text = loc._(GroupsSetting.GroupingBy),
                        ClickType = NativeMenuClickType.Close,
                    };

                    gItem.Items = new List<NativeMenuItem>();

                    foreach (var column in columns)
                    {
                        // Only non-custom columns that allow grouping are offered. `Tag` carries
                        // `column.Index` for the click handler, and the entry matching
                        // `GroupIndex` is shown checked.
                        if ((!column.IsCustom) && column.AllowGrouping)
                        {
                            gItem.Items.Add(new NativeMenuItem()
                            {
                                Text = column.HeaderText,
                                IsCheckable = true,
                                Checked = (GroupIndex == column.Index),
                                Action = GroupContextMenuItemHandler,
                                Tag = column.Index
                            });
                        }
                    }

                    // The grouping submenu and its trailing separator are added only when at least
                    // one column is eligible.
                    if (gItem.Items.Count > 0)
                    {
                        menuItems.Add(gItem);


                        // A `GroupIndex` of -1 means no grouping, so collapse and expand are
                        // offered only while grouped. Their `Enabled` state is computed when the
                        // menu is built. Collapse is enabled if some group row is expanded, expand
                        // if some row is collapsed.
                        if (GroupIndex != -1)
                        {
                            NativeMenuItem collapse = new NativeMenuItem
                            {
                                Text = loc._(GroupsSetting.CollapseAll),
                                Enabled = groupRows.Values.FirstOrDefault(gr => gr.Expanded) != null,
                                Action = (i) =>
                                {
                                    foreach (TableGroupRow row in groupRows.Values)
                                    {
                                        if (row.Expanded)
                                        {
                                            row.Collapse();
                                        }
                                    }
                                    // After the group rows change state, the rows are regrouped
                                    // and all items updated so the display matches.
                                    Regroup();
                                    UpdateAllItems();
                                },
                            };
                            menuItems.Add(collapse);

                            NativeMenuItem expand = new NativeMenuItem
                            {
                                Text = loc._(GroupsSetting.ExpandAll),
                                Enabled = groupRows.Values.FirstOrDefault(gr => !gr.Expanded) != null,
                                Action = (i) =>
                                {
                                    foreach (TableGroupRow row in groupRows.Values)
                                    {
                                        if (!row.Expanded)
                                        {
                                            row.Expand();
                                        }
                                    }
                                    Regroup();
                                    UpdateAllItems();
                                },
                            };
                            menuItems.Add(expand);
                        }
                        menuItems.Add(new NativeMenuSeparator());
                    }
                }

                if (AllowHeaderContextMenu)
                {
                    NativeMenuItem hItem = new NativeMenuItem
                    {
                        Text = loc._(GroupsSetting.ColumnsMenu),
                        ClickType = NativeMenuClickType.Close,
                    };

                    // The columns submenu is filled from the items of `HeaderContextMenu`.
                    hItem.Items = new List<NativeMenuItem>();
                    menuItems.Add(hItem);
                    foreach (var item in HeaderContextMenu.Items)
                    {
                        hItem.Items.Add(item);
                    }

                }

                if (ShowCreatePanelContextMenu) 
                {
                    menuItems.Add(CreateAlertMenuItem());
                }


                // The settings entry shares the `AllowHeaderContextMenu` flag with the columns
                // submenu but is placed after the create-alert entry.
                if (AllowHeaderContextMenu) 
                {
                    menuItems.Add(new NativeMenuItem
                    {
                        Text = loc._(GroupsSetting.SettingsMenu),
                        ClickType = NativeMenuClickType.Close,
                        Action = (menuItem) =>
                        {
                            OpenSettings();
                        },
                    });
                }
                return menuItems;
            }

        }

        /// <summary>
        /// Toggles grouping by the clicked column. With `GroupIndex` 3, clicking the entry tagged 3
        /// sets -1 (ungrouped), while clicking the entry tagged 5 sets 5. Rows are then regrouped
        /// and refreshed.
        /// </summary>
        private void GroupContextMenuItemHandler(NativeMenuItem menuItem)
        {

            var index = (int)menuItem.Tag;
            if (GroupIndex == index)
            {
                GroupIndex = -1;
            }
            else
            {
                GroupIndex = index;
            }
            Regroup();
            UpdateAllItems();
        }

        /// <summary>
        /// Exports columns in display order, leaving out `Hidden` columns and passing `Visible`
        /// through as a flag. Only visible rows that are not group rows are exported. Each row's
        /// cells follow the same column list, so cell i lines up with header i.
        /// </summary>
        public ExporterData GetExpoprterData()
        {
            var allColumns = columns.OrderBy(c => c.DisplayIndex).ToList();
            var eData = new ExporterData();
            foreach (var column in allColumns) 
            {
                if (!column.Hidden) 
                {
                    eData.Columns.Add(new ExporterColumn()
                    {
                        Header = column.HeaderText,
                        Visible = column.Visible,
                        ColumnValueType = ExporterColumn.ConvertTableToCellValueType(column.SortRule),
                    });
                } 
            }
            foreach (var row in RowsArray)
            {
                if (!row.Visible) { continue; }

                if (row is TableGroupRow) { continue; }

                var erow = new ExporterRow();
                foreach (var column in allColumns)
                {
                    if (!column.Hidden)
                    {
                        // Custom columns compute their cell from the row itself. Other columns
                        // read from the row's item by `column.Index`. Both return a pair of raw
                        // and formatted values.
                        var customCol = column as TableColumnCustom;
                        if (customCol != null)
                        {
                            var cell = customCol.GetCellValue(row, true, true);
                            erow.Cells.Add(new ExporterCell() { Value = cell.Item1, FormattedValue = cell.Item2});
                        }
                        else 
                        {
                            erow.Cells.Add(new ExporterCell() { Value = row.item.GetCellValue(column.Index, true, true).Item1, FormattedValue = row.item.GetCellValue(column.Index, true, true).Item2 });
                        } 
                    }
                }
                eData.Rows.Add(erow);
            }

            return eData;
        }



        /// <summary>
        /// Uses the first selected item and is enabled only when that item has a current symbol.
        /// Only then does it get a submenu of eight quote fields, each opening the create-alert
        /// panel for that symbol.
        /// </summary>
        private NativeMenuItem CreateAlertMenuItem()
        {
            TableItem item = SelectedItems.Count > 0 ? SelectedItems.FirstOrDefault() : null;
            var createAlertItem = new NativeMenuItem
            {
                Text = loc._(GroupsSetting.Compose),
                ClickType = NativeMenuClickType.Classic,
                Enabled = item != null && item.CurrentSymbol != null
            };

            if (createAlertItem.Enabled && item != null)
            {
                createAlertItem.Items = new List<NativeMenuItem>()
                {
                    CreateNotificationMenuItem(GroupsSetting.Ask, GroupsSetting.Ask_Alert, item.CurrentSymbol),
                    CreateNotificationMenuItem(GroupsSetting.AskSize, GroupsSetting.AskSize_Alert, item.CurrentSymbol),
                    CreateNotificationMenuItem(GroupsSetting.Bid, GroupsSetting.Bid_Alert, item.CurrentSymbol),
                    CreateNotificationMenuItem(GroupsSetting.bidSize, GroupsSetting.BidSize_Alert, item.CurrentSymbol),
                    CreateNotificationMenuItem(GroupsSetting.Last, GroupsSetting.Last_Alert, item.CurrentSymbol),
                    CreateNotificationMenuItem(GroupsSetting.Change, GroupsSetting.Change_Alert, item.CurrentSymbol),
                    CreateNotificationMenuItem(GroupsSetting.ChangeP, GroupsSetting.ChangeP_Alert, item.CurrentSymbol),
                    CreateNotificationMenuItem(GroupsSetting.Volume, GroupsSetting.Volume_Alert, item.CurrentSymbol)
                };
            }

            return createAlertItem;
        }
        /// <summary>
        /// The action captures `key` and `symbol`, so each entry opens the panel for the field and
        /// symbol it was built with.
        /// </summary>
        private NativeMenuItem CreateNotificationMenuItem(string text, string key, Symbol symbol)
        {
            return new NativeMenuItem
            {
                Text = loc._(text, key),
                Action = (itemMenu) => { OpenCreateAlertPanel(key, symbol); }
            };
        }
    }
}
