// A row of the hotkeys editor is src/_'s HotkeyItemViewController:
// the list adds and removes its handlers of a click on the row (Clicked: the row takes the next key combination) and
// of its save button (SaveClicked, which the list handles as clearing the row's key) under the hidden names below; its key
// chip and empty placeholder are the Hotkeys folder's KeyTemplateViewController and EmptyTemplateViewController.
global using HotkeyItemViewController = 넎.HotkeyItemViewController;

namespace 넎;

partial class HotkeyItemViewController
{
    public void 낿(System.Action<HotkeyItemViewController> handler) => Clicked += handler;

    public void 낒(System.Action<HotkeyItemViewController> handler) => Clicked -= handler;

    public void 낭(System.Action<HotkeyItemViewController> handler) => SaveClicked += handler;

    public void 넌(System.Action<HotkeyItemViewController> handler) => SaveClicked -= handler;
}

partial class HotkeyItemViewController
{
    /// <summary>Marks the row with a CSS class (the custom hotkey rows add their own suffix).</summary>
    protected virtual void 낿(string cssClass) => BindedObject.UpdateHtml(ElementId, TradingPlatform.PresentationLayer.Plugins.HtmlAction.AddClass, cssClass);

    /// <summary>Takes a CSS class off the row.</summary>
    protected virtual void 낒(string cssClass) => BindedObject.UpdateHtml(ElementId, TradingPlatform.PresentationLayer.Plugins.HtmlAction.RemoveClass, cssClass);
}

/// <summary>Absent: a modifier chip of the row (the modifier's name), beside the key chip (KeyTemplateViewController).</summary>
internal class ModifierTemplateViewController : TradingPlatform.PresentationLayer.Plugins.ViewControllers.TemplateViewController
{
    private readonly TradingPlatform.BusinessLayer.NativeModifierKeys modifier;

    public ModifierTemplateViewController(TradingPlatform.PresentationLayer.Plugins.IHtmlBindable bindedObject, TradingPlatform.BusinessLayer.NativeModifierKeys modifier, string elementName, string parentId)
        : base(bindedObject, elementName, parentId) => this.modifier = modifier;

    protected override void OnPopulate()
    {
        base.OnPopulate();
        BindedObject.UpdateHtml(ElementId, TradingPlatform.PresentationLayer.Plugins.HtmlAction.SetInnerHtml, modifier.ToString());
    }
}
