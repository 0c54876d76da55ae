using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Linq;
using CustomSessionsManagerScreen.Misc;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Table;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;

namespace CustomSessionsManagerScreen
{
    /// <summary>
    /// Represents a view for managing custom sessions and assignments.
    /// <para>
    /// This class inherits from <see cref="BindableView"/> and implements
    /// <see cref="ILocalizable"/> to support localization. It encapsulates
    /// the visual components and logic required to display, assign, and
    /// manage custom sessions, templates, and session assignments within
    /// the application.
    /// </para>
    /// </summary>
    internal class CustomSessionsManagerView : BindableView, ILocalizable
    {
        /// <summary>
        /// Represents a collection of custom sessions assignments.
        /// <para>
        /// This collection is used to manage and track the assignments
        /// of custom sessions, allowing for dynamic updates and
        /// observability through the <see cref="System.Collections.ObjectModel.ObservableCollection{T}"/> interface.
        /// </para>
        /// </summary>
        private ObservableCollection<CustomSessionsAssignment>? assignments;

        /// <summary>
        /// Represents a table that organizes and displays data in a structured format.
        /// <para>
        /// Inherits from <see cref="System.ComponentModel.Component"/>,
        /// providing a container for defining columns, rows, and cells,
        /// along with support for data binding and layout management.
        /// It is a core element for rendering and interacting with tabular data in
        /// custom UI components.
        /// </para>
        /// </summary>
        private readonly Table table;

        /// <summary>
        /// Represents the toolbar renderer responsible for rendering and managing the toolbar UI elements.
        /// <para>
        /// This class manages the layout, rendering, resource handling, and interaction of toolbar items.
        /// It extends the <see cref="System.ComponentModel.Component"/> class and provides methods to
        /// initialize, update, and dispose of its internal components and state.
        /// </para>
        /// </summary>
        private readonly ToolBarRenderer toolBarRenderer;

        /// <summary>
        /// Represents the button item for assigning sessions.
        /// <para>
        /// This button is a part of the toolbar renderer system and is used
        /// to trigger session assignment operations within the user interface.
        /// </para>
        /// </summary>
        private readonly ToolBarRendererButtonItem assignButton;

        /// <summary>
        /// Represents the templates button in the toolbar.
        /// </summary>
        private readonly ToolBarRendererButtonItem templatesButton;

        /// <summary>
        /// Represents the menu item used to create a new template within the application's context menu.
        /// </summary>
        private readonly NativeMenuItem createNewTemplateItem = new NativeMenuItem();

        /// <summary>
        /// Represents the menu item used to assign sessions within the application's context menu.
        /// </summary>
        private readonly NativeMenuItem assignSessionsItem;

        /// <summary>
        /// Represents the native menu item used for editing an assignment within the context menu.
        /// </summary>
        private readonly NativeMenuItem editAssignmentItem;
        
        /// <summary>
        /// Represents the native menu item used for cloning an assignment within the context menu.
        /// </summary>
        private readonly NativeMenuItem cloneAssignmentItem;
            
        /// <summary>
        /// Represents the native menu item used for deleting an assignment within the context menu.
        /// </summary>
        private readonly NativeMenuItem deleteAssignmentItem;
            
        /// <summary>
        /// Represents the native menu item used for managing templates within the context menu.
        /// </summary>
        private readonly NativeMenuItem templatesMenuItem;

        /// <summary>
        /// Represents the collection of assignments for managing sessions.
        /// <para>
        /// This property is bindable and triggers updates to the assignments collection
        /// when set. It supports data binding within a specific context, allowing dynamic
        /// operations related to session assignments and their schedules.
        /// </para>
        /// </summary>
        /// <value>
        /// The collection of observable <see cref="CustomSessionsAssignment"/> instances,
        /// representing session assignments. Updates to this property ensure consistency
        /// across the application by handling collection changes and triggering table updates.
        /// </value>
        [Bindable("items")]
        private ObservableCollection<CustomSessionsAssignment> Assignments
        {
            get => assignments;

            set
            {
                var oldAssignments = assignments;

                // The incoming collection is kept as is, so the view subscribes to the same
                // instance the view model changes; SetValue returns false when
                // ItemsEqualityComparer judges the items equal, and then nothing below runs, the
                // old subscription stays and the table is not rebuilt.
                if (!SetValue(ref assignments, value,
                        CustomSessionsManagerScreen.ItemsEqualityComparer, nameof(Assignments))
                   )
                {
                    return;
                }

                // Detach from the previous collection before attaching to the new one, otherwise
                // changes to a replaced collection would still add or remove rows here.
                if (oldAssignments != null)
                {
                    oldAssignments.CollectionChanged -= AssignmentsOnCollectionChanged;
                }

                if (Assignments != null)
                {
                    Assignments.CollectionChanged += AssignmentsOnCollectionChanged;
                }

                // A full rebuild is needed because the new collection may differ in any item;
                // incremental row updates only come from CollectionChanged afterwards.
                RepopulateTable();
            }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="CustomSessionsManagerView"/> class,
        /// which facilitates the management of custom session assignments, templates, and related actions.
        /// <para>
        /// This constructor sets up the primary UI elements, context menus, toolbars, event handlers, and
        /// connects the relevant business logic. It handles the initialization of various UI components
        /// such as menus, buttons, and tables, and subscribes to core events to provide interactive
        /// functionality.
        /// </para>
        /// </summary>
        /// <param name="window">
        /// The native window in which the custom view is to be displayed.
        /// </param>
        /// <param name="table">
        /// The preconfigured table used to display session assignments or related data within the view.
        /// </param>
        public CustomSessionsManagerView(INativeWindow window, Table table)
        {
            this.table = table;

            table.Layout.Row = 1;
            table.Layout.Column = 0;

            // Initialize table
            this.table.AddToEnd = true;
            // Sorting state is refreshed once before any rows are added so that rows appended with
            // AddToEnd follow the current sort columns.
            this.table.UpdateSortedColumns();

            // Disable filters for columns
            this.table.columns[6].AllowFiltering = false;
            // Columns 6, 7 and 8 hold the edit, clone and delete buttons set up in AddRow, so
            // filtering them has no meaning; these indices must match the cell indices used there
            // and in UnbindRow.
            this.table.columns[7].AllowFiltering = false;
            this.table.columns[8].AllowFiltering = false;

            // Set up menu items
            table.ContextMenuItems.Add(assignSessionsItem = new NativeMenuItem());
            table.ContextMenuItems.Add(editAssignmentItem = new NativeMenuItem());
            table.ContextMenuItems.Add(cloneAssignmentItem = new NativeMenuItem());
            table.ContextMenuItems.Add(deleteAssignmentItem = new NativeMenuItem());
            table.ContextMenuItems.Add(new NativeMenuSeparator());
            // The templates submenu keeps createNewTemplateItem as its first entry;
            // PrepareContextMenu relies on that by keeping only the first item before appending
            // templates.
            table.ContextMenuItems.Add(templatesMenuItem = new NativeMenuItem()
            {
                Items = new() { createNewTemplateItem },
            });

            // Initialize toolbar
            toolBarRenderer = new ToolBarRenderer(window);
            toolBarRenderer.Initialize();
            toolBarRenderer.Layout.VerticalAlignment = NativeVerticalAlignment.Top;
            toolBarRenderer.Layout.Row = 0;
            toolBarRenderer.Padding = new (5d, 5d, 5d, 5d);

            // Set up toolbar's buttons
            toolBarRenderer.AddItem(assignButton = new()
            {
                Width = 105,
                Height = 20,
                TextCorrectionY = -2,
                Padding = 5,
                ContentType = ToolBarRendererButtonItemContentType.TextOnly,
                Visible = true
            });

            toolBarRenderer.AddItem(templatesButton = new()
            {
                Width = 120,
                Height = 20,
                TextCorrectionY = -2,
                Padding = 5,
                ContentType = ToolBarRendererButtonItemContentType.TextOnly,
                Visible = true
            });

            // Add event handler for templates button
            templatesButton.OnMouseClick += TemplatesButtonOnOnMouseClick;
            
            // Subscribe to services events
            Core.Instance.CustomSessions.Updated += CustomSessionsOnUpdated;
            // Both handlers are removed in Dispose; the subscriptions are on the shared Core
            // instance, so a view that is not disposed stays referenced by it.
            Core.Instance.CustomSessions.Assignments.Updated += AssignmentsOnUpdated;
        }
        
        /// <inheritdoc/>
        protected override void BindContext()
        {
            base.BindContext();

            // Applying the "items" binding assigns Assignments, which subscribes to the collection
            // and builds the initial rows.
            Bind("items").ApplyValue();
            
            // The toolbar button and the context menu item share the same enabled flag and
            // command, so both stay in step.
            Bind(assignButton, "enabled", "isAssigningAllowed").ApplyValue();
            Bind(assignButton, "command", "assignCommand").ApplyValue();
            Bind(createNewTemplateItem, "command", "createTemplatesCommand").ApplyValue();
            
            Bind(assignSessionsItem, "enabled", "isAssigningAllowed").ApplyValue();
            Bind(assignSessionsItem, "command", "assignCommand").ApplyValue();
            Bind(editAssignmentItem, "command", "editCommand").ApplyValue();
            Bind(cloneAssignmentItem, "command", "cloneCommand").ApplyValue();
            Bind(deleteAssignmentItem, "command", "deleteCommand").ApplyValue();
        }

        /// <inheritdoc/>
        public void Localize()
        {
            assignButton.Text = loc._("Assign sessions");
            templatesButton.Text = loc._("Sessions templates");
            createNewTemplateItem.Text = loc._("Create new");
            templatesMenuItem.Text = loc._("Sessions templates");
            assignSessionsItem.Text = loc._("Assign sessions");
            editAssignmentItem.Text = loc._("Edit assignment");
            cloneAssignmentItem.Text = loc._("Clone assignment");
            deleteAssignmentItem.Text = loc._("Delete assignment");
        }

        /// <summary>
        /// Updates the layout of the UI components based on the specified non-client margin.
        /// <para>
        /// This method adjusts the margins for the tool bar renderer and the table renderer
        /// to ensure they align properly with the overall layout of the window.
        /// </para>
        /// </summary>
        /// <param name="nonClientMargin">
        /// The margin dimensions to apply, specifying the spacing on all four sides
        /// (left, top, right, bottom).
        /// </param>
        public void OnLayoutUpdated(NativeThickness nonClientMargin)
        {
            toolBarRenderer.Layout.Margin =
                new NativeThickness(nonClientMargin.Left, nonClientMargin.Top, nonClientMargin.Right, 0);
            // Fixed height of 30 fits the 20-pixel buttons plus the 5-pixel padding on top and
            // bottom.
            toolBarRenderer.Layout.Height = 30;

            if (table != null)
            {
                // The top margin is zero because the toolbar above already takes the non-client
                // top margin, while the table keeps the bottom one.
                table.Layout.Margin = new NativeThickness(nonClientMargin.Left, 0, nonClientMargin.Right, nonClientMargin.Bottom);
            }
        }

        /// <inheritdoc/>
        public override void Dispose()
        {
            // Unsubscribe from custom sessions events
            Core.Instance.CustomSessions.Updated -= CustomSessionsOnUpdated;
            // Unsubscribe first so no event arrives while the renderer and buttons are being
            // disposed.
            Core.Instance.CustomSessions.Assignments.Updated -= AssignmentsOnUpdated;

            // Dispose components
            toolBarRenderer.Dispose();
            assignButton.Dispose();
            templatesButton.Dispose();

            base.Dispose();
        }

        /// <summary>
        /// Handles changes in the connection state to update the visual components or behavior
        /// of the associated view accordingly.
        /// <para>
        /// This method ensures that the table is updated and repainted appropriately when
        /// the connection state changes, reflecting the current state of the assignments.
        /// </para>
        /// </summary>
        public void OnConnectionStateChanged()
        {
            // Passing true refreshes every row, since the connection state can change how any
            // assignment is shown.
            table.UpdateAllItems(true);
        }

        /// <summary>
        /// Handles changes in the source collection of custom sessions assignments and updates the UI table
        /// to reflect these changes.
        /// <para>
        /// This method subscribes to the <see cref="ObservableCollection{T}.CollectionChanged"/> event of the
        /// <see cref="Assignments"/> collection to handle modifications, such as adding or removing assignments,
        /// and updates the underlying table rows accordingly.
        /// </para>
        /// </summary>
        /// <param name="sender">The source of the collection change event, typically the collection being modified.</param>
        /// <param name="e">Details about the collection change, including the action performed and the items affected.</param>
        private void AssignmentsOnCollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            // Old items are removed before new ones are added, so a Replace action swaps the row
            // rather than leaving a duplicate.
            if (e.OldItems is not null)
            {
                // Items are cast directly; the collection is typed to CustomSessionsAssignment, so
                // every entry has that type.
                foreach (CustomSessionsAssignment es in e.OldItems)
                {
                    RemoveRow(es);
                }
            }

            if (e.NewItems is not null)
            {
                foreach (CustomSessionsAssignment es in e.NewItems)
                {
                    AddRow(es);
                }
            }
        }

        /// <summary>
        /// Handles the mouse click event for the templates button in the toolbar, creating
        /// and displaying a context menu for template-related actions.
        /// <para>
        /// The menu includes an option to create new templates and, if existing templates
        /// are available, provides a list of those templates. This allows users to either
        /// add new templates or choose an existing one to load.
        /// </para>
        /// </summary>
        /// <param name="args">
        /// The arguments related to the tool bar renderer base item, specifically triggering the
        /// mouse click action for the templates button.
        /// </param>
        private void TemplatesButtonOnOnMouseClick(ToolBarRendererBaseItem args)
        {
            // A new menu is built on each click so the template list reflects the sessions present
            // at that moment.
            var menu = new NativeContextMenu(new []
            {
                createNewTemplateItem,
            });

            var templatesItems = GetTemplatesMenuItems();

            if (templatesItems.Any())
            {
                menu.Items.Add(new NativeMenuSeparator());
                menu.Items.AddRange(templatesItems);
                // Each template item was bound to editTemplateCommand when created; unbinding on
                // close releases those bindings, since new items are made on every opening.
                menu.OnClosedCallback = () =>
                {
                    foreach (var menuItem in templatesItems)
                    {
                        Unbind(menuItem);
                    }
                };
            }

            // The menu opens at the lower left corner of the templates button, converted to screen
            // coordinates.
            var ownerPosition = toolBarRenderer.PointToScreen(templatesButton.ClientRectangle.X, templatesButton.ClientRectangle.Bottom);
            menu.Position = ownerPosition;

            var pluginParameters = new PluginParameters("PARAMETER", menu);
            // The menu is shown by asking the application to open the context menu plugin, with
            // the menu passed under the "PARAMETER" key.
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "ContextMenuPlugin",
                Parameters = pluginParameters,
            });
        }

        /// <summary>
        /// Handles updates to custom sessions, modifying the UI assignment rows appropriately
        /// when sessions are added or removed.
        /// </summary>
        /// <param name="sender">
        /// The source of the event, typically the object that triggered the update.
        /// </param>
        /// <param name="e">
        /// The event arguments providing details about the custom session update, including
        /// the session container and the update lifecycle event.
        /// </param>
        private void CustomSessionsOnUpdated(object? sender, CustomSessionEventArgs e)
        {
            // Only added or removed sessions change the text shown for assignments; other
            // lifecycle events are ignored.
            if (e.Lifecycle is not EntityLifecycle.Added and not EntityLifecycle.Removed)
            {
                return;
            }

            var rows = table.GetRows<CustomSessionsManagerTableItem>(
                i =>
                {
                    // Only rows whose assignment points to the changed session container are
                    // refilled.
                    return i.DataObject is CustomSessionsAssignment assignment && assignment.ContainerId == e.Container.Id;
                });

            /*
             * We need to recompute headers text for these assignments
             */
            foreach (TableRow row in rows)
            {
                row.FillRowByItem(row.item);
            }

            // Marks the table background for redraw after the rows were refilled.
            table.BGIsDirty();
        }

        /// <summary>
        /// Handles updates to custom session assignments, refreshing the corresponding
        /// table row to reflect any changes in the assignment's details.
        /// </summary>
        /// <param name="sender">
        /// The source of the event, typically the object that triggered the update.
        /// </param>
        /// <param name="e">
        /// The event arguments containing details about the custom session update,
        /// including the modified assignment object.
        /// </param>
        private void AssignmentsOnUpdated(object? sender, CustomSessionEventArgs e)
        {
            // Events without an assignment carry nothing to refresh in this table.
            if (e.Assignment is null)
            {
                return;
            }

            // Update table
            var row = table.GetRows<CustomSessionsManagerTableItem>(i =>
            {
                // Rows are matched by the assignment's unique id, which is also the table item id
                // used by RemoveRow.
                return i.ItemId == e.Assignment.UniqueId;
            }).SingleOrDefault();

            if (row is null)
            {
                return;
            }

            // Colours are set before refilling so the refreshed row is drawn with its new state,
            // for example after the active flag is toggled.
            UpdateColors(e.Assignment, row);
            row.FillRowByItem(row.item);
        }

        /// <summary>
        /// Prepares the context menu for interacting with session assignments,
        /// enabling or disabling menu items based on the current selection, and
        /// includes options such as edit, clone, delete, and templates management.
        /// </summary>
        /// <param name="menu">
        /// The context menu to be prepared and updated with relevant menu items
        /// depending on the selected assignment or template availability.
        /// </param>
        public void PrepareContextMenu(NativeContextMenu menu)
        {
            // Enable context menu items
            var assignment = table.GetSelectedItems<CustomSessionsAssignment>().FirstOrDefault();
            // Only the first selected assignment is passed to the commands; with no selection the
            // items are disabled and carry a null assignment.
            editAssignmentItem.Enabled = assignment is not null;
            editAssignmentItem.CommandParameter = new TableCommandParameters(table, null, assignment);
            cloneAssignmentItem.Enabled = assignment is not null;
            cloneAssignmentItem.CommandParameter = new TableCommandParameters(table, null, assignment);
            deleteAssignmentItem.Enabled = assignment is not null;
            deleteAssignmentItem.CommandParameter = new TableCommandParameters(table, null, assignment);

            // Keep only the first entry, the "Create new" item, and drop templates added on a
            // previous opening so they are not duplicated.
            templatesMenuItem.Items = templatesMenuItem.Items.Take(1).ToList();
            var templatesItems = GetTemplatesMenuItems();

            if (templatesItems.Any())
            {
                templatesMenuItem.Items.Add(new NativeMenuSeparator());
                templatesMenuItem.Items.AddRange(templatesItems);
                // Same cleanup as for the toolbar menu: the template items are bound fresh each
                // time and released when the menu closes.
                menu.OnClosedCallback = () =>
                {
                    foreach (var menuItem in templatesItems)
                    {
                        Unbind(menuItem);
                    }
                };
            }
        }

        /// <summary>
        /// Adds a new row to the table using a custom session manager table item based
        /// on the provided custom sessions assignment. The method initializes the row
        /// with editable cells, sets up glyphs for buttons, and binds necessary
        /// commands for interactivity. It also updates the visual styling of the row based
        /// on the provided assignment data.
        /// </summary>
        /// <param name="assignment">
        /// An instance of <see cref="CustomSessionsAssignment"/> representing
        /// session assignment data used to populate the row.
        /// </param>
        private void AddRow(CustomSessionsAssignment assignment)
        {
            // Cell indices below follow the table's column order: 0 is active, 1 to 3 are broker,
            // exchange and symbol, 5 is the active text, 6 to 8 are the action buttons.
            var row = table.AddItem(new CustomSessionsManagerTableItem(assignment));

            // "Is Active"
            row.cells[0].ReadOnly = false;
            row.cells[0].QuickTableEditingInfo = new()
            {
                ControlType = ControlType.CheckBox,
            };
            // Each editing info object is bound to a view model command; UnbindRow must release
            // exactly these four bindings before the row is removed.
            Bind(row.cells[0].QuickTableEditingInfo, "command", "setActiveCommand").ApplyValue();

            // "Edit" button
            row.cells[6].ReadOnly = false;
            row.cells[6].QuickTableEditingInfo = new()
            {
                ControlType = ControlType.Button,
                OnlyImageForButton = true,
                ButtonGlyph = "\uE95C"
            };
            Bind(row.cells[6].QuickTableEditingInfo, "command", "editCommand").ApplyValue();

            // "Clone" button
            row.cells[7].ReadOnly = false;
            row.cells[7].QuickTableEditingInfo = new()
            {
                ControlType = ControlType.Button,
                OnlyImageForButton = true,
                ButtonGlyph = "\uE950"
            };
            Bind(row.cells[7].QuickTableEditingInfo, "command", "cloneCommand").ApplyValue();

            // "Delete" button
            row.cells[8].ReadOnly = false;
            row.cells[8].QuickTableEditingInfo = new()
            {
                ControlType = ControlType.Button,
                OnlyImageForButton = true,
                ButtonGlyph = "\uE907"
            };
            Bind(row.cells[8].QuickTableEditingInfo, "command", "deleteCommand").ApplyValue();

            // Colours are applied after the cells are set up so a new row shows its state right
            // away.
            UpdateColors(assignment, row);
        }

        /// <summary>
        /// Removes a row from the table based on the provided custom session assignment.
        /// </summary>
        /// <param name="assignment">
        /// An instance of <see cref="CustomSessionsAssignment"/> representing the assignment whose
        /// corresponding table row should be removed.
        /// </param>
        private void RemoveRow(CustomSessionsAssignment assignment)
        {
            // A missing row is ignored, for example when the assignment was never added here.
            var row = table.GetRows<CustomSessionsManagerTableItem>(i =>
            {
                return i.ItemId == assignment.UniqueId;
            }).SingleOrDefault();

            if (row is null)
            {
                return;
            }

            // Bindings are released before the item is removed, while the row and its cells can
            // still be reached.
            UnbindRow(row);
            table.RemoveItem(row.item.ItemId);
            // All rows are refreshed after removal so the remaining rows are redrawn correctly.
            table.UpdateAllItems(true);
        }

        /// <summary>
        /// Unbinds data bindings associated with the specified table row.
        /// <para>
        /// This method removes data bindings for specific cells within the given row to disconnect
        /// user interface elements from their corresponding data sources.
        /// </para>
        /// </summary>
        /// <param name="row">
        /// The table row whose data bindings are to be removed.
        /// </param>
        private void UnbindRow(TableRow row)
        {
            Unbind(row.cells[0].QuickTableEditingInfo); // "Is Active" checkbox
            Unbind(row.cells[6].QuickTableEditingInfo); // "Edit" button
            Unbind(row.cells[7].QuickTableEditingInfo); // "Clone" button
            Unbind(row.cells[8].QuickTableEditingInfo); // "Delete" button
        }

        /// <summary>
        /// Updates the colors of the specified row cells based on the provided custom sessions assignment data.
        /// This ensures the row's appearance reflects the current state of the given assignment.
        /// </summary>
        /// <param name="assignment">
        /// The custom sessions assignment object containing the data used to determine
        /// the visual state of the row.
        /// </param>
        /// <param name="row">
        /// The table row object whose cells' colors will be updated according to the assignment data.
        /// </param>
        private static void UpdateColors(CustomSessionsAssignment assignment, TableRow row)
        {
            // An empty connection, exchange or symbol id is shown in the secondary text colour, a
            // filled one in the primary colour.
            row.cells[1].ForeColor =
                string.IsNullOrEmpty(assignment.ConnectionId)
                    ? Application.Instance.Themes.SelectedTheme.SecondaryTextColor
                    : Application.Instance.Themes.SelectedTheme.PrimaryTextColor; // Broker

            row.cells[2].ForeColor =
                string.IsNullOrEmpty(assignment.ExchangeId)
                    ? Application.Instance.Themes.SelectedTheme.SecondaryTextColor
                    : Application.Instance.Themes.SelectedTheme.PrimaryTextColor; // Exchange

            row.cells[3].ForeColor =
                string.IsNullOrEmpty(assignment.SymbolId)
                    ? Application.Instance.Themes.SelectedTheme.SecondaryTextColor
                    : Application.Instance.Themes.SelectedTheme.PrimaryTextColor; // Symbol

            // Cell 5 shows the active state: success colour when active, disabled text colour
            // otherwise.
            row.cells[5].ForeColor =
                assignment.IsActive
                    ? Application.Instance.Themes.SelectedTheme.SuccessColor
                    : Application.Instance.Themes.SelectedTheme.DisabledTextColor; // Is Active
        }

        /// <summary>
        /// Rebuilds the table rows based on the current assignment data, clearing and
        /// populating the table with new rows for each assignment. Ensures proper unbinding
        /// of existing rows and suspends table redrawing during the operation for performance.
        /// </summary>
        private void RepopulateTable()
        {
            // Existing rows are unbound before ClearAll, since their cells are no longer reachable
            // once the table is cleared.
            foreach (var row in table.RowsArray)
            {
                UnbindRow(row);
            }

            // Drawing is suspended during the rebuild and turned back on at the end, so the table
            // is not repainted for every added row.
            table.SuspendDrawing = true;
            table.ClearAll();

            foreach (var assignment in Assignments ?? Enumerable.Empty<CustomSessionsAssignment>())
            {
                AddRow(assignment);
            }

            table.SuspendDrawing = false;
        }

        /// <summary>
        /// Retrieves an array of native menu items representing the available templates.
        /// </summary>
        /// <returns>
        /// An array of <see cref="NativeMenuItem"/> objects, where each item corresponds
        /// to a custom sessions template.
        /// </returns>
        private NativeMenuItem[] GetTemplatesMenuItems()
        {
            // Each template gets its own item bound to editTemplateCommand with the session as
            // parameter; callers must unbind the returned items when their menu closes. An empty
            // session list gives an empty array and no separator is added.
            return Core.Instance.CustomSessions
                .Select(cs =>
                {
                    var item = new NativeMenuItem()
                    {
                        Text = cs.Name,
                        CommandParameter = cs,
                    };
                    
                    Bind(item, "command", "editTemplateCommand").ApplyValue();

                    return item;
                }).ToArray();
        }
    }
}
