// The vendor, its conversions and the obfuscated model files (namespace 낷) name one model under
// several names. These aliases point each name at the one class that holds it.
global using PoloniexOrderSide = PoloniexVendor.PoloniexSide;
global using PoloniexOrderCategory = PoloniexVendor.PoloniexTradeCategory;
global using PoloniexTick = PoloniexVendor.PoloniexAPI.PoloniexTrade;
global using PoloniexQuoteLevelII = PoloniexVendor.PoloniexAPI.PoloniexOrderBookUpdate;
global using PoloniexLast = PoloniexVendor.PoloniexAPI.PoloniexLastTrade;
global using PoloniexOrder = 낷.Order;
global using PoloniexPosition = 낷.MarginPosition;
global using PoloniexAccount = 낷.PoloniexAccount;
global using PoloniexCandle = 낷.ChartDataEntry;
global using PoloniexResponse = PoloniexVendor.PoloniexAPI.PoloniexOrderResult;
global using 낷냹 = PoloniexVendor.PoloniexAccountType;
global using 낷냓 = PoloniexVendor.PoloniexAPI.PoloniexTradeBase;
global using 낷낛 = PoloniexVendor.PoloniexOrderStatus;
global using 낷넀 = PoloniexVendor.PoloniexTransferType;
global using PoloniexBoolConverter = 낷.StringToBoolConverter;
global using PoloniexTrade = PoloniexVendor.PoloniexAPI.PoloniexTrade;
