/*
 * Shows alert monitors in a table under a toolbar whose single button opens a menu of monitor
 * types for adding a new alert. The bound "items" collection is copied into the view. The copy is
 * watched, so adds and removes become table rows, while replacing the whole collection rebuilds
 * the table. Each row's cells take their colors and button glyphs from the monitor's status, and
 * the row's buttons are bound to edit, delete and clone commands. Platform alert updates are
 * routed to the matching row by unique id. The subscription is dropped in Dispose.
 */
using System;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using AlertsManagerPanel.Misc;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Converters;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions.Models;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Table;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;

namespace AlertsManagerPanel.Views
{
    public class AlertsManagerView : BindableView, ILocalizable
    {
        /// <summary>
        /// Target of the "items" binding in BindContext; a non-null value is copied into a new
        /// collection owned by the view, so the handler is attached to that copy and not to the
        /// caller's collection.
        /// </summary>
        [Bindable("items")]
        private ObservableCollection<IAlertMonitor> AlertMonitors
        {
            get => alertMonitors;
            set
            {
                // Kept so the collection-changed handler can be detached from the previous
                // collection after the field is replaced.
                var currentAlertMonitors = alertMonitors;

                // SetValue returns false when the comparer finds the new items equal to the
                // current ones; then nothing is rewired and the table is not rebuilt.
                if (!SetValue(ref alertMonitors, value == null
                        ? value
                        : new ObservableCollection<IAlertMonitor>(value),
                    AlertsManagerPanel.ItemsEqualityComparer, nameof(this.AlertMonitors)))
                    return;

                if (currentAlertMonitors != null)
                    currentAlertMonitors.CollectionChanged -= AlertMonitorsOnCollectionChanged;

                if (alertMonitors != null)
                    alertMonitors.CollectionChanged += AlertMonitorsOnCollectionChanged;

                // Each accepted assignment rebuilds every row; later single adds and removes go
                // through AlertMonitorsOnCollectionChanged instead.
                RepopulateTable();
            }
        }

        private ObservableCollection<IAlertMonitor> alertMonitors;
        /// <summary>
        /// Filled once by the static constructor and used as the order of the add menu's entries.
        /// </summary>
        private static readonly AlertMonitorType[] alertMonitorTypes;

        private readonly Table table;
        private readonly ToolBarRenderer toolBarRenderer;
        private readonly ToolBarRendererButtonItem addButton;
        private readonly NativeContextMenu addContextMenu;
        private readonly NativeMenuItem removeSelectedMenuItem;
        private readonly NativeMenuItem clearAllMenuItem;

        static AlertsManagerView()
        {
            var types = Enum.GetValues<AlertMonitorType>().ToList();
            // Orders the types by enum value but pushes Unknown to the end. For example, values
            // listed as Unknown, A, B become A, B, Unknown.
            types.Sort((x, y) => x == AlertMonitorType.Unknown ? 1 : y == AlertMonitorType.Unknown ? -1 : x.CompareTo(y));
            alertMonitorTypes = types.ToArray();
        }

        [SuppressMessage("Design", "CA1506:Avoid excessive class coupling",
            Justification = "Coupling during initialization is okay.")]
        public AlertsManagerView(INativeWindow window, Table table)
        {
            // The toolbar takes grid row 0 and the table row 1, so the add button sits above the
            // alerts.
            this.toolBarRenderer = new ToolBarRenderer(window);
            this.toolBarRenderer.Initialize();
            this.toolBarRenderer.Layout.VerticalAlignment = NativeVerticalAlignment.Stretch;
            this.toolBarRenderer.Layout.Row = 0;
            this.toolBarRenderer.Padding = new NativeThickness(5, 5, 5, 5);
            this.toolBarRenderer.AddItem(this.addButton = new ToolBarRendererButtonItem
            {
                ContentType = ToolBarRendererButtonItemContentType.Text,
                Height = 20,
                Padding = 5,
                TextCorrectionY = -2
            });

            this.addButton.OnMouseClick += this.AddButtonOnMouseClick;

            // Each menu entry carries its AlertMonitorType as CommandParameter; BindContext binds
            // every entry to addCommand, and Localize reads the parameter back to rebuild the
            // text.
            this.addContextMenu = new NativeContextMenu([])
            {
                Items = alertMonitorTypes.Select(t => new NativeMenuItem
                {
                    Text = loc._(t.GetDescription()),
                    CommandParameter = t
                }).ToList()
            };

            this.table = table;
            this.table.Layout.Row = 1;
            this.table.Layout.Column = 0;
            this.table.AddToEnd = true;
            this.table.NoDataGlyph = "\uE903";
            this.table.UpdateSortedColumns();
            // Both table menu items are kept in fields so PrepareContextMenu can set their enabled
            // state and parameters each time the menu opens.
            this.table.ContextMenuItems.Add(this.removeSelectedMenuItem = new NativeMenuItem());
            this.table.ContextMenuItems.Add(this.clearAllMenuItem = new NativeMenuItem());

            // The platform's alert events reach this view through this subscription, which Dispose
            // removes.
            Application.Instance.Alerts.Updated += this.AlertsOnUpdated;
        }

        protected override void BindContext()
        {
            base.BindContext();

            // Binding items first fills the table before any commands are bound. All three delete
            // targets share deleteCommand and differ only in the parameter they pass.
            // the view model's added and removed monitors pass to the view's copy (the core's binding passes a list's
            // changes on through an items factory)
            this.Bind("items").WithItemsFactory(item => item).ApplyValue();

            // All type entries share addCommand; the chosen type reaches the command only through
            // the entry's CommandParameter.
            foreach (var item in this.addContextMenu.Items)
                this.Bind(item, "command", "addCommand")
                    .ApplyValue();

            this.Bind(this.removeSelectedMenuItem, "command",
                    "deleteCommand")
                .ApplyValue();

            this.Bind(this.clearAllMenuItem, "command",
                    "deleteCommand")
                .ApplyValue();

            this.Bind(this.table, "deleteCommand")
                .ApplyValue();
        }

        public void Localize()
        {
            this.addButton.Text = loc._("Add alert");
            this.table.NoDataMessage = loc._("No alerts to show");

            // The cast requires every entry's CommandParameter to remain an AlertMonitorType.
            foreach (var item in this.addContextMenu.Items)
                item.Text = loc._(((AlertMonitorType)item.CommandParameter).GetDescription());

            this.removeSelectedMenuItem.Text = loc._("Remove selected");
            this.clearAllMenuItem.Text = loc._("Clear all");
        }

        public void OnLayoutUpdated(NativeThickness nonClientMargin)
        {
            // The toolbar takes the left, top and right margins and the table the left, right and
            // bottom. For margins (4, 20, 4, 4) the toolbar gets (4, 20, 4, 0) and the table (4,
            // 0, 4, 4), with a toolbar 30 high between them.
            this.toolBarRenderer.Layout.Margin = new NativeThickness(
                nonClientMargin.Left, nonClientMargin.Top, nonClientMargin.Right, 0);
            this.toolBarRenderer.Layout.Height = 30;

            if (this.table != null)
                this.table.Layout.Margin = new NativeThickness(
                    nonClientMargin.Left, 0, nonClientMargin.Right, nonClientMargin.Bottom);
        }

        public void PrepareContextMenu(NativeContextMenu contextMenu)
        {
            // Called before the table menu opens, so the enabled states and parameters reflect the
            // selection at that moment.
            var selectedAlerts = this.table.GetSelectedItems<IAlertMonitor>().ToArray();

            this.removeSelectedMenuItem.Enabled = selectedAlerts.Length != 0;
            this.removeSelectedMenuItem.CommandParameter = new TableCommandParameters(this.table, null, selectedAlerts);

            this.clearAllMenuItem.Enabled = this.AlertMonitors.Count > 0;
            // ToArray passes a snapshot of the monitors as the menu opened, so the parameter does
            // not change if the collection changes afterward.
            this.clearAllMenuItem.CommandParameter =
                new TableCommandParameters(this.table, null, this.AlertMonitors.ToArray());
        }

        public override void Dispose()
        {
            // Without this, the application's Alerts event would keep a reference to the disposed
            // view.
            Application.Instance.Alerts.Updated -= this.AlertsOnUpdated;
            this.toolBarRenderer.Dispose();
            this.addButton.Dispose();

            base.Dispose();
        }

        private void AddButtonOnMouseClick(ToolBarRendererBaseItem obj)
        {
            // The menu is placed at the bottom-left corner of the add button, converted to screen
            // coordinates, and then shown by sending an open-plugin command.
            this.addContextMenu.Position = this.toolBarRenderer.PointToScreen(
                this.addButton.ClientRectangle.X, this.addButton.ClientRectangle.Bottom);
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = "ContextMenuPlugin",
                Parameters = new PluginParameters("PARAMETER", this.addContextMenu)
            });
        }

        private void AlertMonitorsOnCollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            // Old items are removed before new ones are added, so a replace or move event takes
            // out the monitor's row and then adds a row for it again.
            if (e.OldItems != null)
                foreach (IAlertMonitor alertMonitor in e.OldItems)
                    this.RemoveRow(alertMonitor);

            if (e.NewItems != null)
                foreach (IAlertMonitor alertMonitor in e.NewItems)
                    this.AddRow(alertMonitor);
        }

        private void AlertsOnUpdated(object sender, AlertsManagerEventArgs e)
        {
            if (e.AlertMonitor == null)
                return;

            // Rows are matched by ItemId against the monitor's UniqueId; SingleOrDefault throws if
            // more than one row matches.
            var row = this.table.GetRows<AlertsManagerTableItem>(i => i.ItemId == e.AlertMonitor.UniqueId)
                .SingleOrDefault();

            if (row == null)
                return;

            row.item.OnUpdate();
        }

        private void AddRow(IAlertMonitor alertMonitor)
        {
            var tableRow = this.table.AddItem(new AlertsManagerTableItem(alertMonitor));

            // Block maps to the theme's success color, DisableToEnable to the secondary text color
            // and any other status to the primary text color; cells 1 and 2 share this converter.
            var alertMonitorStatusToColorConverter = new ValueConverter<AlertMonitorStatus>(s =>
            {
                return s switch
                {
                    AlertMonitorStatus.Block => Application.Instance.Themes.SelectedTheme.SuccessColor,
                    AlertMonitorStatus.DisableToEnable => Application.Instance.Themes.SelectedTheme.SecondaryTextColor,
                    _ => Application.Instance.Themes.SelectedTheme.PrimaryTextColor,
                };
            });

            this.Bind(tableRow.cells[1], "foregroundColor", alertMonitor, "status")
                .WithConvertor(alertMonitorStatusToColorConverter)
                .ApplyValue();

            this.Bind(tableRow.cells[2], "foregroundColor", alertMonitor, "status")
                .WithConvertor(alertMonitorStatusToColorConverter)
                .ApplyValue();

            // Cell 3 differs from cells 1 and 2 only for Block, which keeps the primary text color
            // here.
            this.Bind(tableRow.cells[3], "foregroundColor", alertMonitor, "status")
                .WithConvertor(new ValueConverter<AlertMonitorStatus>(s =>
                {
                    return s == AlertMonitorStatus.DisableToEnable
                        ? Application.Instance.Themes.SelectedTheme.SecondaryTextColor
                        : Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
                }))
                .ApplyValue();

            // Cells 5 to 8 become editable, image-only buttons; cell 5 takes its glyph from the
            // status and the others have fixed glyphs.
            tableRow.cells[5].ReadOnly = false;
            tableRow.cells[5].QuickTableEditingInfo = new TableEditingInfo
            {
                ControlType = ControlType.Button,
                OnlyImageForButton = true
            };

            // Any status other than Block, DisableToEnable or Unblock gives an empty glyph.
            this.Bind(tableRow.cells[5].QuickTableEditingInfo, "glyph", alertMonitor, "status")
                .WithConvertor(new ValueConverter<AlertMonitorStatus>(
                    s => s switch
                    {
                        AlertMonitorStatus.Block => "\uE95F",
                        AlertMonitorStatus.DisableToEnable => "\uE925",
                        AlertMonitorStatus.Unblock => "\uE94B",
                        _ => string.Empty
                    }))
                .ApplyValue();

            this.Bind(tableRow.cells[5].QuickTableEditingInfo, "command")
                .ApplyValue();

            tableRow.cells[6].ReadOnly = false;
            tableRow.cells[6].QuickTableEditingInfo = new TableEditingInfo
            {
                ControlType = ControlType.Button,
                OnlyImageForButton = true,
                ButtonGlyph = "\uE95C"
            };

            // Cells 6, 7 and 8 are bound to editCommand, deleteCommand and cloneCommand in that
            // order.
            this.Bind(tableRow.cells[6].QuickTableEditingInfo, "command", "editCommand")
                .ApplyValue();

            tableRow.cells[7].ReadOnly = false;
            tableRow.cells[7].QuickTableEditingInfo = new TableEditingInfo
            {
                ControlType = ControlType.Button,
                OnlyImageForButton = true,
                ButtonGlyph = "\uE907"
            };

            this.Bind(tableRow.cells[7].QuickTableEditingInfo, "command", "deleteCommand")
                .ApplyValue();

            tableRow.cells[8].ReadOnly = false;
            tableRow.cells[8].QuickTableEditingInfo = new TableEditingInfo
            {
                ControlType = ControlType.Button,
                OnlyImageForButton = true,
                ButtonGlyph = "\uE950"
            };

            this.Bind(tableRow.cells[8].QuickTableEditingInfo, "command", "cloneCommand")
                .ApplyValue();
        }

        private void RemoveRow(IAlertMonitor alertMonitor)
        {
            var row = this.table.GetRows<AlertsManagerTableItem>(i => i.ItemId == alertMonitor.UniqueId)
                .SingleOrDefault();

            if (row == null)
                return;

            // The editing-info bindings of cells 5 to 8 are released before the row leaves the
            // table.
            this.UnbindRow(row);
            this.table.RemoveItem(row.item.ItemId);
            this.table.UpdateAllItems(true);
        }

        private void UnbindRow(TableRow row)
        {
            this.Unbind(row.cells[5].QuickTableEditingInfo);
            this.Unbind(row.cells[6].QuickTableEditingInfo);
            this.Unbind(row.cells[7].QuickTableEditingInfo);
            this.Unbind(row.cells[8].QuickTableEditingInfo);
        }

        private void RepopulateTable()
        {
            // Bindings are released from the existing rows before ClearAll, because the rows
            // cannot be reached afterward.
            foreach (TableRow row in this.table.RowsArray)
                this.UnbindRow(row);

            // Drawing is paused while all rows are cleared and re-added, then resumed after the
            // last AddRow.
            this.table.SuspendDrawing = true;
            this.table.ClearAll();

            foreach (IAlertMonitor alertMonitor in this.AlertMonitors)
                this.AddRow(alertMonitor);

            this.table.SuspendDrawing = false;
        }
    }
}
