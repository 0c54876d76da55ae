/*
 * Base for hotkey editors whose value is chosen through one button. It creates, initializes,
 * populates, wires and disposes the button alongside the base editor, and leaves the click action
 * to subclasses through Button_Click.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.CustomHotkeys.Editors;

#region Usings

using System;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom;

#endregion


internal abstract class ButtonCustomHotkeyViewController : CustomHotkeyViewController
{
    /// <summary>
    /// Button
    /// </summary>
    protected readonly ButtonViewController button;

    /// <summary>
    /// Constructor
    /// </summary>
    /// <param name="bindedObject">HTML bindable object</param>
    /// <param name="customInfo">Custom hotkey info</param>
    /// <param name="id">Controller id</param>
    protected ButtonCustomHotkeyViewController(IHtmlBindable bindedObject, CustomHotkeyInformation customInfo, string id = null)
        : base(bindedObject, customInfo, "CustomHotkeyViewController", id)
    {
        // Created in the constructor so the button exists before OnInitialize and SubscribeEvents
        // use it.
        button = new ButtonViewController(bindedObject, $"{ElementId}_button");
    }

    /// <inheritdoc />
    protected override void OnInitialize()
    {
        base.OnInitialize();

        button.Initialize();
        // Tags the editor's main element with button-selected once the button is initialized.
        BindedObject.UpdateHtml(ElementId, HtmlAction.AddClass, "button-selected");
    }

    /// <inheritdoc />
    protected override void OnPopulate()
    {
        base.OnPopulate();

        button.Populate();
    }

    /// <inheritdoc />
    protected override void SubscribeEvents()
    {
        base.SubscribeEvents();

        // Bound to the virtual Button_Click, so a subclass override runs on click; without an
        // override, a click does nothing.
        button.Click += Button_Click;
    }

    /// <inheritdoc />
    protected override void UnsubscribeEvents()
    {
        base.UnsubscribeEvents();

        button.Click -= Button_Click;
    }

    /// <inheritdoc />
    public override void Dispose()
    {
        // The base editor is disposed first, then the button.
        base.Dispose();

        button.Dispose();
    }

    /// <summary>
    /// Handles the click event from the button.
    /// </summary>
    protected virtual void Button_Click(object a, System.EventArgs b)
    {
    }
}
