// RtdDataProvider.Create (src/RtdProviders), the part's own topic factory, makes the part's readable topic classes, matched by
// kind, constructor and place in the factory (the fields in the order bid, bid size, ask, ask size, last, last size,
// last time, …, change, change %, …, high between open and low). ExcelConnection's RtdTopic is the factory's base.
// 낧/넂 are the two kinds made from a topic id alone besides the account list; which of them is the heartbeat and
// which the timer can't be told, and both kinds are markers, so they keep their hidden names.
global using RtdTopic = RtdProviders.RtdDataProvider;
global using OptionDataTopic = RtdProviders.OptionValueProviderBase;
global using 낧 = TradingPlatform.RTD.Internal.HeartbeatTopic;
global using 넂 = EasyRTD.Servers.DataType.TimerSubscription;
