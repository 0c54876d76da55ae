// The other generation of the custom hotkey editors (src/_: HotkeyListViewController, the *HotkeyItemViewController
// editors) names the editor base and the custom hotkeys list by obfuscated names: joined to the readable classes.
global using 넎낧 = TradingPlatform.PresentationLayer.Plugins.ViewControllers.CustomHotkeys.Editors.CustomHotkeyViewController;
global using 넎냧 = TradingPlatform.PresentationLayer.Plugins.ViewControllers.CustomHotkeys.CustomHotkeysViewController;
