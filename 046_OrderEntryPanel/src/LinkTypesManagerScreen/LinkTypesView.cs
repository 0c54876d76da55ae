/*
 * Binds the link types dialog's HTML to a view model by its bindable names. It has a fixed error
 * label, add, save and cancel buttons, and one row controller for each item in the bound "items"
 * collection. When the whole collection is replaced, every existing row is unbound and disposed
 * before new rows are built. Single additions go through the items factory, and single removals go
 * through a callback that unbinds and disposes the row. Each child controller is initialized and
 * populated before it is bound.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using LinkTypesManagerScreen.Models;
using LinkTypesManagerScreen.ViewControllers;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Converters;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace LinkTypesManagerScreen;

/// <summary>
/// Represents a view of binding context for linked panel.
/// </summary>
public class LinkTypesView : BindableView, ILocalizable
{
    /// <summary>
    /// Gets or sets view controllers of link type objects.
    /// </summary>
    [Bindable("items")]
    private IList<LinkingColorViewController> Controllers { get; set; }

    private readonly IHtmlBindable browser;
    private readonly LabelViewController errorLabel;
    private readonly ButtonViewController addButton;
    private readonly ButtonViewController saveButton;
    private readonly ButtonViewController cancelButton;

    /// <summary>
    /// Initializes a new instance of the <see cref="LinkTypesView"/> class.
    /// </summary>
    /// <param name="browser">HTML element to bind.</param>
    public LinkTypesView(IHtmlBindable browser)
    {
        this.browser = browser;

        // The label's visibility is driven through the element with id "error", which BindContext
        // toggles from the error text.
        this.errorLabel = new LabelViewController(browser, "error") { VisibilityElementId = "error" };
        this.errorLabel.Initialize();
        this.errorLabel.Populate();

        this.addButton = new ButtonViewController(this.browser, "add");
        this.addButton.Initialize();
        this.addButton.Populate();

        this.saveButton = new ButtonViewController(browser, "save");
        this.saveButton.Initialize();
        this.saveButton.Populate();

        this.cancelButton = new ButtonViewController(browser, "cancel");
        this.cancelButton.Initialize();
        this.cancelButton.Populate();

        // Starts empty so the items converter and Dispose can iterate it before any collection has
        // been bound.
        this.Controllers = new List<LinkingColorViewController>();
    }

    /// <inheritdoc />
    protected override void BindContext()
    {
        base.BindContext();

        // For example, binding a collection of three models disposes the old rows, clears the list
        // and returns three new rows. A null collection returns the now empty list instead.
        this.Bind("items")
            .WithConvertor(new ValueConverter<ObservableCollection<LinkingColorModel>>(
                value =>
                {
                    foreach (var controller in this.Controllers)
                    {
                        this.Unbind(controller);
                        controller.Dispose();
                    }

                    this.Controllers.Clear();

                    var list = value?
                        .Select(model => this.CreateController(model))
                        .ToList();

                    return list ?? this.Controllers;
                }))
            .WithItemsFactory(this.CreateController)
            .WithRemoveItemCallback(item =>
            {
                // Removed items that are not row controllers are ignored.
                if (item is not LinkingColorViewController controller)
                    return;
                
                this.Unbind(controller);
                controller.Dispose();
            });
        
        // The label is shown only when the error text is neither null nor empty.
        this.Bind(this.errorLabel, "visible", "error")
            .WithConvertor(new ValueConverter<string?>(error => !string.IsNullOrEmpty(error)))
            .ApplyValue();
        this.Bind(this.errorLabel, "text", "error")
            .ApplyValue();
        this.Bind(this.addButton, "command", "addCommand")
            .ApplyValue();
        this.Bind(this.saveButton, "enabled", "isAllowed")
            .ApplyValue();
        // Uses the single name "command", which the view model exposes as its save command.
        this.Bind(this.saveButton, "command")
            .ApplyValue();
        this.Bind(this.cancelButton, "command", "cancelCommand")
            .ApplyValue();
    }

    /// <inheritdoc />
    public override void Dispose()
    {
        base.Dispose();

        this.errorLabel.Dispose();
        this.addButton.Dispose();
        this.saveButton.Dispose();
        this.cancelButton.Dispose();

        // Row controllers are disposed too, which also destroys each row's HTML element.
        foreach (var controller in this.Controllers)
        {
            controller.Dispose();
        }
    }

    public void Localize()
    {
        this.addButton.Text = loc._("Add link type");
        this.saveButton.Text = loc._("Save");
        this.cancelButton.Text = loc._("Cancel");
    }

    /// <summary>
    /// Serves both the collection converter, which passes a model, and the items factory. Only an
    /// argument that is an IBindableEntity becomes the row's binding context, so with no argument
    /// the row is created unbound.
    /// </summary>
    private LinkingColorViewController CreateController(object? arg = null)
    {
        var linkingController = new LinkingColorViewController(this.browser);
        linkingController.Initialize();
        linkingController.Populate();

        if (arg is IBindableEntity bindable)
        {
            linkingController.BindingContext = bindable;
        }

        // Runs for every row created, including each row of a full rebuild.
        linkingController.ScrollIntoView();

        return linkingController;
    }
}
