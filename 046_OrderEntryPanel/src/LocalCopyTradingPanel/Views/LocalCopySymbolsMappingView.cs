/*
 * Connects the HTML elements of a symbols-mapping page to a bindable context. The constructor
 * creates a controller for each label, button and table by its element id, then initializes and
 * populates it. Populate gives the table one column and two headers that share one mapper.
 * BindContext ties the controllers to context values: the commands, the warning text, the
 * empty-state flag and the two map collections. Localize fills in the static texts, and Dispose
 * releases controllers before the base view.
 */
namespace LocalCopyTradingPanel.Views;

using System.Collections.ObjectModel;
using global::LocalCopyTradingPanel.BusinessLayer.SymbolsMapping;
using global::LocalCopyTradingPanel.BusinessLayer.SymbolsMapping.Table;
using global::LocalCopyTradingPanel.Models;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Converters;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.Table;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.Table.Abstractions;

public class LocalCopySymbolsMappingView : BindableView, ILocalizable
{
    private readonly IHtmlBindable browser;

    private readonly ButtonViewController addSymbolButton;
    private readonly ButtonViewController cancelButton;
    private readonly ButtonViewController clearAllButton;
    private readonly LabelViewController noFoundAdditionalLabel;
    private readonly LabelViewController noFoundMainLabel;
    private readonly ButtonViewController saveButton;
    private readonly ButtonViewController selectSymbolButton;
    private readonly TableViewController table;
    private readonly LabelViewController warningLabel;

    /// <summary>
    /// Starts as false, so the first assignment of true in the constructor counts as a change and
    /// reaches the HTML update.
    /// </summary>
    private bool isNoFoundBlockVisible;

    public LocalCopySymbolsMappingView(IHtmlBindable browser)
    {
        this.browser = browser;

        this.noFoundMainLabel = new LabelViewController(browser, "noFoundMainText");
        this.noFoundMainLabel.Initialize();
        this.noFoundMainLabel.Populate();

        this.noFoundAdditionalLabel = new LabelViewController(browser, "noFoundAdditionalText");
        this.noFoundAdditionalLabel.Initialize();
        this.noFoundAdditionalLabel.Populate();

        this.selectSymbolButton = new ButtonViewController(browser, "noFoundBlock_add_symbol");
        this.selectSymbolButton.Initialize();
        this.selectSymbolButton.Populate();

        this.addSymbolButton = new ButtonViewController(browser, "addSymbol");
        this.addSymbolButton.Initialize();
        this.addSymbolButton.Populate();

        this.clearAllButton = new ButtonViewController(browser, "clearAll");
        this.clearAllButton.Initialize();
        this.clearAllButton.Populate();

        this.warningLabel = new LabelViewController(this.browser, "warningLabel");
        // The visibility target is the label's own element, so showing or hiding acts on the label
        // itself. It is set before Initialize and Populate.
        this.warningLabel.VisibilityElementId = this.warningLabel.ElementId;
        this.warningLabel.Initialize();
        this.warningLabel.Populate();

        this.saveButton = new ButtonViewController(this.browser, "save");
        this.saveButton.Initialize();
        this.saveButton.Populate();

        this.cancelButton = new ButtonViewController(browser, "cancel");
        this.cancelButton.Initialize();
        this.cancelButton.Populate();

        this.table = new TableViewController(browser, "table", new SymbolsMappingTableCellDataProvider());
        this.table.Initialize();
        this.table.Populate();

        // Setting true here shows "noFoundBlock", because the field starts false and the setter
        // only updates the HTML when the value changes.
        this.IsNoFoundBlockVisible = true;
    }

    [Bindable("isNotFoundVisible")]
    private bool IsNoFoundBlockVisible
    {
        get => this.isNoFoundBlockVisible;
        set
        {
            // SetValue returns false when the value is unchanged, so the HTML is not updated twice
            // for the same state.
            if (!this.SetValue(ref this.isNoFoundBlockVisible, value))
            {
                return;
            }

            this.browser.UpdateHtml("noFoundBlock", this.IsNoFoundBlockVisible ? HtmlAction.Show : HtmlAction.Hide, "none");
        }
    }

    public void Populate(ICopyTradingSymbolsMapper symbolsMapper)
    {
        this.table.AddColumn(null, true);
        // Both headers hold the same mapper. IsParent is the only thing that tells the parent
        // header from the dependent one.
        this.table.AddHeader(new SymbolsMappingHeaderDataObject { IsParent = true, CopyTradingSymbolsMapper = symbolsMapper });
        this.table.AddHeader(new SymbolsMappingHeaderDataObject { IsParent = false, CopyTradingSymbolsMapper = symbolsMapper });
    }

    protected override void BindContext()
    {
        // This button and addSymbolButton both run addCommand, so adding works the same from the
        // empty-state block and from the toolbar.
        this.Bind(this.selectSymbolButton, "command", "addCommand").ApplyValue();
        // The converter negates the flag. For example, when isNotFoundVisible is true, Add is
        // hidden while the empty-state block shows.
        this.Bind(this.addSymbolButton, "visible", "isNotFoundVisible")
            .WithConvertor(new ValueConverter<bool>(v => !v))
            .ApplyValue();
        this.Bind(this.addSymbolButton, "command", "addCommand").ApplyValue();
        this.Bind(this.clearAllButton, "visible", "isNotFoundVisible")
            .WithConvertor(new ValueConverter<bool>(v => !v))
            .ApplyValue();
        this.Bind(this.clearAllButton, "command", "clearAllCommand").ApplyValue();

        // Any non-empty warning shows the label. Null or "" hides it.
        this.Bind(this.warningLabel, "visible", "warning")
            .WithConvertor(new ValueConverter<string>(v => !string.IsNullOrEmpty(v)))
            .ApplyValue();
        this.Bind(this.warningLabel, "text", "warning").ApplyValue();

        // This is the inverse of the warning label. For example, the warning "x" shows the label
        // and disables Save, while an empty warning enables Save.
        this.Bind(this.saveButton, "enabled", "warning")
            .WithConvertor(new ValueConverter<string>(v => string.IsNullOrEmpty(v)))
            .ApplyValue();
        this.Bind(this.saveButton, "command", "saveCommand").ApplyValue();
        
        this.Bind(this.cancelButton, "command", "cancelCommand").ApplyValue();
        
        // Binds this view's own property marked isNotFoundVisible, so the context value reaches
        // its setter and the noFoundBlock element.
        this.Bind("isNotFoundVisible").ApplyValue();

        // A non-null list is wrapped into a new ObservableCollection<ITableDataObject>, and null
        // passes through as null. The items factory casts each item, giving null for items that
        // are not ITableDataObject.
        this.Bind(this.table, "columns", "maps")
            .WithConvertor(new ValueConverter<ObservableCollection<SymbolMapModel>>(v => v is not null ? new ObservableCollection<ITableDataObject>(v) : null))
            .WithItemsFactory(o => o as ITableDataObject)
            .ApplyValue();

        this.Bind(this.table, "rows", "dependencyMaps")
            .WithConvertor(new ValueConverter<ObservableCollection<DependencySymbolsMapsModel>>(v => v is not null ? new ObservableCollection<ITableDataObject>(v) : null))
            .WithItemsFactory(o => o as ITableDataObject)
            .ApplyValue();

        // The base binding runs after all bindings above are registered.
        base.BindContext();
    }
    
    public void Localize()
    {
        // The warning label is not set here, because its text comes from the warning binding.
        this.noFoundMainLabel.Text = loc._("No custom-mapped symbols");
        this.noFoundAdditionalLabel.Text = loc._("Add parent symbols for mapping");
        this.selectSymbolButton.Text = loc._("Select parent symbol");
        this.addSymbolButton.Text = loc._("Add");
        this.clearAllButton.Text = loc._("Clear all");
        this.saveButton.Text = loc._("Save");
        this.cancelButton.Text = loc._("Cancel");
    }
    
    public override void Dispose()
    {
        this.addSymbolButton.Dispose();
        this.clearAllButton.Dispose();
        this.warningLabel.Dispose();
        this.saveButton.Dispose();
        this.cancelButton.Dispose();
        this.table.Dispose();
        base.Dispose();
    }
}
