/*
 * Applies the selected theme to the table, reacts to resizing, routes native mouse input into the
 * table's handlers, localizes column headers and merges incoming alert data into the table's own
 * alert rules. OnThemeChanged copies colors from Application.Instance.Themes.SelectedTheme into
 * the table's colors, brushes, pen, per-column value-change colors and button and item styles. It
 * then marks the background buffer dirty, and Render hands back that buffer's image. OnResize and
 * OnMouseWheel end any open edit before they change size or scroll position. SetAlertsData
 * removes, updates or adds entries in alerts.alerts and then reapplies the alert trigger and
 * filter.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Diagnostics.Metrics;
using System.Diagnostics.Tracing;
using System.Drawing;
using System.Linq;
using System.Linq.Expressions;
using System.Runtime.InteropServices;
using System.Security.Policy;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.BusinessLayer.Rtd;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.JsonConverters;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.CustomActions;
namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    /// <summary>
    /// Table contains of header and cells
    /// </summary>
    public partial class Table : BackgroundRenderer, IDisposable, ICustomizable, IColumnDefinitionProvider
    {
        /// <summary>
        /// Event thet invokes when theme changes
        /// </summary>
        public override void OnThemeChanged()
        {
            // The base handler runs first, so every value assigned below overrides whatever it
            // sets for the same members.
            base.OnThemeChanged();
            BackColor = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;

            // Each theme change creates new brush and pen objects, which replace the earlier ones
            // held in these fields.
            brushIndexHover = new SolidBrush(Application.Instance.Themes.SelectedTheme.AccentTextColor);

            // Table, row and alternating-row backgrounds all take SecondaryBackColor, so with this
            // theme mapping alternating rows look the same as ordinary rows.
            TableBackColor = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
            RowBackColor = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
            // The body grid uses PrimaryBackColor while the header grid uses SecondaryBackColor,
            // the reverse of the header and body background colors set here.
            GridColor = Application.Instance.Themes.SelectedTheme.PrimaryBackColor;
            HeaderGridColor = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
            HeaderBackColor = Application.Instance.Themes.SelectedTheme.PrimaryBackColor;
            TotalBackColor = Application.Instance.Themes.SelectedTheme.PrimaryBackColor;
            TextColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
            TotalForeColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
            HeaderTextColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
            // Selected rows pair ActiveTextColor text with an AccentColor background.
            SelectedForeColor = Application.Instance.Themes.SelectedTheme.ActiveTextColor;

            SelectedBackColor = Application.Instance.Themes.SelectedTheme.AccentColor;

            AlternatingRowBackColor = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
            AlternatingRowForeColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;

            // These brushes and the selection pen are rebuilt from the same theme, so they stay in
            // step with the color properties above.
            brushValuesDefault = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryTextColor);
            brushAccentText = new SolidBrush(Application.Instance.Themes.SelectedTheme.AccentTextColor);
            brushBackground = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
            brushIndex = new SolidBrush(Application.Instance.Themes.SelectedTheme.MiddleBackColor);
            penSelection = new Pen(Application.Instance.Themes.SelectedTheme.AccentColor);
            // Only columns present at this moment are updated. Up and down background highlights
            // are reset to Color.Empty, which discards any back color set earlier, and
            // value-change text takes the theme's buy color for rises and its sell color for
            // falls.
            for (int i = 0; i < columns.Count; i++)
            {
                columns[i].ValueDownBackColor = Color.Empty;
                columns[i].ValueUpBackColor = Color.Empty;
                columns[i].ValueDownForeColor = Application.Instance.Themes.SelectedTheme.SellColor;
                columns[i].ValueUpForeColor = Application.Instance.Themes.SelectedTheme.BuyColor;
            }

            // Neutral button style: normal and hover share PrimaryBackColor, and hover only
            // changes the border. The selected states switch to the accent colors.
            btnStyle = new TableButtonItemStyle
            {
                BackGroundColorNormal = Application.Instance.Themes.SelectedTheme.PrimaryBackColor,
                BackGroundColorHover = Application.Instance.Themes.SelectedTheme.PrimaryBackColor,
                BackGroundColorDisabled = Application.Instance.Themes.SelectedTheme.MiddleBackColor,

                BorderColorNormal = Application.Instance.Themes.SelectedTheme.PrimaryBackColor,
                BorderColorHover = Application.Instance.Themes.SelectedTheme.SecondaryTextColor,
                BorderColorDisabled = Application.Instance.Themes.SelectedTheme.MiddleBackColor,

                FontNormal = Application.Instance.Themes.SelectedTheme.PrimaryTextColor,
                FontHovered = Application.Instance.Themes.SelectedTheme.PrimaryTextColor,
                FontDisabled = Application.Instance.Themes.SelectedTheme.SecondaryTextColor,

                SelectedBackGroundColorNormal = Application.Instance.Themes.SelectedTheme.AccentColor,
                SelectedBackGroundColorHover = Application.Instance.Themes.SelectedTheme.AccentColor,
                SelectedBackGroundColorDisabled = Application.Instance.Themes.SelectedTheme.AccentColor,

                SelectedBorderColorNormal = Application.Instance.Themes.SelectedTheme.AccentHoverColor,
                SelectedBorderColorHover = Application.Instance.Themes.SelectedTheme.ContextMenuTextColor,
                SelectedBorderColorDisabled = Application.Instance.Themes.SelectedTheme.AccentHoverColor,

                SelectedFontNormal = Application.Instance.Themes.SelectedTheme.ContextMenuTextColor,
                SelectedFontHovered = Application.Instance.Themes.SelectedTheme.ContextMenuTextColor,
                SelectedFontDisabled = Application.Instance.Themes.SelectedTheme.AccentHoverColor
            };

            // Color.FromArgb(125, c) keeps the RGB of c with alpha 125 out of 255, about 49
            // percent opaque, so every selected state of a buy button is a half-transparent
            // version of the normal colors.
            buyBtnStyle = new TableButtonItemStyle
            {
                BackGroundColorNormal = Application.Instance.Themes.SelectedTheme.BuyColor,
                BackGroundColorHover = Application.Instance.Themes.SelectedTheme.BuyHoverColor,
                BackGroundColorDisabled = Application.Instance.Themes.SelectedTheme.SecondaryBackColor,

                BorderColorNormal = Application.Instance.Themes.SelectedTheme.BuyColor,
                BorderColorHover = Application.Instance.Themes.SelectedTheme.BuyHoverColor,
                BorderColorDisabled = Application.Instance.Themes.SelectedTheme.SecondaryBackColor,

                FontNormal = Application.Instance.Themes.SelectedTheme.SecondaryBackColor,
                FontHovered = Application.Instance.Themes.SelectedTheme.SecondaryBackColor,
                FontDisabled = Application.Instance.Themes.SelectedTheme.PrimaryBackColor,

                SelectedBackGroundColorNormal = Color.FromArgb(125, Application.Instance.Themes.SelectedTheme.BuyColor),
                SelectedBackGroundColorHover = Color.FromArgb(125, Application.Instance.Themes.SelectedTheme.BuyHoverColor),
                SelectedBackGroundColorDisabled = Color.FromArgb(125, Application.Instance.Themes.SelectedTheme.SecondaryBackColor),

                SelectedBorderColorNormal = Color.FromArgb(125, Application.Instance.Themes.SelectedTheme.BuyColor),
                SelectedBorderColorHover = Color.FromArgb(125, Application.Instance.Themes.SelectedTheme.BuyHoverColor),
                SelectedBorderColorDisabled = Color.FromArgb(125, Application.Instance.Themes.SelectedTheme.SecondaryBackColor),

                SelectedFontNormal = Application.Instance.Themes.SelectedTheme.SecondaryBackColor,
                SelectedFontHovered = Application.Instance.Themes.SelectedTheme.SecondaryBackColor,
                SelectedFontDisabled = Application.Instance.Themes.SelectedTheme.PrimaryBackColor
            };

            // Mirrors the buy style state for state, with the sell colors in place of the buy
            // colors.
            sellBtnStyle = new TableButtonItemStyle
            {
                BackGroundColorNormal = Application.Instance.Themes.SelectedTheme.SellColor,
                BackGroundColorHover = Application.Instance.Themes.SelectedTheme.SellHoverColor,
                BackGroundColorDisabled = Application.Instance.Themes.SelectedTheme.SecondaryBackColor,

                BorderColorNormal = Application.Instance.Themes.SelectedTheme.SellColor,
                BorderColorHover = Application.Instance.Themes.SelectedTheme.SellHoverColor,
                BorderColorDisabled = Application.Instance.Themes.SelectedTheme.SecondaryBackColor,

                FontNormal = Application.Instance.Themes.SelectedTheme.SecondaryBackColor,
                FontHovered = Application.Instance.Themes.SelectedTheme.SecondaryBackColor,
                FontDisabled = Application.Instance.Themes.SelectedTheme.PrimaryBackColor,

                SelectedBackGroundColorNormal = Color.FromArgb(125, Application.Instance.Themes.SelectedTheme.SellColor),
                SelectedBackGroundColorHover = Color.FromArgb(125, Application.Instance.Themes.SelectedTheme.SellHoverColor),
                SelectedBackGroundColorDisabled = Color.FromArgb(125, Application.Instance.Themes.SelectedTheme.SecondaryBackColor),

                SelectedBorderColorNormal = Color.FromArgb(125, Application.Instance.Themes.SelectedTheme.SellColor),
                SelectedBorderColorHover = Color.FromArgb(125, Application.Instance.Themes.SelectedTheme.SellHoverColor),
                SelectedBorderColorDisabled = Color.FromArgb(125, Application.Instance.Themes.SelectedTheme.SecondaryBackColor),

                SelectedFontNormal = Application.Instance.Themes.SelectedTheme.SecondaryBackColor,
                SelectedFontHovered = Application.Instance.Themes.SelectedTheme.SecondaryBackColor,
                SelectedFontDisabled = Application.Instance.Themes.SelectedTheme.PrimaryBackColor
            };

            // Unlike the buy and sell styles, the normal state is already half transparent (alpha
            // 125) and only hover uses the opaque WarningColor.
            warningBtnStyle = new TableButtonItemStyle
            {
                BackGroundColorNormal = Color.FromArgb(125, Application.Instance.Themes.SelectedTheme.WarningColor),
                BackGroundColorHover = Application.Instance.Themes.SelectedTheme.WarningColor,
                BackGroundColorDisabled = Application.Instance.Themes.SelectedTheme.SecondaryBackColor,

                BorderColorNormal = Color.FromArgb(125, Application.Instance.Themes.SelectedTheme.WarningColor),
                BorderColorHover = Application.Instance.Themes.SelectedTheme.WarningColor,
                BorderColorDisabled = Application.Instance.Themes.SelectedTheme.SecondaryBackColor,

                FontNormal = Application.Instance.Themes.SelectedTheme.SecondaryBackColor,
                FontHovered = Application.Instance.Themes.SelectedTheme.SecondaryBackColor,
                FontDisabled = Application.Instance.Themes.SelectedTheme.PrimaryBackColor,

                SelectedBackGroundColorNormal = Color.FromArgb(125, Application.Instance.Themes.SelectedTheme.WarningColor),
                SelectedBackGroundColorHover = Color.FromArgb(125, Application.Instance.Themes.SelectedTheme.WarningColor),
                SelectedBackGroundColorDisabled = Color.FromArgb(125, Application.Instance.Themes.SelectedTheme.SecondaryBackColor),

                SelectedBorderColorNormal = Color.FromArgb(125, Application.Instance.Themes.SelectedTheme.WarningColor),
                SelectedBorderColorHover = Color.FromArgb(125, Application.Instance.Themes.SelectedTheme.WarningColor),
                SelectedBorderColorDisabled = Color.FromArgb(125, Application.Instance.Themes.SelectedTheme.SecondaryBackColor),

                SelectedFontNormal = Application.Instance.Themes.SelectedTheme.SecondaryBackColor,
                SelectedFontHovered = Application.Instance.Themes.SelectedTheme.SecondaryBackColor,
                SelectedFontDisabled = Application.Instance.Themes.SelectedTheme.PrimaryBackColor
            };

            // Only font colors are set on this plain text item style. Hovered and selected states
            // change the text color alone.
            commonItemStyle = new TableItemStyle
            {
                FontNormal = Application.Instance.Themes.SelectedTheme.PrimaryTextColor,
                FontHovered = Application.Instance.Themes.SelectedTheme.ActiveTextColor,
                FontDisabled = Application.Instance.Themes.SelectedTheme.SecondaryTextColor,

                SelectedFontNormal = Application.Instance.Themes.SelectedTheme.AccentTextColor,
                SelectedFontHovered = Application.Instance.Themes.SelectedTheme.ContextMenuTextColor,
                SelectedFontDisabled = Application.Instance.Themes.SelectedTheme.ContextMenuDisabledTextColor,
            };

            // Link items use accent colors for text, and disabled links use DisabledTextColor
            // whether or not they are selected.
            linkItemStyle = new TableItemStyle
            {
                FontNormal = Application.Instance.Themes.SelectedTheme.AccentColor,
                FontHovered = Application.Instance.Themes.SelectedTheme.AccentTextColor,
                FontDisabled = Application.Instance.Themes.SelectedTheme.DisabledTextColor,

                SelectedFontNormal = Application.Instance.Themes.SelectedTheme.AccentTextColor,
                SelectedFontHovered = Application.Instance.Themes.SelectedTheme.ActiveTextColor,
                SelectedFontDisabled = Application.Instance.Themes.SelectedTheme.DisabledTextColor,
            };

            // The background may not exist yet when the theme changes, so both calls tolerate a
            // null bg.
            bg?.OnThemeChanged();
            BGIsDirty();
        }

        /// <summary>
        /// Event that rises on renderer resize
        /// </summary>
        public override void OnResize()
        {
            // The base resize runs before the zero-size check, so it always runs even when the
            // table's own sizes are left untouched.
            base.OnResize();
            var bounds = Bounds;
            // A zero width or height returns early, leaving the stored sizes and the background
            // buffer at their previous dimensions.
            if (bounds.Width == 0 || bounds.Height == 0)
                return;


            // Both the _Width/_Height pair and the width/height pair receive the new bounds.
            _Width = bounds.Width;
            _Height = bounds.Height;
            // Any exception in the steps below is swallowed, so _Width and _Height keep their new
            // values even if ending the edit, resizing the background or updating rows fails.
            try
            {
                // An open edit is ended before the dimensions and the visible rows change.
                if (IsEditing)
                    EndEdit(true);
                width = bounds.Width;
                height = bounds.Height;
                if (width > 0 && height > 0)
                {
                    // The buffer is resized to the new bounds and flagged dirty, so the next
                    // redraw fills it at the new size.
                    bg.Resize(width, height);
                    bg.IsDirty = true;
                }
                // Visible rows are recalculated after the new size is stored, so _visibleRowCount
                // reflects the new height before the scroll offset is checked.
                UpdateVisibleRows();
                if (_scrollOffset > 0 && _visibleRowCount - _scrollOffset < width)
                    _scrollOffset -= (int)(width - (isVerticalScrollVisible ? 4 : 0) - (_visibleRowCount - _scrollOffset));
            }
            catch
            {
                // ignored
            }
        }
        /// <summary>
        /// Only raises the dirty flag, so the actual redraw happens later. The null check lets it
        /// run before the background exists.
        /// </summary>
        public void BGIsDirty()
        {
            if (bg != null) bg.IsDirty = true;
        }

        /// <summary>
        /// Returns the background's current image as a native handle. Unlike BGIsDirty, it does not
        /// check bg for null.
        /// </summary>
        public override nint Render()
        {
            return bg.CurrentImage;
        }

        /// <summary>
        /// Subscribes the table to six native mouse events of the rendering control. Move, up and
        /// wheel go to the table's own handlers, down also raises the public MouseDown event, and
        /// enter and leave drive the scroll bar animation.
        /// </summary>
        private void LinkNativeControl(IRenderingNativeControl control)
        {
            control.MouseDownNative += Current_MouseDownNative;
            control.MouseMoveNative += Current_MouseMoveNative;
            control.MouseUpNative += Current_MouseUpNative;
            control.MouseWheelNative += Current_MouseWheelNative;
            control.MouseEnterNative += Current_MouseEnterNative;
            control.MouseLeaveNative += Current_MouseLeaveNative;

        }

        /// <summary>
        /// Leaving the control animates the vertical scroll bar out of view, and entering brings it
        /// back.
        /// </summary>
        private void Current_MouseLeaveNative(NativeMouseEventArgs e)
        {
            verticalScrollBar.AnimateScrollHide();
        }

        private void Current_MouseEnterNative(NativeMouseEventArgs e)
        {
            verticalScrollBar.AnimateScrollShow();
        }

        private void Current_MouseWheelNative(NativeMouseEventArgs e)
        {
            OnMouseWheel(e);
        }

        private void Current_MouseUpNative(NativeMouseEventArgs e)
        {
            OnMouseUp(e);
        }

        private void Current_MouseMoveNative(NativeMouseEventArgs e)
        {
            OnMouseMove(e);
        }

        /// <summary>
        /// The table handles the press first and only then raises MouseDown, so subscribers see the
        /// state the table's own handling produced. Mouse down is the only native event re-raised
        /// publicly here.
        /// </summary>
        private void Current_MouseDownNative(NativeMouseEventArgs e)
        {
            OnMouseDown(e);
            MouseDown?.Invoke(this, e);
        }


        /// <summary>
        /// Always false, so the early return at the start of OnMouseWheel is never taken.
        /// </summary>
        private bool EditingControlCatchWheel
        {
            get => false;
        }

        /// <summary>
        /// Order matters here. An open edit is ended even when wheel scrolling is disabled. The
        /// external handler is consulted only when scrolling is enabled, and it can take over the
        /// wheel before the table scrolls.
        /// </summary>
        protected void OnMouseWheel(NativeMouseEventArgs e)
        {
            if (EditingControlCatchWheel)
                return;
            if (IsEditing)
            {
                EndEdit(true);
            }

            if (!EnableScrollOnMouseWheel) return;
            //Check if needed to process mouse wheel on plugin side
            if (ProcessExternalMouseWheel != null && ProcessExternalMouseWheel(e, NativeControl))
                return;

            // Integer division by 60 with the sign flipped. A Delta of 120 gives Scroll(-2), a
            // Delta of -180 gives Scroll(3), and any Delta from -59 to 59 gives Scroll(0).
            Scroll(-e.Delta / 60);
        }

        /// <summary>
        /// Plugins can return true to take over a wheel event. With several subscribers, the
        /// multicast delegate returns only the last handler's result.
        /// </summary>
        public event TableExternalMouseWheelProcessing ProcessExternalMouseWheel;

        /// <summary>
        /// Localize Table renderer
        /// </summary>
        /// <param name="pluginFolderName">Plugin name</param>
        public virtual void Localize(string pluginFolderName = null)
        {
            // Column i is looked up as AssociatedItem.GetColumnDefinition(i), so the order of
            // columns must match the associated item's definitions. Custom columns are skipped and
            // keep their texts.
            for (int i = 0; i < columns.Count; i++)
            {
                if (!columns[i].IsCustom)
                {
                    columns[i].LocalizedHeaderText = loc._(AssociatedItem.GetColumnDefinition(i).HeaderKey, pluginFolderName, Language.en);

                    // A definition without a tooltip leaves the column's previous
                    // ToolTipHeaderText unchanged.
                    if (AssociatedItem.GetColumnDefinition(i).HeaderToolTip != null)
                        columns[i].ToolTipHeaderText = loc._(AssociatedItem.GetColumnDefinition(i).HeaderToolTip, pluginFolderName, Language.en);

                    // Column-specific settings that implement ILocalizable are localized together
                    // with the header.
                    if (columns[i].AdditionalSettings is ILocalizable localizable)
                    {
                        localizable.Localize();
                    }
                }
            }

            // The header context menu is rebuilt after the header texts change. bg is dereferenced
            // directly here, so, unlike BGIsDirty, this needs an existing background.
            UpdateHeaderContextMenu();
            bg.IsDirty = true;
        }


        /// <summary>
        /// Adding rules for sorting to an array of columns. Then received this array returns the application.
        /// </summary>
        /// <returns></returns>
        private List<ColumnBaseInformation> GetColumnData()
        {
            // Builds the list in the table's column order and leaves out hidden columns. Each
            // entry carries the header key, the sort rule as a string, the header text and the
            // custom flag.
            var columnBaseInformation = new List<ColumnBaseInformation>();

            for (var i = 0; i < columns.Count; i++)
            {
                if (columns[i].Hidden) continue;
                var column = new ColumnBaseInformation(columns[i].HeaderKey, GetSortString(columns[i].SortRule),
                    columns[i].HeaderText, columns[i].IsCustom);

                columnBaseInformation.Add(column);
            }

            return columnBaseInformation;
        }

        /// <summary>
        /// Sets alarms data
        /// </summary>
        /// <param name="arertsData">List of alerts</param>
        public void SetAlertsData(IList<AlertData> arertsData)
        {
            try
            {
                // The loop runs over a ToList copy because removal entries are deleted from the
                // caller's list during the loop. The caller therefore gets its list back without
                // those entries.
                foreach (var alert in arertsData.ToList())
                {
                    if (alert.ToRemove)
                    {
                        arertsData.Remove(alert);
                        // When no stored alert has this ID there is nothing to remove, and the
                        // remaining entries are still processed.
                        var curAlert = alerts.alerts.FirstOrDefault(x => x.ID == alert.ID);
                        if (curAlert != null)
                            alerts.alerts.Remove(curAlert);
                        continue;
                    }

                    // An alert that carries no columns gets a snapshot of the table's currently
                    // visible columns. The condition lookups below depend on it.
                    if (alert.Columns.Count == 0)
                        alert.Columns = GetColumnData();

                    TableAlert tableAlert;
                    // Every filter alert is merged into the first stored alert marked isTrigger.
                    // If none exists, First throws, the outer catch logs it, and the remaining
                    // alerts are not processed.
                    if (alert.FilterAlert)
                        tableAlert = (TableAlert)alerts.alerts.First(x => x.isTrigger);
                    else
                        tableAlert = (TableAlert)alerts.alerts.FirstOrDefault(x => x.ID == alert.ID);

                    // An alert with no stored counterpart gets a new TableAlert, which is appended
                    // at the end of the loop.
                    if (tableAlert == null)
                        tableAlert = new TableAlert();

                    tableAlert.Enabled = alert.Enabled;
                    tableAlert.Name = alert.Name;
                    tableAlert.IsColoringAlert = alert.IsColoringAlert;
                    tableAlert.NeedConfirmTrading = alert.NeedConfirmTrading;
                    tableAlert.RepeatAlertActions = alert.RepeatAlertActions;
                    tableAlert.RepeatMaxCount = alert.RepeatMaxCount;
                    tableAlert.RepeatPeriodMinutes = alert.RepeatPeriodMinutes;
                    tableAlert.Expire = alert.Expire;
                    tableAlert.ExpiryTime = alert.ExpiryTime;
                    tableAlert.FilterAlert = alert.FilterAlert;
                    tableAlert.SearchAlert = alert.SearchAlert;

                    // Filter alerts never overwrite UniqueId, so the trigger entry they update
                    // keeps its own identity.
                    if (!alert.FilterAlert && alert.ID != null)
                        tableAlert.UniqueId = alert.ID;

                    // Conditions are rebuilt from scratch each time, so conditions removed from
                    // the incoming data disappear from the table alert.
                    tableAlert.ConditionGroups.Clear();
                    foreach (var group in alert.Groups)
                    {
                        ConditionGroupBase conditionGroup = new();
                        foreach (var condition in group.ConditionItems)
                        {
                            // A null condition or value gives a null string, which UpdateValues
                            // then receives through the value field.
                            ConditionObject conditionObject = new ConditionObject() { value = condition?.ConditionValue?.ToString() };
                            conditionObject.UpdateValues();

                            // Both condition columns are matched by header key against the alert's
                            // column list. A missing first column silently drops the condition,
                            // while a missing second column becomes Column2Index -1.
                            var column = alert.Columns.FirstOrDefault(x => x.ColumnHeaderName == condition?.Column?.Key);
                            var column2 = alert.Columns.FirstOrDefault(x => x.ColumnHeaderName == condition?.Column2?.Key);

                            if (column == null)
                                continue;

                            // Header keys are resolved again against the table's columns. A key
                            // that appears in alert.Columns but not in the table makes First
                            // throw, and the outer catch ends the whole update.
                            conditionGroup.Conditions.Add(new TableAlertCondition
                            {
                                ColumnIndex = columns.First(x => x.HeaderKey == column.ColumnHeaderName).Index,
                                Column2Index = column2 != null ? columns.First(x => x.HeaderKey == column2.ColumnHeaderName).Index : -1,
                                ConditionObject = conditionObject,
                                type = condition.ConditionType,
                                Offset = condition.Column1Offset,
                                Offset2 = condition.Column2Offset,
                            });
                        }
                        // A group is added even when all of its conditions were dropped.
                        tableAlert.ConditionGroups.Add(conditionGroup);
                    }

                    tableAlert.actions.Clear();
                    foreach (var action in alert.Actions)
                    {
                        // The action type is read from the settings item named Strings.ActionType
                        // and cast to CustomActionType. That value then selects the concrete
                        // action created by CreateActionInstance.
                        var actionType = (CustomActionType)action.Settings.GetItemByName(Strings.ActionType).Value;
                        var tableAction = tableAlert.CreateActionInstance(actionType, tableAlert);
                        tableAction.Settings = action.Settings;

                        tableAlert.actions.Add(tableAction);
                    }

                    // The Contains check adds only new instances, so updated alerts keep their
                    // position in the list.
                    if (!alerts.alerts.Contains(tableAlert))
                        alerts.alerts.Add(tableAlert);
                }

                // Trigger and filter are reapplied once, after all alerts are merged, and are
                // skipped when any step above throws.
                ApplyAlertTrigger();
                ApplyAlertFilter();
            }
            catch (Exception ex)
            {
                // The exception is logged and not rethrown. Alerts merged before the failure keep
                // their changes, and the caller's list keeps the removals made so far.
                Core.Instance.Loggers.Log(ex, message: Strings.SetAlertsData);
            }
        }
    }
}
