// The other generation of the custom hotkey editors (src/_: HotkeyListViewController, the *HotkeyItemViewController
// editors) names the editor base and the custom hotkeys list without their namespaces: joined to the readable classes.
global using CustomHotkeyViewController = TradingPlatform.PresentationLayer.Plugins.ViewControllers.CustomHotkeys.Editors.CustomHotkeyViewController;
global using CustomHotkeysViewController = TradingPlatform.PresentationLayer.Plugins.ViewControllers.CustomHotkeys.CustomHotkeysViewController;
