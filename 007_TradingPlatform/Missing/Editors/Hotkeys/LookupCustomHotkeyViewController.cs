using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom.Collection;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.CustomHotkeys.Editors;

/// <summary>
/// The editor of a custom hotkey that runs a script (an indicator to add, a strategy to run): a lookup of the scripts whose
/// choice is the hotkey's ScriptInfo (absent from the repository; written from AddIndicatorCustomHotkeyViewController, which
/// sets LookupController in its constructor). The same job as the other generation's ScriptInfoHotkeyItemViewController.
/// </summary>
internal abstract class LookupCustomHotkeyViewController<TLookup, TScriptInfo, THotkeyInformation> : CustomHotkeyViewController
    where TLookup : ScriptInfoLookupViewController<TScriptInfo>
    where TScriptInfo : ScriptInfo
    where THotkeyInformation : ScriptInfoCustomHotkeyInformation<TScriptInfo>
{
    protected readonly THotkeyInformation hotkeyInfo;

    protected TLookup LookupController { get; set; }

    protected LookupCustomHotkeyViewController(IHtmlBindable bindedObject, THotkeyInformation hotkeyInformation, string id = null)
        : base(bindedObject, hotkeyInformation, "CustomHotkeyViewController", id)
    {
        hotkeyInfo = hotkeyInformation;
    }

    protected override void OnInitialize()
    {
        base.OnInitialize();
        LookupController.Initialize();
    }

    protected override void OnPopulate()
    {
        base.OnPopulate();
        LookupController.SelectedScriptInfo = hotkeyInfo.ScriptInfo;
        LookupController.Populate();
    }

    protected override void SubscribeEvents()
    {
        base.SubscribeEvents();
        LookupController.ValueChanged += OnLookupValueChanged;
    }

    protected override void UnsubscribeEvents()
    {
        base.UnsubscribeEvents();
        LookupController.ValueChanged -= OnLookupValueChanged;
    }

    public override void Dispose()
    {
        base.Dispose();
        LookupController.Dispose();
    }

    private void OnLookupValueChanged(ViewController source)
    {
        hotkeyInfo.ScriptInfo = LookupController.SelectedScriptInfo;
        낒낕낮.Enabled = hotkeyInfo.HasSettings;
        RaiseDataChanged();
    }
}
