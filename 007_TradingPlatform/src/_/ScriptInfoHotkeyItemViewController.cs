/*
 * Generic hotkey row that edits the script chosen for a hotkey through a lookup controller
 * supplied by a subclass. Populate pushes hotkeyInfo.ScriptInfo into the lookup. A lookup change
 * writes the choice back, enables 낒낕낮 only when the hotkey reports HasSettings, and calls 낰().
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom.Collection;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace 냤;

class ScriptInfoHotkeyItemViewController<TLookup, TScriptInfo, THotkeyInformation>
  : CustomHotkeyViewController
  where TLookup : ScriptInfoLookupViewController<TScriptInfo>
  where TScriptInfo : ScriptInfo
  where THotkeyInformation : ScriptInfoCustomHotkeyInformation<TScriptInfo>
{
  protected readonly THotkeyInformation hotkeyInfo;
  /// <summary>
  /// Assigned by subclass constructors; every method below uses it without a null check.
  /// </summary>
  protected TLookup lookupController;
  
  public ScriptInfoHotkeyItemViewController(IHtmlBindable bindable, THotkeyInformation hotkeyInformation, string layoutResourceKey = null)
      : base(bindable, hotkeyInformation, 넎.Resources.낀넌넃, layoutResourceKey)
  {
    hotkeyInfo = hotkeyInformation;
  }

  protected override void OnInitialize()
  {
    base.OnInitialize();

    lookupController.Initialize();
    BindedObject.UpdateHtml(ElementId, HtmlAction.AddClass, "hotkeyitem-title");
  }

  protected override void OnPopulate()
  {
    base.OnPopulate();
    // Set before Populate so the lookup shows the stored script.
    lookupController.SelectedScriptInfo = hotkeyInfo.ScriptInfo;
    lookupController.Populate();
  }

  protected override void SubscribeEvents()
  {
    base.SubscribeEvents();

    lookupController.ValueChanged += OnLookupValueChanged;
  }

  protected override void UnsubscribeEvents()
  {
    base.UnsubscribeEvents();

    lookupController.ValueChanged -= OnLookupValueChanged;
  }

  public override void Dispose()
  {
    base.Dispose();

    lookupController.Dispose();
  }

  private void OnLookupValueChanged(ViewController source)
  {
    hotkeyInfo.ScriptInfo = lookupController.SelectedScriptInfo;

    낒낕낮.Enabled = hotkeyInfo.HasSettings;

    낰();
  }

  protected override string 낒()
  {
    if (hotkeyInfo.ScriptInfo != null)
    {
      // A script named Grid gives "Settings of Grid." and "Click to change." on two lines; with no
      // script the base text is used.
      return "Settings of " + hotkeyInfo.ScriptInfo.Name + ".\r\nClick to change.";
    }
    else
    {
      return base.낒();
    }
  }
}
