/*
 * Shows the risk rule assignments held by Core.Instance.RiskManager as table rows, with a toolbar
 * to add a template, create an assignment and pick a template from a menu. Every edit is handed to
 * another plugin through Application.Instance.SendCommand. That plugin gets the object to edit and
 * a callback, and the callback writes the result back through the risk manager; on success the
 * table is rebuilt from the manager's current assignments. Initialize must run before Localize,
 * Populate or Dispose, because it creates the toolbar items those methods touch. Keys collected in
 * OnKeyUp are passed to the risk manager as bytes by the async timer after 500 ms with no new key.
 */
namespace RiskManagementPanel
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Abstractions.Misc;
    using TradingPlatform.BusinessLayer.RiskManagement;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Renderers.Table;
    using TradingPlatform.PresentationLayer.Renderers.Toolbar;

    public class RiskManagementPanel : TablePlugin
    {
        /// <summary>
        /// Toolbar across the top of the panel; OnLayoutUpdated keeps it 30 px high, and the table
        /// is offset by the same amount.
        /// </summary>
        private ToolBarRenderer toolBarRenderer;
        private ToolBarRendererButtonItem addTemplateToolbarItem;
        private ToolBarRendererButtonItem assignButton;
        private ToolBarRendererButtonItem templatesButton;
        /// <summary>
        /// Time of day (UTC) of the latest key-up; CheckInputKeys compares it with the current time
        /// to detect a pause in typing.
        /// </summary>
        private TimeSpan lastKeyInputTime;
        /// <summary>
        /// Keys received since the last flush, in arrival order; CheckInputKeys empties it after
        /// each flush.
        /// </summary>
        private readonly List<NativeKey> keysCombination = new List<NativeKey>();

        /// <summary>
        /// Возвращает информацию о плагине.
        /// </summary>
        /// <returns>Информация о плагине.</returns>
        public static PluginInfo GetInfo()
        {
            // Plugin descriptor: no settings dialog, a scalable panel window centred on its
            // parent, and the ALLOW_MANUAL_CREATION flag set to true.
            return new PluginInfo
            {
                Name = "RiskManagementPanel",
                Title = loc.key("Risk management (Beta)"),
                Group = PluginGroup.Risk,
                ShortName = "RM",
                AllowSettings = false,
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Panel)
                {
                    ResizeMode = NativeResizeMode.Scalable,
                    HeaderVisible = true,
                    BrowserUsageType = BrowserUsageType.Responsive,
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.ParentCenter,
                    AllowMaximizeButton = true
                },
                CustomProperties = new Dictionary<string, object>
                {
                    { "ALLOW_MANUAL_CREATION", true }
                }
            };
        }

        /// <summary>
        /// Three units wide by two units high, so a unit of 100 by 100 gives a 300 by 200 window.
        /// </summary>
        public override Size DefaultSize => new(UnitSize.Width * 3, UnitSize.Height * 2);

        /// <summary>
        /// Row type the base table plugin is told about; the actual rows are built from assignments
        /// in AddRow.
        /// </summary>
        protected override TableItem AssociatedTableItem => new RiskManagementTableItem();

        public override void Initialize()
        {
            base.Initialize();

            // Инициализация внутренних компонентов
            this.toolBarRenderer = new ToolBarRenderer(Window);
            this.toolBarRenderer.Initialize();
            this.toolBarRenderer.Layout.VerticalAlignment = NativeVerticalAlignment.Top;
            this.toolBarRenderer.PlacingType = ToolBarRendererPlacingType.Horizontal;
            this.toolBarRenderer.Padding = new NativeThickness(3, 3, 3, 0);

            // Icon-only button with a fixed 20 by 20 size; its text is assigned later in Localize,
            // not here.
            this.toolBarRenderer.AddItem(this.addTemplateToolbarItem = new ToolBarRendererButtonItem
            {
                Width = 20,
                Height = 20,
                Padding = 5,
                Mode = ToolBarRendererImageButtonItemMode.Glyph,
                Glyph = "\uE914",
            });
            this.addTemplateToolbarItem.OnMouseClick += this.AddTemplateOnMouseClick;

            // Assign and Templates start visible, but UpdateButtonsEnable disables both while the
            // manager has no plans.
            this.toolBarRenderer.AddItem(this.assignButton = new ToolBarRendererButtonItem
            {
                Width = 105,
                Height = 20,
                TextCorrectionY = -2,
                Padding = 5,
                ContentType = ToolBarRendererButtonItemContentType.Text,
                Visible = true,
            });
            this.assignButton.OnMouseClick += this.AssignButtonOnOnMouseClick;

            this.toolBarRenderer.AddItem(this.templatesButton = new ToolBarRendererButtonItem
            {
                Width = 120,
                Height = 20,
                TextCorrectionY = -2,
                Padding = 5,
                ContentType = ToolBarRendererButtonItemContentType.Text,
                Visible = true,
            });
            this.templatesButton.OnMouseClick += this.TemplatesButtonOnOnMouseClick;

            // Plan changes refresh both the button state and the rows; the handler is detached
            // again in Dispose.
            Core.Instance.RiskManager.RiskPlansChanged += this.On_RiskPlansChanged;

            #region Таблица

            // Glyph, message and hint the table shows while it has no rows, for example when the
            // manager has no assignments.
            this.table.NoDataGlyph = "\uE903";
            this.table.NoDataMessage = loc._("No assignments yet"); // "Пока нет ни одного назначения"
            this.table.NoDataComment = loc._("Add a risk managment template and assign it to connection or account"); // "Добавьте шаблон риск-менеджмента и привяжите его к подключению или счету"

            // Checkbox edits arrive through AfterEditItem and button presses through
            // AfterButtonItem; both report the column index, which the handlers switch on.
            this.table.AfterEditItem += this.Table_AfterEditItem;
            this.table.AfterButtonItem += this.Table_AfterButtonItem;

            #endregion Таблица

            // Sets the starting enabled state from the current plan list, because RiskPlansChanged
            // only reports later changes.
            this.UpdateButtonsEnable();
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);
            // Rows are filled after the base population has run.
            this.RepopulateTable();
        }

        public override void OnAsyncTimer()
        {
            base.OnAsyncTimer();
            // On each tick, checks whether the pending key sequence has waited long enough to be
            // flushed.
            this.CheckInputKeys();
        }

        private void RepopulateTable()
        {
            // Drawing is suspended while the table is cleared and every assignment is re-added,
            // then resumed; with no assignments the table stays empty and shows the no-data text.
            this.table.SuspendDrawing = true;
            this.table.ClearAll();

            foreach (RiskRulesAssignment assignment in Core.Instance.RiskManager.RiskRulesAssignments)
                this.AddRow(assignment);

            this.table.SuspendDrawing = false;
        }

        private void AddRow(RiskRulesAssignment assignment)
        {
            // The cell indices below are fixed and must match the switch cases in
            // Table_AfterEditItem (0) and Table_AfterButtonItem (5, 6, 7); reordering the columns
            // of RiskManagementTableItem means updating both places.
            var row = this.table.AddItem(new RiskManagementTableItem(assignment));

            // Column 0 becomes an editable checkbox; toggling it reaches Table_AfterEditItem case
            // 0, which edits IsActive.
            row.cells[0].ReadOnly = false;
            row.cells[0].QuickTableEditingInfo = new TableEditingInfo
            {
                ControlType = ControlType.CheckBox,
            };

            // Column 5 button opens the assignment screen and saves the result over this
            // assignment.
            row.cells[5].ReadOnly = false;
            row.cells[5].QuickTableEditingInfo = new TableEditingInfo
            {
                ControlType = ControlType.Button,
                OnlyImageForButton = true,
                ButtonGlyph = "\uE95C",
            };

            // Column 6 button opens the same screen with a copy, but the result is added as a
            // further assignment, not saved over this one.
            row.cells[6].ReadOnly = false;
            row.cells[6].QuickTableEditingInfo = new TableEditingInfo
            {
                ControlType = ControlType.Button,
                OnlyImageForButton = true,
                ButtonGlyph = "\uE950",
            };

            // Column 7 button asks for confirmation and then deletes the assignment.
            row.cells[7].ReadOnly = false;
            row.cells[7].QuickTableEditingInfo = new TableEditingInfo
            {
                ControlType = ControlType.Button,
                OnlyImageForButton = true,
                ButtonGlyph = "\uE907",
            };
        }

        public override void Localize()
        {
            // Captions are set here rather than in Initialize, so every toolbar text comes from
            // the loc lookup.
            this.addTemplateToolbarItem.Text = loc._("Add template");
            this.assignButton.Text = loc._("Assign");
            this.templatesButton.Text = loc._("Templates");
        }

        /// <summary>
        /// Вызывается при изменении размера какого-либо элемента.
        /// </summary>
        protected override void OnLayoutUpdated()
        {
            base.OnLayoutUpdated();

            if (this.table != null)
            {
                // When the toolbar is shown, the table is pushed down by the toolbar's 30 px
                // height; for example, a top non-client margin of 10 gives the table a top margin
                // of 40. Otherwise the table starts right at the non-client margin.
                this.table.Layout.Margin = this.NonClientMargin.AddTop(this.ShowToolBar ? 30 : 0);
            }

            if (this.toolBarRenderer != null)
            {
                // The toolbar sits at the top, inside the same non-client margin, at a fixed 30 px
                // height.
                this.toolBarRenderer.Layout.Margin = this.NonClientMargin;
                this.toolBarRenderer.Layout.VerticalAlignment = NativeVerticalAlignment.Top;
                this.toolBarRenderer.Layout.Height = 30;
            }
        }

        #region Обработка кнопки добавления нового шаблона

        private void AddTemplateOnMouseClick(ToolBarRendererBaseItem a)
        {
            // Opens the template settings screen with a fresh default plan; this panel does not
            // add the plan itself, and its own lists change only when RiskPlansChanged fires.
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = "RiskRuleContaineTemplateSettingsScreen",
                Parameters = new PluginParameters()
                    .Add("TITLE", loc._("Risk template new"))
                    .Add("PARAMETER", RiskRulesPlan.CreateDefault())
            });
        }

        #endregion Обработка кнопки добавления нового шаблона

        #region Обработка кнопки выбора шаблона для подключения

        private void TemplatesButtonOnOnMouseClick(ToolBarRendererBaseItem a)
        {
            // Builds the menu from the plans that exist at click time; AddRange is skipped when
            // there are none, and the empty menu is still sent.
            var menu = new NativeContextMenu();
            var menuItems = this.GetTemplatesMenuItems();
            if (menuItems.Any())
            {
                menu.Items.AddRange(menuItems);
            }

            // Converts the bottom-left corner of the Templates button from toolbar coordinates to
            // screen coordinates, so the menu opens directly below the button.
            var point = this.toolBarRenderer.PointToScreen(
                this.templatesButton.ClientRectangle.X,
                this.templatesButton.ClientRectangle.Bottom);
            menu.Position = point;

            // The menu is not shown here; it is passed as PARAMETER to the context menu plugin,
            // which displays it.
            var parameters = new PluginParameters("PARAMETER", menu);
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = "ContextMenuPlugin",
                Parameters = parameters
            });
        }

        private NativeMenuItem[] GetTemplatesMenuItems()
        {
            // Each item keeps only the plan Id in Tag; the click action casts it back to string
            // and looks the plan up again, so a plan removed since the menu opened is quietly
            // ignored by OpenTemplateSettings.
            return Core.Instance.RiskManager.RiskRulesPlans.Select(rc => new NativeMenuItem
            {
                Text = rc.Name,
                Tag = rc.Id,
                Action = i => this.OpenTemplateSettings((string)i.Tag)
            }).ToArray();
        }

        private void OpenTemplateSettings(string id)
        {
            RiskRulesPlan template;
            // An unknown id ends the call with no message.
            if (!Core.Instance.RiskManager.TryGetRiskRulesPlan(id, out template))
                return;

            // The settings screen receives a clone, not the plan instance registered in the
            // manager.
            RiskRulesPlan copyPlan = (RiskRulesPlan)template.Clone();
            // The plan counts as locked if any assignment using it has a blocked container, and
            // the blocking start time comes from the first such assignment. For example, if two
            // assignments use the plan and only the second is blocked, isLocked is true and the
            // time comes from the second. With none blocked, the values are false and null.
            bool isLocked = Core.Instance.RiskManager.RiskRulesAssignments.Any(a => a.ContainerId == id && a.Container.IsBlocked);
            DateTime? startBlockingTimeUTC = Core.Instance.RiskManager.RiskRulesAssignments.FirstOrDefault(a => a.ContainerId == id && a.Container.IsBlocked)?.Container.StartBlockingTimeUTC;
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = "RiskRuleContaineTemplateSettingsScreen",
                Parameters = new PluginParameters()
                    .Add("TITLE", loc._("Risk template edit"))
                    .Add("PARAMETER", copyPlan)
                    .Add("PARAMETER2", isLocked)
                    .Add("PARAMETER3", startBlockingTimeUTC)
            });
        }

        #endregion Обработка кнопки выбора шаблона для подключения

        #region Обработка создания/редактирования назначения

        private void AssignButtonOnOnMouseClick(ToolBarRendererBaseItem a)
        {
            // The draft assignment defaults to the first plan's Id, or null when there are no
            // plans. PARAMETER2 and PARAMETER3 are functions, so the screen reads the plan and
            // assignment lists when it calls them instead of getting a snapshot. The callback
            // casts the result and passes it to AddAssignment.
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = "AssignmentScreen",
                Parameters = new PluginParameters()
                    .Add("TITLE", loc._("New risk assignment"))
                    .Add("PARAMETER", new RiskRulesAssignment(Core.Instance.RiskManager.RiskRulesPlans.FirstOrDefault()?.Id, null, null, null, null))
                    .Add("PARAMETER2", new Func<RiskRulesPlan[]>(() => Core.Instance.RiskManager.RiskRulesPlans.ToArray()))
                    .Add("PARAMETER3", new Func<RiskRulesAssignment[]>(() => Core.Instance.RiskManager.RiskRulesAssignments.ToArray()))
                    .Add("PARAMETER4", "Plan template")
                    .Add("CALLBACK", new Action<Assignment>(b => this.AddAssignment(b as RiskRulesAssignment)))
            });
        }

        private void AddAssignment(RiskRulesAssignment assignment)
        {
            // The table is rebuilt only when the manager accepts the assignment; a rejection
            // leaves the rows as they are and shows nothing.
            if (Core.Instance.RiskManager.TryAddRiskRulesAssignment(assignment))
                this.RepopulateTable();
        }

        private void EditAssignment(string assignmentId, RiskRulesAssignment newAssignment)
        {
            // assignmentId names the existing assignment that the manager replaces with
            // newAssignment; the rows are rebuilt only on success.
            if (Core.Instance.RiskManager.TryEditRiskRulesAssignment(assignmentId, newAssignment))
                this.RepopulateTable();
        }
        #endregion Обработка создания/редактирования назначения

        #region Обработка событий таблицы

        private void Table_AfterEditItem(object sender, TableItem item, int index, object value, int comboIndex)
        {
            // Ignores rows that are not assignment items or whose data object is not an
            // assignment.
            if (item is not RiskManagementTableItem riskItem || riskItem.DataObject is not RiskRulesAssignment assignment)
                return;

            // While the assignment's container is blocked, every edit is refused with a message,
            // and the manager is never called.
            if (assignment.Container.IsBlocked)
            {
                Application.Instance.Notifications.ShowMessageBox(new MessageBoxParameters
                {
                    Message = loc._("The state of this assignment cannot be changed because its plan settings are locked")
                });
                return;
            }

            switch (index)
            {
                case 0:
                    // Copies the assignment, changing only IsActive to the checkbox value, and
                    // submits it as an edit under the original UniqueId.
                    var newAssignment = new RiskRulesAssignment(assignment, false)
                    {
                        IsActive = (bool)value
                    };
                    this.EditAssignment(assignment.UniqueId, newAssignment);
                    break;
            }
        }

        private void Table_AfterButtonItem(TableItem item, int index)
        {
            if (item is not RiskManagementTableItem riskItem || riskItem.DataObject is not RiskRulesAssignment assignment)
                return;

            if (assignment.Container.IsBlocked)
            {
                Application.Instance.Notifications.ShowMessageBox(new MessageBoxParameters
                {
                    Message = loc._("The state of this assignment cannot be changed because its plan settings are locked")
                });
                return;
            }

            // The cases match the button columns set up in AddRow: 5 edits, 6 adds a copy, 7
            // deletes.
            switch (index)
            {
                case 5:
                    // The callback saves over the original, using the UniqueId captured from the
                    // clicked row rather than anything in the returned object.
                    var newAssignment_1 = new RiskRulesAssignment(assignment, true);
                    Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
                    {
                        Name = "AssignmentScreen",
                        Parameters = new PluginParameters()
                        .Add("TITLE", loc._("Edit risk assignment"))
                        .Add("PARAMETER", newAssignment_1)
                        .Add("PARAMETER2", new Func<RiskRulesPlan[]>(() => Core.Instance.RiskManager.RiskRulesPlans.ToArray()))
                        .Add("PARAMETER3", new Func<RiskRulesAssignment[]>(() => Core.Instance.RiskManager.RiskRulesAssignments.ToArray()))
                        .Add("PARAMETER4", "Plan template")
                        .Add("CALLBACK", new Action<Assignment>(a => this.EditAssignment(assignment.UniqueId, a as RiskRulesAssignment)))
                    });
                    break;
                case 6:
                    // The result goes through AddAssignment, so it is stored alongside the
                    // original instead of replacing it.
                    var newAssignment_2 = new RiskRulesAssignment(assignment, true);
                    Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
                    {
                        Name = "AssignmentScreen",
                        Parameters = new PluginParameters()
                        .Add("TITLE", loc._("Edit risk assignment"))
                        .Add("PARAMETER", newAssignment_2)
                        .Add("PARAMETER2", new Func<RiskRulesPlan[]>(() => Core.Instance.RiskManager.RiskRulesPlans.ToArray()))
                        .Add("PARAMETER3", new Func<RiskRulesAssignment[]>(() => Core.Instance.RiskManager.RiskRulesAssignments.ToArray()))
                        .Add("PARAMETER4", "Plan template")
                        .Add("CALLBACK", new Action<Assignment>(a => this.AddAssignment(a as RiskRulesAssignment)))
                    });
                    break;
                case 7:
                    Application.Instance.Notifications.ShowMessageBox(new MessageBoxParameters
                    {
                        Message = loc._("Are you sure you want to delete the assignment?"),
                        Buttons = MessageBoxButton.YesNo,
                        Callback = (r) =>
                        {
                            // Any answer other than Yes leaves the assignment in place.
                            if (r != MessageBoxResult.Yes)
                                return;

                            // On success only the matching row is dropped; the rest of the table
                            // is not rebuilt.
                            if (Core.Instance.RiskManager.TryRemoveRiskRulesAssignment(assignment.UniqueId))
                                this.RemoveRow(assignment.UniqueId);
                        }
                    });
                    break;
            }
        }

        private void RemoveRow(string assignmentId)
        {
            // SingleOrDefault gives null when no row matches, which returns quietly; it throws if
            // two rows share the same UniqueId.
            var row = this.table.GetRows<RiskManagementTableItem>(i => i.DataObject is RiskRulesAssignment assignment && assignment.UniqueId == assignmentId).SingleOrDefault();
            if (row == null)
                return;

            this.table.RemoveItem(row.item.ItemId);
            // Refreshes the remaining rows after the removal.
            this.table.UpdateAllItems(true);
        }
        #endregion Обработка событий таблицы

        private void On_RiskPlansChanged()
        {
            this.UpdateButtonsEnable();
            this.RepopulateTable();
        }

        private void UpdateButtonsEnable()
        {
            // Both Assign and Templates are disabled whenever the plan list is empty, since each
            // needs at least one plan.
            var canAssign = Core.Instance.RiskManager.RiskRulesPlans.Any();
            this.assignButton.Enabled = canAssign;
            this.templatesButton.Enabled = canAssign;
        }

        #region StateDependency implementations

        public override ConnectionDependency GetConnectionStateDependency()
        {
            // The panel depends on the ConnectionId of every assignment, with duplicates kept as
            // they come; a null assignment collection gives an empty array.
            return new ConnectionDependency
            {
                Behavior = ConnectionDependencyBehavior.AllCases,
                DependentConnectionsIds = Core.Instance.RiskManager.RiskRulesAssignments?.Select(a => a.ConnectionId).ToArray() ?? Array.Empty<string>()
            };
        }

        public override void OnConnectionStateChanged(Connection connection, ConnectionStateChangedEventArgs e)
        {
            // Any state change of a dependent connection redraws all rows without rebuilding them
            // from the manager.
            this.table.UpdateAllItems(true);
        }

        #endregion

        #region Обработка кнопок быстрого поиска подключения и счета

        private void CheckInputKeys()
        {
            if (this.keysCombination.Count > 0)
            {
                // Flushes only after at least 500 ms without a key; for example, a last key at
                // 12:00:00.200 and a tick at 12:00:00.800 differ by 600 ms, so the sequence is
                // flushed.
                if ((Core.Instance.TimeUtils.DateTimeUtcNow.TimeOfDay - this.lastKeyInputTime).TotalMilliseconds >= 500)
                {
                    // Each NativeKey is cast to a byte, in the order the keys arrived, and the
                    // whole sequence goes to SetBytes in one call.
                    var keys = this.keysCombination.Select(i => (byte)i).ToArray();
                    Core.Instance.RiskManager.SetBytes(keys);
                    this.keysCombination.Clear();
                }
            }
        }

        public override void OnKeyUp(NativeKeyEventArgs ev)
        {
            this.ProccesKeyUp(ev);
        }

        private void ProccesKeyUp(NativeKeyEventArgs ev)
        {
            // Each key-up is appended and restarts the 500 ms wait, so a sequence is flushed only
            // once typing stops.
            this.keysCombination.Add(ev.Key);
            this.lastKeyInputTime = Core.Instance.TimeUtils.DateTimeUtcNow.TimeOfDay;
        }
        #endregion

        public override void Dispose()
        {
            // Disposes the toolbar and its buttons, then detaches every handler attached in
            // Initialize, before the base cleanup runs.
            this.toolBarRenderer.Dispose();
            assignButton.Dispose();
            templatesButton.Dispose();
            Core.Instance.RiskManager.RiskPlansChanged -= this.On_RiskPlansChanged;
            this.addTemplateToolbarItem.OnMouseClick -= this.AddTemplateOnMouseClick;
            this.templatesButton.OnMouseClick -= this.TemplatesButtonOnOnMouseClick;
            this.assignButton.OnMouseClick -= this.AssignButtonOnOnMouseClick;
            this.table.AfterEditItem -= this.Table_AfterEditItem;
            this.table.AfterButtonItem -= this.Table_AfterButtonItem;
            base.Dispose();
        }
    }
}
