// The other generation of the list editors (src/_ SettingItemTimeInTradeViewController) names the list editor base and
// the time-in-trade row by obfuscated names: joined to the readable classes.
global using 넎넍 = TradingPlatform.PresentationLayer.Plugins.ViewControllers.SettingItemListViewController;
global using 넎낕 = TradingPlatform.PresentationLayer.Plugins.ViewControllers.TimeInTradeItemViewController;
// The Fibonacci level editors name their level row FibonacciViewController (readable copy) and 냤냂 (the
// Ixvevio copy): the rows are src/_'s 넎.넎낓 and 냤.IxvevioFibonacciLevelViewController.
global using FibonacciViewController = 넎.넎낓;
global using 냤냂 = 냤.IxvevioFibonacciLevelViewController;
