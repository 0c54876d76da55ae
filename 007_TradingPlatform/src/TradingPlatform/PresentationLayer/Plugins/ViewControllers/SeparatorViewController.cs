namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers;

#region Usings

using TradingPlatform.BusinessLayer;

#endregion

/// <summary>
/// Represents a separator with a text label.
/// </summary>
public class SeparatorViewController : ViewController, ILocalizable
{
    private string label;

    /// <summary>
    /// Separator text
    /// </summary>
    public string Label
    {
        get => label;

        set
        {
            // SetValue returns false when the value is unchanged, so the HTML is only rewritten on
            // a real change.
            if (!SetValue(ref label, value))
            {
                return;
            }

            UpdateLabel();
        }
    }

    /// <summary>
    /// Id attribute of main HTML element
    /// </summary>
    protected override string MainElementId => ElementId;

    /// <summary>
    /// Constructor
    /// </summary>
    /// <param name="bindedObject">HTML bindable object</param>
    /// <param name="elementId">Id of main element</param>
    public SeparatorViewController(IHtmlBindable bindedObject, string elementId)
        : base(bindedObject, elementId)
    {
    }

    /// <inheritdoc />
    protected override void OnPopulate()
    {
        base.OnPopulate();

        UpdateLabel();
    }

    /// <inheritdoc />
    public void Localize()
    {
        UpdateLabel();
    }

    private void UpdateLabel()
    {
        // The label is passed through loc._ on every update, which is why Localize only needs to
        // call this again.
        BindedObject.UpdateHtml($"{LabelId}", HtmlAction.SetInnerHtml, loc._(Label));
    }
}
