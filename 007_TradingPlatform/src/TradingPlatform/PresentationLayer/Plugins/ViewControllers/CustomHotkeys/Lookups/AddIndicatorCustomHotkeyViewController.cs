/*
 * An indicator-choosing hotkey editor that plugs an IndicatorLookupViewController into the generic
 * lookup editor base.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.CustomHotkeys.Lookups;

#region Usings

using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom.Collection;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.CustomHotkeys.Editors;

#endregion


internal class AddIndicatorCustomHotkeyViewController : LookupCustomHotkeyViewController<IndicatorLookupViewController, IndicatorInfo, AddIndicatorCustomHotkeyInformation>
{
    public AddIndicatorCustomHotkeyViewController(IHtmlBindable a, AddIndicatorCustomHotkeyInformation b, string c = null)
        : base(a, b, c)
    {
        // Assigned after the base constructor because its element id, ElementId plus _name, is
        // only known then.
        LookupController = new IndicatorLookupViewController(a, ElementId + "_name");
    }
}
