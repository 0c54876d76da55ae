/*
 * Drives an HTML combo box that also accepts free text not found among its items. Typed text
 * arrives through OnTextChanged and goes to TextValue, which either selects the item whose title
 * matches or keeps the text as a custom value and writes it to the element. TextValue reads from
 * the custom value first and the selected item second. PopulateSelectedItem clears the custom
 * value so the selected item's title is shown again.
 */
using System.Linq;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace HistoryImportFromFileScreenPlugin;

/// <summary>
/// Represents controller for editing html combo boxes with ability to add extra items manually
/// </summary>
public class TextBoxWithAutoCompleteViewController : ComboBoxViewController
{
    #region Properties

    private string customTextValue;

    /// <summary>
    /// Gets or sets the TextValue
    /// </summary>
    public string TextValue
    {
        // Custom text wins. Otherwise the selected item's Value is returned, or null when nothing
        // is selected or the Value is not a string. The setter matches on Title, so text that
        // selects an item by its title reads back as that item's Value.
        get => this.customTextValue ?? base.SelectedItem?.Value as string;
        set
        {
            // Only an exact title match selects an item. Any other text, including text that
            // differs only in case, becomes custom text and raises a value change with a null
            // argument.
            ComboItem item = base.Items.FirstOrDefault(i => i.Title == value);
            if (item != null)
            {
                base.SelectedItem = item;
                this.customTextValue = null;
            }
            else
            {
                this.customTextValue = value;
                this.UpdateTextHtmlValue();
                base.OnValueChanged(null);
            }
        }
    }
    #endregion

    public TextBoxWithAutoCompleteViewController(IHtmlBindable bindedObject, string elementId)
        : base(bindedObject, elementId)
    {
    }

    #region Methods

    protected override void OnTextChanged(string text)
    {
        this.TextValue = text;
    }

    protected override void PopulateSelectedItem()
    {
        this.customTextValue = null;
        this.UpdateTextHtmlValue();
    }

    private void UpdateTextHtmlValue()
    {
        string htmlText = this.customTextValue;
        if (System.String.IsNullOrEmpty(htmlText))
        {
            htmlText = base.SelectedItem?.Title;
        }
        // Shows the custom text if there is any, otherwise the selected item's title, otherwise an
        // empty string rather than null.
        base.BindedObject.UpdateHtml(base.ValueId, HtmlAction.Attribute, htmlText ?? System.String.Empty);
    }
    #endregion
}
