using System;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace 넎;

/// <summary>
/// One row of the hotkeys editor (absent from the repository; written from its callers HotkeyListViewController,
/// CustomHotkeyEditViewController and the custom hotkey editors): it shows the hotkey's name and key combination. A click
/// on its key makes it the row that takes the next key combination typed (the list's Activated handlers), its clear
/// button unbinds it (the Cleared handlers); IsActive marks the row that listens.
/// </summary>
internal class 넎낵 : TemplateViewController
{
    internal const string ActiveClass = "active";

    private bool isActive;
    private Action<넎낵> activated;
    private Action<넎낵> cleared;

    public HotkeyInformation HotkeyInformation { get; }

    public 넎낵(IHtmlBindable bindedObject, HotkeyInformation hotkeyInformation, string templateName, string parentId = null)
        : base(bindedObject, templateName, parentId)
    {
        HotkeyInformation = hotkeyInformation;
    }

    /// <summary>The row that takes the next key combination.</summary>
    public bool IsActive
    {
        get => isActive;
        set
        {
            if (isActive == value)
                return;

            isActive = value;
            if (value)
                낿(ActiveClass);
            else
                낒(ActiveClass);
        }
    }

    /// <summary>The key combination as the row shows it ("Ctrl + Shift + F5"), empty when nothing is bound.</summary>
    public string KeyText
    {
        get
        {
            if (HotkeyInformation.Key == NativeKey.None)
                return string.Empty;

            var text = string.Empty;
            if (HotkeyInformation.Modifiers.HasFlag(NativeModifierKeys.Control))
                text += "Ctrl + ";
            if (HotkeyInformation.Modifiers.HasFlag(NativeModifierKeys.Shift))
                text += "Shift + ";
            if (HotkeyInformation.Modifiers.HasFlag(NativeModifierKeys.Alt))
                text += "Alt + ";
            return text + HotkeyInformation.Key;
        }
    }

    /// <summary>Adds/removes a handler of the row's activation (a click on its key).</summary>
    public void 낿(Action<넎낵> handler) => activated += handler;

    public void 낒(Action<넎낵> handler) => activated -= handler;

    /// <summary>Adds/removes a handler of the row's clear button.</summary>
    public void 낭(Action<넎낵> handler) => cleared += handler;

    public void 넌(Action<넎낵> handler) => cleared -= handler;

    /// <summary>Marks the row with a CSS class.</summary>
    protected virtual void 낿(string cssClass) => BindedObject.UpdateHtml(ElementId, HtmlAction.AddClass, cssClass);

    /// <summary>Takes a CSS class off the row.</summary>
    protected virtual void 낒(string cssClass) => BindedObject.UpdateHtml(ElementId, HtmlAction.RemoveClass, cssClass);

    protected override void OnPopulate()
    {
        base.OnPopulate();

        BindedObject.UpdateHtml(ElementId + "_name", HtmlAction.SetInnerHtml, HotkeyInformation.Name);
        BindedObject.UpdateHtml(ElementId + "_key", HtmlAction.SetInnerHtml, KeyText);
    }

    protected override void SubscribeEvents()
    {
        base.SubscribeEvents();

        BindedObject.AddEventHandler(ElementId + "_key", "onclick", OnKeyClick, true, "value");
        BindedObject.AddEventHandler(ElementId + "_clear", "onclick", OnClearClick, true, "value");
    }

    protected override void UnsubscribeEvents()
    {
        base.UnsubscribeEvents();

        BindedObject.RemoveEventHandler(ElementId + "_key", "onclick", OnKeyClick);
        BindedObject.RemoveEventHandler(ElementId + "_clear", "onclick", OnClearClick);
    }

    private void OnKeyClick(string source, object args) => activated?.Invoke(this);

    private void OnClearClick(string source, object args) => cleared?.Invoke(this);
}
