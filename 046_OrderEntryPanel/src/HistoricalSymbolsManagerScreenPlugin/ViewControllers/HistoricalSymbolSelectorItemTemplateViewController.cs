/*
 * One entry in an HTML-template list of historical symbols. Clicking the element sets Active,
 * which toggles the active CSS class and raises Selected. Its remove button opens a confirmation
 * popup whose callback removes the symbol through Core. Initialize must run before Populate and
 * Dispose, because OnInitialize creates the button controller that both of them use. The label
 * text is refreshed whenever the symbol raises Updated.
 */
namespace HistoricalSymbolsManagerScreenPlugin.ViewControllers;

using System;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

/// <summary>
///     Represents <see cref="HistoricalSymbol" /> user control.
/// </summary>
internal sealed class HistoricalSymbolSelectorItemTemplateViewController : TemplateViewController
{
    public event Action<ViewController, HistoricalSymbol> Selected;

    private ButtonViewController removeHistoricalSymbolButtonViewController;

    private readonly HistoricalSymbol historicalSymbol;

    private bool active;

    /// <summary>
    ///     Gets a value indicating whether this element is active
    /// </summary>
    public bool Active
    {
        get
        {
            return active;
        }

        set
        {
            // Assigning the current value does nothing, so repeated clicks on an active item do
            // not raise Selected again.
            if (active == value)
            {
                return;
            }

            active = value;
            this.BindedObject.UpdateHtml(this.ElementId, active ? HtmlAction.Add : HtmlAction.Remove, "active");

            // Only activation raises Selected; deactivation just removes the CSS class.
            if (active)
            {
                this.Selected?.Invoke(this, historicalSymbol);
            }
        }
    }

    /// <summary>
    ///     Default instance constructor.
    /// </summary>
    public HistoricalSymbolSelectorItemTemplateViewController(IHtmlBindable bindedObject, string templateName, HistoricalSymbol hSymbol)
        : base(bindedObject, templateName, null)
    {
        historicalSymbol = hSymbol;
    }

    /// <summary>
    ///     Called when this object is disposing.
    /// </summary>
    public override void Dispose()
    {
        // Requires OnInitialize to have run, since that is where the button controller is created.
        this.removeHistoricalSymbolButtonViewController.Dispose();
        base.Dispose();
    }

    public void RemoveFromDocument()
    {
        // Removes the element from the page by running a script that clears its outerHTML; the
        // target id is empty because the action is a script.
        this.BindedObject.UpdateHtml(
           string.Empty,
           HtmlAction.Script,
           $"document.getElementById('{this.ElementId}').outerHTML = ''");
    }

    protected override void OnInitialize()
    {
        base.OnInitialize();

        // The button controller is bound to this item's own element id.
        this.removeHistoricalSymbolButtonViewController = new(this.BindedObject, this.ElementId);
        this.removeHistoricalSymbolButtonViewController.Initialize();

        this.removeHistoricalSymbolButtonViewController.Click += this.RemoveHistoricalSymbolButtonViewController_Click;
        this.historicalSymbol.Updated += this.HistoricalSymbol_Updated;
    }

    protected override void OnPopulate()
    {
        base.OnPopulate();

        this.removeHistoricalSymbolButtonViewController.Populate();

        this.UpdateSymbolName();
    }

    protected override void SubscribeEvents()
    {
        base.SubscribeEvents();
        // Wired to the element's onclick event despite the handler's name.
        this.BindedObject.AddEventHandler(this.ElementId, "onclick", this.OnMouseDown, true, "value");
    }

    protected override void UnsubscribeEvents()
    {
        base.UnsubscribeEvents();
        this.BindedObject.RemoveEventHandler(this.ElementId, "onclick", this.OnMouseDown);
    }

    private void OnMouseDown(string elementId, object args)
    {
        this.Active = true;
    }

    private void UpdateSymbolName()
    {
        BindedObject.UpdateHtml(this.LabelId, HtmlAction.InnerText, historicalSymbol.Name);
    }

    private void RemoveHistoricalSymbolButtonViewController_Click(object sender, EventArgs e)
    {
        // The popup is placed relative to the button, 40 up and 5 left, e.g. a button at (100,
        // 200) gives (95, 160).
        Point point = removeHistoricalSymbolButtonViewController.Bounds.Location;
        point.Y -= 40;
        point.X -= 5;

        // This method changes neither the list nor the element; removal happens only if the popup
        // invokes the CALLBACK action.
        Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
        {
            Name = "ConfirmationPopupPlugin",
            Parameters = new PluginParameters()
                .Add("POSITION", point)
                .Add("TEXT", loc._("Are you sure you want to delete this item?"))
                .Add("CALLBACK", new Action(() => Core.Instance.RemoveHistoricalSymbol(historicalSymbol)))
        });
    }

    private void HistoricalSymbol_Updated(Symbol symbol)
    {
        this.UpdateSymbolName();
    }
}
