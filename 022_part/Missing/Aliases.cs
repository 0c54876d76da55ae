// One thing under two names: the hidden names the code uses for the settings bag, the connection's services, and
// the last-trade records point at the named classes of src/_/BinanceVendor.cs.
global using 낙냳 = 낙.BinanceVendorSettings;
global using 낙냉 = 낙.BinanceVendorServices;
global using 낙냰 = 낙.BinanceLastTradeInfo;
global using 낙넆 = 낙.BinanceLastTradeInfoCollection;
global using Level1UpdateFrequency = 낙.낙넇;
global using 낙냑 = 낙.SymbolPriorityComparer;
global using 낗냡 = BinanceVendor.StreamProviders.UserDataStreams.UserDataStreamBase;
// 022 futures: the close-order worker under its hidden name.
global using 낙냢 = BinanceVendor.Business.Factories.Workers.BinanceCloseOrderWorker;
