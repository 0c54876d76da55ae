// The part names one client and its messages under two sets of names: the obfuscated 냎 names of the signed client
// (src/_/__.nst.cs) and the readable names its vendor uses. These aliases join each pair to the one class.
global using DeribitApiClient = 냎.냎냃;
global using DeribitClient = 냎.냎냃;
global using DeribitBaseVendor = 냎.DeribitVendorBase;
global using 냎냼 = DeribitVendor.DeribitError;
global using 냎냧 = DeribitVendor.DeribitRequest;
global using 냎냮 = DeribitVendor.DeribitResponse;
global using 냎낶 = DeribitVendor.DeribitTradesResult;
global using 냎냐 = DeribitVendor.DeribitSorting;
global using 냎낕 = DeribitVendor.DeribitTicker;
global using 냎낢 = DeribitVendor.DeribitTrade;
global using 냎남 = DeribitVendor.API.Auth;
global using DeribitHistoryData = DeribitVendor.DeribitChartResult;
global using 냎냻 = TradingPlatform.VendorAPI.Deribit.DeribitCurrency;
global using DeribitTradeHistory = DeribitVendor.DeribitTradesResult;
global using TradingPlatform.BusinessLayer.Utils;
global using 냎냔 = DeribitVendor.DeribitAccountSummary;
global using 냎냚 = DeribitVendor.DeribitOrder;
global using 냎넁 = DeribitVendor.DeribitPosition;
global using DeribitTimeInForce = 냎.냎낔;
global using DeribitOrderType = 냎.냎냱;
global using DeribitTriggerType = 냎.냎냠;
