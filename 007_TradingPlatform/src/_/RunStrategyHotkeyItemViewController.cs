/*
 * Strategy version of the generic script-info hotkey row, supplying a strategy lookup bound to
 * this row's "_lookup" element.
 */
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom.Collection;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using StrategyInfo = TradingPlatform.BusinessLayer.StrategyInfo;

namespace 난;

class RunStrategyHotkeyItemViewController : 냤.ScriptInfoHotkeyItemViewController<StrategyLookupViewController, StrategyInfo, RunStrategyCustomHotkeyInformation>
{
  public RunStrategyHotkeyItemViewController(IHtmlBindable bindable, RunStrategyCustomHotkeyInformation hotkeyInformation, string layoutResourceKey = null)
      : base(bindable, hotkeyInformation, layoutResourceKey)
  {
    // The base class uses lookupController in its initialize, populate, event and dispose paths,
    // so it must be set here.
    lookupController = new StrategyLookupViewController(bindable, ElementId + "_lookup");
  }
}
