namespace TradingPlatform.BusinessLayer.Integration;

public delegate void BrowserEventHandler(IBrowser browser, BrowserEventArgs e);
