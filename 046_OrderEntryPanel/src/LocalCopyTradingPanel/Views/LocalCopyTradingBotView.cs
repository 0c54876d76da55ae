/*
 * Drives the HTML editor for a single copy-trading bot, made of a fixed set of child view
 * controllers plus one row controller per dependency. The constructor creates each control against
 * a browser element id, BindContext ties those controls to the bound model's properties, and
 * Dispose releases them. Whenever the model's items value is replaced, the row controllers are
 * torn down and rebuilt; rows added or removed later go through the items factory and the remove
 * callback. A "Child connections" count label is rebuilt from the rows' models when the collection
 * changes or any row's isActive changes, and is written straight into the page.
 */
using System;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Linq;
using LocalCopyTradingPanel.Convertors;
using LocalCopyTradingPanel.Models;
using LocalCopyTradingPanel.ViewControllers;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Converters;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace LocalCopyTradingPanel.Views
{
    public class LocalCopyTradingBotView : BindableView, ILocalizable
    {
        /// <summary>
        /// Exposed to binding as "items". The setter moves the CollectionChanged handler from the
        /// old collection to the new one, so only the current collection updates the label. An
        /// unchanged value returns early, so the handler is never attached twice.
        /// </summary>
        [Bindable("items")]
        private ObservableCollection<LocalCopyTradingDependencyViewController> DependencyViewControllers
        {
            get => dependencyViewControllers;
            set
            {
                var previousValueCollection = dependencyViewControllers;
                if (!SetValue(ref dependencyViewControllers, value))
                    return;

                if (previousValueCollection != null)
                    previousValueCollection.CollectionChanged -= DependencyViewControllersOnCollectionChanged;

                if (dependencyViewControllers != null)
                    dependencyViewControllers.CollectionChanged += DependencyViewControllersOnCollectionChanged;

                // Replacing the collection raises no CollectionChanged event, so the label is
                // recomputed here.
                UpdateChildConnectionsLabel();
            }
        }

        /// <summary>
        /// Each control is created against its element id and then has Initialize and Populate
        /// called, in that order. All controls share the one browser.
        /// </summary>
        public LocalCopyTradingBotView(IHtmlBindable browser)
        {
            this.browser = browser;

            botNameTextBox = new TextBoxViewController(browser, "bot_name", true);
            botNameTextBox.Initialize();
            botNameTextBox.Populate();
            
            botDescriptionTextBox = new TextBoxViewController(this.browser, "bot_description", false);
            botDescriptionTextBox.Initialize();
            botDescriptionTextBox.Populate();

            connectionDropDown = new DropDownViewController(browser, "main_connection");
            connectionDropDown.Initialize();
            connectionDropDown.Populate();

            accountDropDown = new DropDownViewController(browser, "main_account");
            accountDropDown.Initialize();
            accountDropDown.Populate();

            settingsButton = new ButtonViewController(this.browser, "botSettings");
            settingsButton.Initialize();
            settingsButton.Populate();

            addDependencyButton = new ButtonViewController(browser, "addDependency");
            addDependencyButton.Initialize();
            addDependencyButton.Populate();

            noDependenciesLabel = new LabelViewController(browser, "noDependencies");
            noDependenciesLabel.Initialize();
            noDependenciesLabel.Populate();
            // Gives the label an element whose visibility can be toggled. It stays hidden until
            // the "visible" binding below sets it.
            noDependenciesLabel.VisibilityElementId = "noDependencies";
            noDependenciesLabel.Visible = false;

            tableHeaderController = new ViewController(browser, "tableHeader");
            tableHeaderController.Initialize();
            tableHeaderController.Populate();
            tableHeaderController.VisibilityElementId = "tableHeader";

            warningLabel = new LabelViewController(browser, "warningLabel");
            warningLabel.Initialize();
            warningLabel.Populate();
            warningLabel.VisibilityElementId = "warningLabel";
            warningLabel.Visible = false;

            openSymbolsMappingScreenButton = new ButtonViewController(this.browser, "mapping");
            openSymbolsMappingScreenButton.Initialize();
            openSymbolsMappingScreenButton.Populate();

            saveButton = new ButtonViewController(browser, "save");
            saveButton.Initialize();
            saveButton.Populate();

            cancelButton = new ButtonViewController(browser, "cancel");
            cancelButton.Initialize();
            cancelButton.Populate();

            // Assigning through the property, not the field, attaches the collection handler and
            // sets the first label, "Child connections (0)".
            DependencyViewControllers = new ObservableCollection<LocalCopyTradingDependencyViewController>();
        }

        protected override void BindContext()
        {
            base.BindContext();

            Bind(botNameTextBox, "text", "name");
            Bind(botNameTextBox, "tooltip", "botNameError");
            Bind(botDescriptionTextBox, "text", "description");
            Bind(connectionDropDown, "items", "connections").WithConvertor(new ConnectionInfosToComboItemsConverter());
            Bind(connectionDropDown, "selectedItem", "connection").WithConvertor(new ConnectionInfoToComboItemConverter());
            Bind(accountDropDown, "items", "accounts").WithConvertor(new AccountsToComboItemsConverter());
            Bind(accountDropDown, "selectedItem", "account").WithConvertor(new AccountToComboItemConverter());
            Bind(settingsButton, "command", "editCommand").ApplyValue();
            // Adding a dependency is enabled only once a main connection is selected.
            Bind(addDependencyButton, "enabled", "connection").WithConvertor(new ValueConverter<ConnectionInfo>(ci => ci != null)).ApplyValue();
            Bind(addDependencyButton, "command", "addCommand").ApplyValue();
            // This binding and the next are exact opposites: a null or empty list shows the
            // placeholder text, and any items show the table header instead.
            Bind(noDependenciesLabel, "visible", "items").WithConvertor(new ValueConverter<ObservableCollection<LocalCopyTradingDependencyModel>>(value => value == null || value.Count == 0)).ApplyValue();
            Bind(tableHeaderController, "visible", "items").WithConvertor(new ValueConverter<ObservableCollection<LocalCopyTradingDependencyModel>>(value => value != null && value.Count > 0)).ApplyValue();
            // The converter runs when the model's items collection is replaced as a whole. It
            // first unbinds and disposes every existing row, then builds a fresh collection of
            // rows from the new models. For a null value it returns the existing collection, which
            // is now empty.
            Bind("items")
                .WithConvertor(new ValueConverter<ObservableCollection<LocalCopyTradingDependencyModel>>(value =>
                {
                    foreach (var viewController in DependencyViewControllers)
                    {
                        Unbind(viewController);
                        viewController.Dispose();
                    }

                    // Clear raises CollectionChanged, so the label drops to "(0)" before the new
                    // collection arrives.
                    DependencyViewControllers.Clear();

                    if (value != null)
                        return new ObservableCollection<LocalCopyTradingDependencyViewController>(value.Select(model => CreateDependencyViewController(model)));

                    return DependencyViewControllers;
                }))
                .WithItemsFactory(CreateDependencyViewController)
                .WithRemoveItemCallback(i =>
                    {
                        // Ignores anything that isn't a row controller, so the callback can't
                        // throw on other items.
                        if (i is not LocalCopyTradingDependencyViewController viewController)
                            return;

                        // A row made without a model has no context to unbind, so only the dispose
                        // step runs for it.
                        if (viewController.BindingContext != null)
                            Unbind(viewController.BindingContext);
                        viewController.Dispose();
                    });
            // The warning shows only for a non-empty string. Null and "" both hide it.
            Bind(warningLabel, "visible", "warning").WithConvertor(new ValueConverter<string>(w => !string.IsNullOrEmpty(w)));
            Bind(warningLabel, "text", "warning");
            Bind(openSymbolsMappingScreenButton, "text", "mapsButtonText").ApplyValue();
            Bind(openSymbolsMappingScreenButton, "enabled", "connection").WithConvertor(new ValueConverter<ConnectionInfo>(ci => ci != null)).ApplyValue();
            Bind(openSymbolsMappingScreenButton, "command", "openSymbolsMappingScreenCommand").ApplyValue();
            Bind(saveButton, "enabled", "isAllowed").ApplyValue();
            Bind(saveButton, "command").ApplyValue();
            Bind(cancelButton, "command", "cancelCommand").ApplyValue();
        }

        /// <summary>
        /// Releases every control created in the constructor, then every row still in the current
        /// collection.
        /// </summary>
        public override void Dispose()
        {
            base.Dispose();

            botNameTextBox.Dispose();
            botDescriptionTextBox.Dispose();
            connectionDropDown.Dispose();
            accountDropDown.Dispose();
            settingsButton.Dispose();
            addDependencyButton.Dispose();
            noDependenciesLabel.Dispose();
            tableHeaderController.Dispose();
            warningLabel.Dispose();
            openSymbolsMappingScreenButton.Dispose();
            saveButton.Dispose();
            cancelButton.Dispose();
            foreach (var viewController in DependencyViewControllers)
            {
                viewController.Dispose();
            }
        }

        /// <summary>
        /// Sets only the fixed texts here. The count label gets its localized base text each time
        /// it is rebuilt.
        /// </summary>
        public void Localize()
        {
            settingsButton.Text = loc._("Advanced settings");
            noDependenciesLabel.Text = loc._("No child connections were set up.");
            saveButton.Text = loc._("Save");
            cancelButton.Text = loc._("Cancel");
        }

        private void DependencyViewControllersOnCollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            UpdateChildConnectionsLabel();
        }

        private void UpdateChildConnectionsLabel()
        {
            ChildConnectionsLabel = BuildChildConnectionsLabel();
        }

        /// <summary>
        /// The label is built from the rows' binding contexts, which Cast requires to be dependency
        /// models. For example, with 3 rows and 2 active, inactive is 1 and the result is "Child
        /// connections (2/3)". If all 3 are active, it is "Child connections (3)". With no rows, it
        /// is "Child connections (0)".
        /// </summary>
        private string BuildChildConnectionsLabel()
        {
            var baseLabel = loc._("Child connections");
            var viewModels = DependencyViewControllers
                .Select(c => c.BindingContext)
                .Cast<LocalCopyTradingDependencyModel>()
                .ToArray();

            if (viewModels.Length == 0)
                return $"{baseLabel} (0)";

            var active = viewModels.Count(d => d.IsActive);
            var inactive = viewModels.Count(d => !d.IsActive);

            if (inactive == 0)
                return $"{baseLabel} ({active})";

            return $"{baseLabel} ({active}/{viewModels.Length})";
        }

        /// <summary>
        /// The model parameter is optional and of type object so the method can also serve as the
        /// items factory.
        /// </summary>
        private LocalCopyTradingDependencyViewController CreateDependencyViewController(object model = null)
        {
            var viewController = new LocalCopyTradingDependencyViewController(browser);
            viewController.Initialize();
            viewController.Populate();

            if (model is IBindableEntity modelBindableEntity)
            {
                viewController.BindingContext = modelBindableEntity;
                // Ties this view's label to the row's isActive. The converter ignores the bool it
                // receives and rebuilds the whole label, so toggling any one row refreshes the
                // totals.
                Bind(this, "label", modelBindableEntity, "isActive").WithConvertor(new ValueConverter<bool>(_ => BuildChildConnectionsLabel()));
            }

            // Every row gets its deleteCommand binding, whether or not a model was supplied.
            Bind(viewController, "deleteCommand").ApplyValue();
            return viewController;
        }

        /// <summary>
        /// Exposed to binding as "label" so the per-row isActive bindings can set it.
        /// </summary>
        [Bindable("label")]
        private string ChildConnectionsLabel
        {
            get => childConnectionsLabel;
            set
            {
                if (!SetValue(ref childConnectionsLabel, value))
                    return;

                // The element's HTML is replaced only when the text actually changes, which
                // SetValue reports.
                browser.UpdateHtml("childConnectionsLabel", HtmlAction.Html, childConnectionsLabel);
            }
        }
        
        private readonly TextBoxViewController botNameTextBox;
        private readonly TextBoxViewController botDescriptionTextBox;
        private readonly DropDownViewController connectionDropDown;
        private readonly DropDownViewController accountDropDown;
        private readonly ButtonViewController settingsButton;
        private readonly ButtonViewController addDependencyButton;
        private readonly LabelViewController noDependenciesLabel;
        private readonly ViewController tableHeaderController;
        /// <summary>
        /// This is the only field that is not readonly, because the "items" binding replaces the
        /// whole collection.
        /// </summary>
        private ObservableCollection<LocalCopyTradingDependencyViewController> dependencyViewControllers;
        private string childConnectionsLabel;
        private readonly LabelViewController warningLabel;
        private readonly ButtonViewController openSymbolsMappingScreenButton;
        private readonly ButtonViewController saveButton;
        private readonly ButtonViewController cancelButton;
        /// <summary>
        /// The browser is kept for row controllers created later and for writing the count label.
        /// </summary>
        private readonly IHtmlBindable browser;
    }
}
