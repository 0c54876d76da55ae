// The order types name the core's order-form format settings as Utils.FormatSettings (the core's FormatSettings).
global using Utils = TradingPlatform.BusinessLayer;
