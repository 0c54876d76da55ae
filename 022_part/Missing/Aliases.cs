// One thing under two names: the hidden names the code uses for the settings bag, the connection's services, and
// the last-trade records point at the named classes of src/_/BinanceVendor.cs.
global using 낙냳 = 낙.BinanceVendorSettings;
// The sub-vendors' base, which BinanceVendor names BinanceVendorBase, is the part's StreamVendor: the connection's context
// and message factory (VendorContext and VendorFactory), the shared repeater, the
// disconnected flag its stream errors set, and the listener that joins the stream manager at Connect.
global using BinanceVendorBase = BinanceVendor.StreamVendor;
global using VendorContext = 낙.VendorContext;
global using VendorFactory = 낙.VendorFactory;
global using 낙냉 = 낙.BinanceVendorServices;
global using 낙냰 = 낙.BinanceLastTradeInfo;
global using 낙넆 = 낙.BinanceLastTradeInfoCollection;
global using Level1UpdateFrequency = 낙.낙넇;
global using 낙냑 = 낙.SymbolPriorityComparer;
global using 낗냡 = BinanceVendor.StreamProviders.UserDataStreams.UserDataStreamBase;
// 022 futures: the close-order worker under its hidden name.
global using 낙냢 = BinanceVendor.Business.Factories.Workers.BinanceCloseOrderWorker;
// 022 USDT-M futures: the futures trading vendor (BinanceOrderVendor, on the trading base BinanceTradingVendorBase) under its hidden name, and
// the names it gives the message factory.
global using 낗냼 = BinanceVendor.BinanceOrderVendor;
global using BinanceFactory = 낙.VendorFactory;
global using BinanceOrderFactory = 낗.BinanceOrderFactory;
global using BinanceAccountWorker = BinanceVendor.Business.Factories.Workers.BinanceFactoryAccountWorker;
global using PnlCalculationFormula = 낙.낙넃;
global using PnlCalculationPrice = 낙.낙냔;
// 022 COIN-M and margin: the sub-vendors, stream processor and workers the builders CoinFuturesVendorBuilder and MarginVendorBuilder name, under their hidden names.
global using 낗냘 = 낗.MarginMarketDataVendor;
global using 낗낟 = BinanceVendor.StreamProviders.UserDataStreams.MarginUserDataStream;
global using 낗날 = BinanceVendor.Vendors.BinanceMarginVendor;
global using 낗난 = BinanceVendor.Margin.MarginAccountMessageFactory;
global using 낗너 = BinanceVendor.Business.Factories.Workers.BinanceFactoryAccountWorker;
global using BinanceTradingVendorBase = 낗.BinanceTradingVendorBase;
global using AccountMessageFactory = 낙.AccountFactoryWorker;
global using AccountMessageContext = 낙.VendorContext;
// 022 balance calculators: the COIN-M builder's futures balance calculator (the base asset's balance, the contract's
// notional value over the price: the margin in coin).
global using BalanceCalculatorFactory = 낙.BalanceCalculatorFactory;
global using 낗넎 = BinanceVendor.BalanceCalculators.UmCurrent.UmCurrentBalanceCalculator;
// 022 futures account calculators: the calculation service (_.3.cs) under the names the futures trading vendor and the
// calculators give it, its order margin request under theirs, and the COIN-M builder's calculator 낗낙.
global using 낙낞 = 낙.IBinanceCalculationService;
global using BinanceAccountCalculator = 낙.IBinanceCalculationService;
global using 낙낮 = BinanceVendor.Trading.OrderMarginRequest;
global using BinanceOrderPreview = BinanceVendor.Trading.OrderMarginRequest;
global using 낗낙 = 낙.CoinMarginedMarginCalculator;
// 022 order books: the part's order book keeper under the name the builders and the futures keeper FuturesOrderBookProvider give it.
global using 낙냷 = BinanceVendor.Business.BinanceOrderBookProvider;
// 022 portfolio margin: the COIN-M builder's account worker (on the futures account worker 낙냙), close-order worker and
// balance calculator (the part's CmCurrentBalanceCalculator: available is the portfolio account's total available balance).
global using 낙냙 = BinanceVendor.Business.Factories.Workers.BinanceFactoryAccountWorker;
global using 낗냣 = 낗.PortfolioMarginAccountCreator;
global using 낗냭 = BinanceVendor.Business.Factories.Workers.BinanceClosePositionOrderWorker;
global using 낗냤 = BinanceVendor.BalanceCalculators.CmCurrent.CmCurrentBalanceCalculator;
