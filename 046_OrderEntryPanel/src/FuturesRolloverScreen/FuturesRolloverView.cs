/*
 * Builds the dialog for futures rollover settings: it wraps HTML elements in view controllers,
 * fills the drop-downs from enum values and binds every control to a data context that holds the
 * settings, the available and selected connections, an error text, a progress text and the
 * commands. The constructor creates and prepares each controller, and BindContext then wires them
 * to the context's properties, with converters that drive visibility, enabled state and text.
 * Clicking the connections button rebuilds a checkable context menu from the current connections
 * and opens it through the ContextMenuPlugin. Closing the menu removes the bindings that were made
 * for that opening.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using FuturesRolloverScreen.Models;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Converters;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace FuturesRolloverScreen
{
    internal class FuturesRolloverView : BindableView, ILocalizable
    {
        /// <summary>
        /// Each controller wraps the browser element whose id is passed to it in the constructor.
        /// </summary>
        private readonly ButtonViewController connectionsButton;
        private readonly DropDownViewController rolloverMethodDropDown;
        private readonly NumericViewController daysTillExpirationNumeric;
        private readonly DropDownViewController directionDropDown;
        private readonly DropDownViewController chartDrawingsAdjustmentDropDown;
        private readonly NumericViewController drawingsPriceAdjustmentOffsetNumeric;
        private readonly LabelViewController errorLabel;
        private readonly ButtonViewController cancelButton;
        private readonly ButtonViewController rolloverButton;
        /// <summary>
        /// Built once with no items; ConnectionsButtonOnClick replaces its item list on every
        /// opening.
        /// </summary>
        private readonly NativeContextMenu connectionsMenu;
        /// <summary>
        /// The "All" entry is created once and reused at the top of every menu opening, so its
        /// bindings from BindContext persist across openings.
        /// </summary>
        private readonly NativeMenuItem allConnectionsItem;
        private Connection[] connections;
        private bool isAllConnectionsSelected;

        /// <summary>
        /// The attribute name matches the context property that BindContext ties to this field,
        /// which gives the click handler its list of connections to enumerate.
        /// </summary>
        [Bindable("connections")]
        private Connection[] Connections
        {
            get => this.connections;
            set
            {
                this.SetValue(ref this.connections, value, null, nameof (Connections));
            }
        }

        /// <summary>
        /// Read by FormatConnections to choose between the word "all" and the list of names.
        /// </summary>
        [Bindable("isAllConnectionsSelected")]
        private bool IsAllConnectionsSelected
        {
            get => this.isAllConnectionsSelected;
            set
            {
                this.SetValue(ref this.isAllConnectionsSelected, value, null, nameof (IsAllConnectionsSelected));
            }
        }

        public FuturesRolloverView(IHtmlBindable browser)
        {
            this.connectionsButton = new ButtonViewController(browser, "connections");
            this.connectionsButton.Initialize();
            this.connectionsButton.Populate();
            this.connectionsButton.Click += new EventHandler(this.ConnectionsButtonOnClick);
            // Each enum value becomes one item whose text is its localized description and whose
            // value is the enum itself, so EnumToComboItemConverter can map the context's enum to
            // the matching item.
            this.rolloverMethodDropDown = new DropDownViewController(browser, "rolloverMethod")
            {
                Items = ((IEnumerable<RolloverMethod>) Enum.GetValues(typeof (RolloverMethod))).Cast<RolloverMethod>().Select<RolloverMethod, ComboItem>((Func<RolloverMethod, ComboItem>) (s => new ComboItem(loc._(s.GetDescription()), (IComparable) s))).ToList<ComboItem>()
            };
            // Every controller is initialized and then populated right after it is created, before
            // BindContext binds anything to it.
            this.rolloverMethodDropDown.Initialize();
            this.rolloverMethodDropDown.Populate();
            // Limits the input to whole days from 0 to 365.
            this.daysTillExpirationNumeric = new NumericViewController(browser, "daysCount")
            {
                Minimum = 0M,
                Maximum = 365M,
                Increment = 1M,
                DecimalPlaces = 0,
                VisibilityElementId = "daysCount"
            };
            this.daysTillExpirationNumeric.Initialize();
            this.daysTillExpirationNumeric.Populate();
            this.directionDropDown = new DropDownViewController(browser, "direction")
            {
                Items = ((IEnumerable<RolloverDirection>) Enum.GetValues(typeof (RolloverDirection))).Cast<RolloverDirection>().Select<RolloverDirection, ComboItem>((Func<RolloverDirection, ComboItem>) (d => new ComboItem(loc._(d.GetDescription()), (IComparable) d))).ToList<ComboItem>()
            };
            this.directionDropDown.Initialize();
            this.directionDropDown.Populate();
            this.chartDrawingsAdjustmentDropDown = new DropDownViewController(browser, "drawingsAdjustment")
            {
                Items = ((IEnumerable<RolloverPriceAdjustment>) Enum.GetValues(typeof (RolloverPriceAdjustment))).Cast<RolloverPriceAdjustment>().Select<RolloverPriceAdjustment, ComboItem>((Func<RolloverPriceAdjustment, ComboItem>) (a => new ComboItem(loc._(a.GetDescription()), (IComparable) a))).ToList<ComboItem>()
            };
            this.chartDrawingsAdjustmentDropDown.Initialize();
            this.chartDrawingsAdjustmentDropDown.Populate();
            // The offset may be any whole number in the Int32 range, so values passed through
            // IntDecimalConverter fit an int.
            this.drawingsPriceAdjustmentOffsetNumeric = new NumericViewController(browser, "drawingPriceOffset")
            {
                Minimum = new decimal(int.MinValue),
                Maximum = new decimal(int.MaxValue),
                Increment = 1M,
                DecimalPlaces = 0,
                VisibilityElementId = "drawingPriceOffset"
            };
            this.drawingsPriceAdjustmentOffsetNumeric.Initialize();
            this.drawingsPriceAdjustmentOffsetNumeric.Populate();
            this.errorLabel = new LabelViewController(browser, "error")
            {
                VisibilityElementId = "error"
            };
            this.errorLabel.Initialize();
            this.errorLabel.Populate();
            this.cancelButton = new ButtonViewController(browser, "cancel");
            this.cancelButton.Initialize();
            this.cancelButton.Populate();
            this.rolloverButton = new ButtonViewController(browser, "rollover");
            this.rolloverButton.Initialize();
            this.rolloverButton.Populate();
            // KeepCheckboxMenuOpened leaves the menu open after a toggle, so several connections
            // can be checked in one opening.
            this.allConnectionsItem = new NativeMenuItem()
            {
                IsCheckable = true,
                ClickType = NativeMenuClickType.KeepCheckboxMenuOpened
            };
            // OnClosedCallback runs when the menu closes and removes the bindings made in
            // ConnectionsButtonOnClick.
            this.connectionsMenu = new NativeContextMenu(Array.Empty<NativeMenuItem>())
            {
                OnClosedCallback = new Action(this.OnClosedCallback)
            };
        }

        protected override void BindContext()
        {
            base.BindContext();
            // Ties the Bindable-tagged Connections and IsAllConnectionsSelected properties to the
            // context before any converter below reads them.
            this.Bind("connections").ApplyValue();
            this.Bind("isAllConnectionsSelected").ApplyValue();
            // The button is enabled only for a non-null, non-empty array, which keeps the click
            // handler from enumerating a missing list.
            this.Bind((IBindableEntity) this.connectionsButton, "enabled", "connections").WithConvertor((IBindingValueConverter) new ValueConverter<Connection[]>((Func<Connection[], object>) (items => (object) (bool) (items != null && ((IEnumerable<Connection>) items).Any<Connection>())))).ApplyValue();
            // The text depends on the current selection; for example two selected connections
            // named A and B, with "all" not selected, show as "A, B".
            this.Bind((IBindableEntity) this.connectionsButton, "text", "selectedConnections").WithConvertor((IBindingValueConverter) new ValueConverter<ObservableCollection<Connection>>(new Func<ObservableCollection<Connection>, object>(this.FormatConnections))).ApplyValue();
            // The "All" entry shares selectConnectionCommand with the per-connection entries.
            this.Bind((IBindableEntity) this.allConnectionsItem, "checked", "isAllConnectionsSelected").ApplyValue();
            this.Bind((IBindableEntity) this.allConnectionsItem, "command", "selectConnectionCommand").ApplyValue();
            this.Bind((IBindableEntity) this.rolloverMethodDropDown, "selectedItem", "rolloverMethod").WithConvertor((IBindingValueConverter) new EnumToComboItemConverter()).ApplyValue();
            // The day count matters only for the ExpiringSoon method, so the field is shown for
            // that method alone.
            this.Bind((IBindableEntity) this.daysTillExpirationNumeric, "visible", "rolloverMethod").WithConvertor((IBindingValueConverter) new ValueConverter<RolloverMethod>((Func<RolloverMethod, object>) (s => (object) (bool) (s == RolloverMethod.ExpiringSoon)))).ApplyValue();
            // IntDecimalConverter converts between the context's integer and the numeric control's
            // decimal.
            this.Bind((IBindableEntity) this.daysTillExpirationNumeric, "value", "daysTillExpiration").WithConvertor((IBindingValueConverter) new IntDecimalConverter()).ApplyValue();
            // Direction cannot be chosen when rolling over by open position (a method this version's RolloverMethod lacks,
            // so the direction stays enabled).
            this.Bind((IBindableEntity) this.directionDropDown, "enabled", "rolloverMethod").WithConvertor((IBindingValueConverter) new ValueConverter<RolloverMethod>((Func<RolloverMethod, object>) (rm => (object) (bool) (rm.ToString() != "OpenPosition")))).ApplyValue();
            // Uses the same enum-to-item mapping as the method drop-down, built on the items made
            // in the constructor.
            this.Bind((IBindableEntity) this.directionDropDown, "selectedItem", "direction").WithConvertor((IBindingValueConverter) new EnumToComboItemConverter()).ApplyValue();
            this.Bind((IBindableEntity) this.chartDrawingsAdjustmentDropDown, "selectedItem", "drawingsPriceAdjustment").WithConvertor((IBindingValueConverter) new EnumToComboItemConverter()).ApplyValue();
            // The offset field is shown only when drawings are adjusted to the security price.
            this.Bind((IBindableEntity) this.drawingsPriceAdjustmentOffsetNumeric, "visible", "drawingsPriceAdjustment").WithConvertor((IBindingValueConverter) new ValueConverter<RolloverPriceAdjustment>((Func<RolloverPriceAdjustment, object>) (s => (object) (bool) (s == RolloverPriceAdjustment.AdjustToSecurityPrice)))).ApplyValue();
            this.Bind((IBindableEntity) this.drawingsPriceAdjustmentOffsetNumeric, "value", "drawingsPriceAdjustmentOffset").WithConvertor((IBindingValueConverter) new IntDecimalConverter()).ApplyValue();
            // A null or empty error hides the label, and any other text shows it.
            this.Bind((IBindableEntity) this.errorLabel, "visible", "error").WithConvertor((IBindingValueConverter) new ValueConverter<string>((Func<string, object>) (e => (object) (bool) !string.IsNullOrEmpty(e)))).ApplyValue();
            this.Bind((IBindableEntity) this.errorLabel, "text", "error").ApplyValue();
            this.Bind((IBindableEntity) this.cancelButton, "command", "cancelCommand").ApplyValue();
            // Only the target name is given here, while every other binding also names a source
            // property.
            this.Bind((IBindableEntity) this.rolloverButton, "command").ApplyValue();
            // Both an error and a running operation, shown as non-empty progress text, switch the
            // enabled state off through these two bindings.
            this.Bind((IBindableEntity) this.rolloverButton, "enabled", "error").WithConvertor((IBindingValueConverter) new ValueConverter<string>((Func<string, object>) (e => (object) string.IsNullOrEmpty(e)))).ApplyValue();
            this.Bind((IBindableEntity) this.rolloverButton, "enabled", "progress").WithConvertor((IBindingValueConverter) new ValueConverter<string>((Func<string, object>) (p => (object) string.IsNullOrEmpty(p)))).ApplyValue();
            // While progress text exists it replaces the button caption, and once it is empty the
            // caption returns to the localized "Rollover".
            this.Bind((IBindableEntity) this.rolloverButton, "text", "progress").WithConvertor((IBindingValueConverter) new ValueConverter<string>((Func<string, object>) (p => string.IsNullOrEmpty(p) ? (object) loc._("Rollover") : (object) p))).ApplyValue();
        }

        public override void Dispose()
        {
            // Disposes the base view first, then every view controller created in the constructor.
            base.Dispose();
            this.connectionsButton.Dispose();
            this.rolloverMethodDropDown.Dispose();
            this.daysTillExpirationNumeric.Dispose();
            this.directionDropDown.Dispose();
            this.chartDrawingsAdjustmentDropDown.Dispose();
            this.drawingsPriceAdjustmentOffsetNumeric.Dispose();
            this.errorLabel.Dispose();
            this.cancelButton.Dispose();
            this.rolloverButton.Dispose();
        }

        /// <summary>
        /// Sets the static captions; the rollover button's text is also driven by the progress
        /// binding in BindContext.
        /// </summary>
        public void Localize()
        {
            this.allConnectionsItem.Text = loc._("All");
            this.rolloverMethodDropDown.Label = loc._("Rollover method");
            this.daysTillExpirationNumeric.Label = loc._("Days till expiration");
            this.directionDropDown.Label = loc._("Rollover direction");
            this.chartDrawingsAdjustmentDropDown.Label = loc._("Chart drawings adjustment");
            this.cancelButton.Text = loc._("Cancel");
            this.rolloverButton.Text = loc._("Rollover");
        }

        private void ConnectionsButtonOnClick(object sender, EventArgs e)
        {
            // Starts each opening with a fresh list holding the shared "All" entry and a
            // separator, so entries from an earlier opening are dropped.
            this.connectionsMenu.Items = new List<NativeMenuItem>()
            {
                this.allConnectionsItem,
                (NativeMenuItem) new NativeMenuSeparator()
            };
            // One checkable entry is made per connection, and the connection itself is stored in
            // Tag so the close callback can find these entries.
            foreach (Connection connection in this.Connections)
            {
                NativeMenuItem nativeMenuItem = new NativeMenuItem()
                {
                    Text = connection.Name,
                    Tag = (object) connection,
                    IsCheckable = true,
                    ClickType = NativeMenuClickType.KeepCheckboxMenuOpened
                };
                // An entry is checked only while the context's selection contains its connection,
                // and a null selection leaves every entry unchecked.
                this.Bind((IBindableEntity) nativeMenuItem, "checked", "selectedConnections").WithConvertor((IBindingValueConverter) new ValueConverter<ObservableCollection<Connection>>((Func<ObservableCollection<Connection>, object>) (items => items != null ? (object) items.Contains(connection) : (object) false))).ApplyValue();
                this.Bind((IBindableEntity) nativeMenuItem, "command", "selectConnectionCommand").ApplyValue();
                this.connectionsMenu.Items.Add(nativeMenuItem);
            }
            // The menu is shown by asking the application to open the ContextMenuPlugin with the
            // menu passed as its parameter.
            Application.Instance.SendCommand((ApplicationCommand) new ApplicationCommandOpenPlugin()
            {
                Name = "ContextMenuPlugin",
                Parameters = new PluginParameters("PARAMETER", (object) this.connectionsMenu)
            });
        }

        /// <summary>
        /// Only entries tagged with a Connection are unbound; the "All" entry has no tag and keeps
        /// its bindings, while per-opening bindings are removed instead of piling up across
        /// openings.
        /// </summary>
        private void OnClosedCallback()
        {
            foreach (NativeMenuItem connectionsMenuItem in this.connectionsMenu.Items.Where<NativeMenuItem>((System.Func<NativeMenuItem, bool>) (i => i.Tag is Connection)))
                this.Unbind((IBindableEntity) connectionsMenuItem);
        }

        /// <summary>
        /// A null or empty selection gives "click to select". Otherwise the all-selected flag wins
        /// and gives "all", and with the flag off the names are joined by commas.
        /// </summary>
        private string FormatConnections(IReadOnlyCollection<Connection> items)
        {
            if (items == null || !items.Any<Connection>())
                return loc._("click to select");
            return this.IsAllConnectionsSelected ? loc._("all") : string.Join(", ", items.Select<Connection, string>((Func<Connection, string>) (i => i.Name)));
        }
    }
}
