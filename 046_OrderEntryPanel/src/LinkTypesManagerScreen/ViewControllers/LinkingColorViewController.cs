/*
 * Drives one row of the link types list by instantiating the "linkingType" template inside
 * "typesContainer". It wires a name text box, a color picker and a delete button, whose element
 * ids are the row's ElementId followed by ":name", ":color" and ":delete". The child controllers
 * are initialized, bound to the row's model and populated along with the row. Disposing the row
 * disposes them and then removes the row's HTML element.
 */
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace LinkTypesManagerScreen.ViewControllers;

/// <summary>
/// Represents a view of linked panel binding context.
/// </summary>
public class LinkingColorViewController : TemplateViewController  
{
    private readonly TextBoxViewController nameTextBox;
    private readonly ColorPickerViewController colorPicker;
    private readonly ButtonViewController deleteButton;

    /// <summary>
    /// Initializes a new instance of the <see cref="LinkingColorViewController"/> class.
    /// </summary>
    /// <param name="bindedObject">HTML element to bind.</param>
    public LinkingColorViewController(IHtmlBindable bindedObject) : base(bindedObject, "linkingType", "typesContainer")
    {
        this.nameTextBox = new TextBoxViewController(bindedObject, this.ElementId + ":name", true);
        this.colorPicker = new ColorPickerViewController(bindedObject, this.ElementId + ":color");
        this.deleteButton = new ButtonViewController(bindedObject, this.ElementId + ":delete");
    }

    /// <inheritdoc />
    protected override void OnInitialize()
    {
        base.OnInitialize();
        this.nameTextBox.Initialize();
        this.colorPicker.Initialize();
        this.deleteButton.Initialize();
    }

    protected override void BindContext()
    {
        base.BindContext();
        this.Bind(this.nameTextBox, "text", "name")
            .ApplyValue();
        this.Bind(this.colorPicker, "color")
            .ApplyValue();
        this.Bind(this.deleteButton, "command")
            .ApplyValue();
        // The delete button gets the row's model as its own context. The view model's delete
        // handler reads the model from a view controller's BindingContext.
        this.deleteButton.BindingContext = this.BindingContext;
    }

    /// <inheritdoc />
    protected override void OnPopulate()
    {
        base.OnPopulate();
        this.nameTextBox.Populate();
        this.colorPicker.Populate();
        this.deleteButton.Populate();
    }
    
    /// <inheritdoc />
    public override void Dispose()
    {
        base.Dispose();
        this.nameTextBox.Dispose();
        this.colorPicker.Dispose();
        this.deleteButton.Dispose();
        // The children are disposed before the row's element is destroyed in the HTML.
        this.BindedObject.UpdateHtml(this.ElementId, HtmlAction.Destroy, string.Empty);
    }
}
