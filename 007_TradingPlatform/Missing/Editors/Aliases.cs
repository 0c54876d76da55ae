// The other generation of the list editors (src/_ SettingItemTimeInTradeViewController) names the list editor base and
// the time-in-trade row by obfuscated names: joined to the readable classes.
global using 넎넍 = TradingPlatform.PresentationLayer.Plugins.ViewControllers.SettingItemListViewController;
global using 넎낕 = TradingPlatform.PresentationLayer.Plugins.ViewControllers.TimeInTradeItemViewController;
