using System;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.CustomHotkeys.Editors;

/// <summary>
/// The editor of one custom hotkey (absent from the repository; written from its callers CustomHotkeysViewController,
/// HotkeyListViewController and the editors built on it): a hotkey row (key combination, name) with an active switch and a
/// settings button (the hotkey's own settings, opened in the settings window; enabled when it has settings). An edit of the hotkey's data is announced by DataChanged, which the custom
/// hotkeys editor hands back to the container. Its obfuscated names (the program's other generation of these editors):
/// 낰 = RaiseDataChanged, 낒낕낮 = the settings button, 낿(sender, e) = its click, 낒() = its tooltip, 낿/낒(Action) =
/// add/remove a handler of "the row is being edited" (the hotkeys editor stops listening for keys then).
/// </summary>
internal class CustomHotkeyViewController : HotkeyItemViewController
{
    private Action editStarted;

    protected readonly CheckBoxViewController activeCheckBox;

    protected readonly ButtonViewController 낒낕낮;

    public CustomHotkeyInformation CustomHotkeyInformation { get; }

    /// <summary>Raised after the editor changed the hotkey's data.</summary>
    public event Action<CustomHotkeyInformation> DataChanged;

    public CustomHotkeyViewController(IHtmlBindable bindedObject, CustomHotkeyInformation customInfo, string templateName, string id = null)
        : base(bindedObject, customInfo, templateName, id)
    {
        CustomHotkeyInformation = customInfo;
        activeCheckBox = new CheckBoxViewController(bindedObject, ElementId + "_active");
        낒낕낮 = new ButtonViewController(bindedObject, ElementId + "_settings");
    }

    protected override void OnInitialize()
    {
        base.OnInitialize();

        activeCheckBox.Initialize();
        낒낕낮.Initialize();
    }

    protected override void OnPopulate()
    {
        base.OnPopulate();

        activeCheckBox.Checked = CustomHotkeyInformation.IsActive;
        activeCheckBox.Populate();
        낒낕낮.Enabled = CustomHotkeyInformation.HasSettings;
        낒낕낮.Tooltip = 낒();
        낒낕낮.Populate();
        BindedObject.UpdateHtml(ElementId, CustomHotkeyInformation.HasErrors ? HtmlAction.AddClass : HtmlAction.RemoveClass, CLASS_ERROR);
    }

    protected override void SubscribeEvents()
    {
        base.SubscribeEvents();

        activeCheckBox.ValueChanged += OnActiveChanged;
        낒낕낮.Click += 낿;
    }

    protected override void UnsubscribeEvents()
    {
        base.UnsubscribeEvents();

        activeCheckBox.ValueChanged -= OnActiveChanged;
        낒낕낮.Click -= 낿;
    }

    public override void Dispose()
    {
        base.Dispose();

        activeCheckBox.Dispose();
        낒낕낮.Dispose();
    }

    /// <summary>Adds a handler of "the row is being edited".</summary>
    public void 낿(Action handler) => editStarted += handler;

    public void 낒(Action handler) => editStarted -= handler;

    /// <summary>Tells the row's listeners that it is being edited (a lookup, drop-down or settings window opened).</summary>
    protected void RaiseEditStarted() => editStarted?.Invoke();

    /// <summary>Announces an edit of the hotkey's data.</summary>
    protected void RaiseDataChanged()
    {
        BindedObject.UpdateHtml(ElementId, CustomHotkeyInformation.HasErrors ? HtmlAction.AddClass : HtmlAction.RemoveClass, CLASS_ERROR);
        DataChanged?.Invoke(CustomHotkeyInformation);
    }

    protected void 낰() => RaiseDataChanged();

    /// <summary>The settings button's tooltip.</summary>
    protected virtual string 낒() => CustomHotkeyInformation.HasSettings ? "Settings of " + CustomHotkeyInformation.Name : string.Empty;

    /// <summary>The settings button: the hotkey's settings in the settings window.</summary>
    protected virtual void 낿(object sender, EventArgs e)
    {
        if (!CustomHotkeyInformation.HasSettings)
            return;

        RaiseEditStarted();
        Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
        {
            Name = g.qf.낤넁(),
            Marker = ElementId,
            Parameters = new PluginParameters(g.qf.낤넏(), CustomHotkeyInformation).Add(g.qf.냵(), 낒())
        });
    }

    private void OnActiveChanged(ViewController viewController)
    {
        CustomHotkeyInformation.IsActive = activeCheckBox.Checked;
        RaiseDataChanged();
    }
}
