/*
 * Lets the user choose a connected connection that offers account operations, choose one of its
 * operations, edit that operation's settings and run it. Populate fills the connection dropdown.
 * Changing the connection refills the operation dropdown, and changing the operation assigns
 * SelectedOperation, which loads the settings container and relabels the button. On click the
 * operation's BuildConfirmation decides whether Execute runs at once or only after a Yes answer;
 * the async timer feeds the same edited settings to Update. Initialize must run before Populate
 * and the handlers, because they use the controllers it creates.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
#nullable enable

namespace AccountOperationsPanel
{
    public class AccountOperationsPanel : Plugin
    {
        /// <summary>
        /// Element ID whose CSS class Populate sets to one of the two classes below, depending on
        /// whether any connection offers operations.
        /// </summary>
        private const string ID_NO_OPERATIONS_AVAILABLE = "no_operation_available";

        private const string CLASS_NOT_FOUND = "notfound";
        private const string CLASS_NONE = "none";

        /// <summary>
        /// Each item's Value is a Connection; OnConnectionStateChanged and
        /// ConnectionSelectorOnValueChanged read it back.
        /// </summary>
        private DropDownViewController connectionSelector;
        private DropDownViewController operationSelector;
        private ButtonViewController executeButton;
        private SettingItemContainerViewController operationSettingsContainer;

        public static PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = "AccountOperationsPanel",
                Title = loc.key("Account operations"),
                ShortName = "AO",
                Group = PluginGroup.Builtin,
                SortIndex = 10,
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Panel)
                {
                    AllowsTransparency = false,
                    ResizeMode = NativeResizeMode.CanResize,
                    AllowDrop = true,
                    AllowFullScreenButton = false,
                    StickingEnabled = StickyWindowBehavior.StickyEnabled,
                    BindingBehaviour = BindingBehaviour.HotKeysOnChart,
                    HeaderVisible = true,
                    WindowDefaultPositionType=NativeWindowDefaultPositionType.DockLeft
                },
                CustomProperties = new Dictionary<string, object>
                {
                    { "ALLOW_MANUAL_CREATION", true },
                },
                AllowSaveSymbolAndAccountToTemplate = true,
            };
        }

        /// <summary>
        /// One unit wide and two units tall.
        /// </summary>
        public override Size DefaultSize => new(this.UnitSize.Width, this.UnitSize.Height * 2);

        /// <summary>
        /// Null when nothing is selected; the setter then clears both the container settings and
        /// the button text.
        /// </summary>
        private AccountOperation? selectedOperation;

        private AccountOperation? SelectedOperation
        {
            get => this.selectedOperation;
            set
            {
                this.selectedOperation = value;
                // The container holds the user's edited settings, and BuildConfirmation, Execute
                // and Update all receive these rather than the operation's own Settings.
                this.operationSettingsContainer.Settings = this.SelectedOperation?.Settings
                    .DeepCopy()
                    .ToList();

                this.executeButton.Text = this.SelectedOperation?.ButtonText;
            }
        }

        public override void Initialize()
        {
            base.Initialize();
            // Each controller is bound to a page element by ID; the settings container is created
            // but not initialized or wired to an event here.
            this.operationSettingsContainer = new SettingItemContainerViewController(this.Window.Browser, "settings_container");

            this.connectionSelector = new DropDownViewController(this.Window.Browser, "connection");
            this.connectionSelector.Initialize();
            this.connectionSelector.ValueChanged += this.ConnectionSelectorOnValueChanged;

            this.operationSelector = new DropDownViewController(this.Window.Browser, "operation");
            this.operationSelector.Initialize();
            this.operationSelector.ValueChanged += this.OperationSelectorOnValueChanged;

            this.executeButton = new ButtonViewController(this.Window.Browser, "execute_button");
            this.executeButton.Initialize();
            this.executeButton.Click += this.ExecuteButtonOnClick;
        }


        public override void Populate(PluginParameters? args = null)
        {
            base.Populate(args);
            this.connectionSelector.Populate();
            this.operationSelector.Populate();
            this.executeButton.Populate();

            // Only connections that are connected and expose at least one account operation are
            // offered.
            var connections = Core.Instance.Connections.Connected
                .Where(c => c.BusinessObjects.AccountOperations.Any())
                .ToArray();
            // With no such connection the dropdown is emptied, the not-found class is applied and
            // no operations are loaded.
            if (connections.Length == 0)
            {
                this.connectionSelector.SelectedItem = null;
                this.connectionSelector.Items = new List<ComboItem>();
                this.Window.Browser.UpdateHtml(ID_NO_OPERATIONS_AVAILABLE, HtmlAction.AddClass, CLASS_NOT_FOUND);
                return;
            }

            this.connectionSelector.Items = connections.Select(c => new ComboItem(c.Name, c)).ToList();
            // ConnectionSelectorOnValueChanged reads this SelectedItem to build the operation
            // list.
            this.connectionSelector.SelectedItem = this.connectionSelector.Items.First();
            this.Window.Browser.UpdateHtml(ID_NO_OPERATIONS_AVAILABLE, HtmlAction.AddClass, CLASS_NONE);
        }

        public override void OnConnectionStateChanged(Connection connection, ConnectionStateChangedEventArgs e)
        {
            // Two changes are ignored: a connection that connects without operations, and a
            // disconnect of a connection absent from the dropdown; every other change reaches the
            // base handler.
            switch (connection.State)
            {
                case ConnectionState.Connected when !connection.BusinessObjects.AccountOperations.Any():
                case ConnectionState.Disconnected
                    when this.connectionSelector.Items.Select(i => i.Value).OfType<Connection>().All(c => c.Id != connection.Id):
                    return;
            }

            base.OnConnectionStateChanged(connection, e);
        }

        public override void Dispose()
        {
            // Null-conditional calls allow Dispose to run even if Initialize never created the
            // controllers.
            this.connectionSelector?.Dispose();
            this.operationSelector?.Dispose();
            this.executeButton?.Dispose();
            this.operationSettingsContainer?.Dispose();

            base.Dispose();
        }

        private void ConnectionSelectorOnValueChanged(ViewController controller)
        {
            // With no selection or a non-Connection value, the operation list becomes empty, so
            // FirstOrDefault yields null.
            this.operationSelector.Items = (this.connectionSelector.SelectedItem?.Value as Connection)?.BusinessObjects?.AccountOperations
                .Select(o => new ComboItem(o.Name, o))
                .ToList() ?? new List<ComboItem>();

            this.operationSelector.SelectedItem = this.operationSelector.Items.FirstOrDefault();
        }

        private void OperationSelectorOnValueChanged(ViewController controller)
        {
            // The as-cast turns a missing or mismatched selection into null, which clears the
            // settings and button text.
            var operation = this.operationSelector.SelectedItem?.Value as AccountOperation;

            this.SelectedOperation = operation;
        }

        private void ExecuteButtonOnClick(object? sender, EventArgs e)
        {
            string? confirmationMessage = null;
            try
            {
                // If BuildConfirmation throws, the exception is logged and the operation does
                // not run.
                confirmationMessage = this.SelectedOperation?.BuildConfirmation(this.operationSettingsContainer.Settings);
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception);    
                return;
            }

            // Null here means either no operation is selected, so nothing runs, or the operation
            // needs no confirmation and runs immediately.
            if (confirmationMessage == null)
            {
                this.SelectedOperation?.Execute(this.operationSettingsContainer.Settings);
                return;
            }

            // The callback reads SelectedOperation and the container when the user answers, so it
            // runs whatever is selected at that moment.
            Application.Instance.Notifications.ShowMessageBox(new MessageBoxParameters
            {
                Buttons = MessageBoxButton.YesNo,
                Message = loc._(confirmationMessage),
                Callback = result =>
                {
                    if (result != MessageBoxResult.Yes) return;

                    this.SelectedOperation?.Execute(this.operationSettingsContainer.Settings);
                },
            }, this.ID);
        }

        public override void OnAsyncTimer()
        {
            base.OnAsyncTimer();
            // Each timer tick passes the current edited settings to the selected operation's
            // Update.
            this.SelectedOperation?.Update(this.operationSettingsContainer.Settings);
        }
    }
}
