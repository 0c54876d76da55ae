// RtdDataProvider.Create (src/_), the part's own topic factory, names its topics under hidden names. They are the
// part's readable topic classes, matched by kind, constructor and place in the factory (the fields in the order
// bid, bid size, ask, ask size, last, last size, last time, …, change, change %, …, high between open and low):
// ExcelConnection's RtdTopic is the factory's base. 낧/넂 are the two kinds made from a topic id alone besides the
// account list; which of them is the heartbeat and which the timer can't be told, and both kinds are markers.
global using RtdTopic = 낿.RtdDataProvider;
global using OptionDataTopic = 낿.OptionValueProviderBase;
global using 냨 = TradingPlatform.RTD.Server.BidDataTopic;
global using 냺 = TradingPlatform.RTD.Server.BidSizeDataTopic;
global using 냰 = TradingPlatform.RTD.Server.AskDataTopic;
global using 넆 = TradingPlatform.RTD.Server.AskSizeDataTopic;
global using 냈 = TradingPlatform.RTD.Server.LastDataTopic;
global using 낛 = TradingPlatform.RTD.Server.LastSizeDataTopic;
global using 냔 = TradingPlatform.RTD.Server.LastDateTimeDataTopic;
global using 냒 = TradingPlatform.RTD.Server.ChangeDataTopic;
global using 넇 = TradingPlatform.RTD.Server.ChangePercentageDataTopic;
global using 낳 = TradingPlatform.RTD.Server.HighDataTopic;
global using 널 = TradingPlatform.RTD.Server.GreekDataTopic;
global using 냫 = TradingPlatform.RTD.Server.AskLevelPriceDataTopic;
global using 넀 = TradingPlatform.RTD.Server.AskLevelSizeDataTopic;
global using 냲 = TradingPlatform.RTD.Internal.TableCellTopic;
global using 낧 = TradingPlatform.RTD.Internal.HeartbeatTopic;
global using 넂 = EasyRTD.Servers.DataType.TimerSubscription;
global using 냛 = EasyRTD.Servers.DataType.ExchangesSubscription;
global using 냢 = EasyRTD.Servers.DataType.SymbolSubscription;
global using 냊 = EasyRTD.Servers.DataType.AccountsSubscription;
global using 냌 = EasyRTD.Servers.DataType.AccountSubscription;
global using 냙 = EasyRTD.Servers.DataType.AdditionalDataSubscription;
