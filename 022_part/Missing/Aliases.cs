// The part's classes by their simple names for the files that don't import their namespaces.
global using BinanceVendorSettings = 낙.BinanceVendorSettings;
global using VendorContext = 낙.VendorContext;
global using VendorFactory = 낙.VendorFactory;
global using BinanceVendorServices = 낙.BinanceVendorServices;
global using BinanceLastTradeInfo = 낙.BinanceLastTradeInfo;
global using BinanceLastTradeInfoCollection = 낙.BinanceLastTradeInfoCollection;
global using Level1UpdateFrequency = 낙.Level1UpdateFrequency;
global using SymbolPriorityComparer = 낙.SymbolPriorityComparer;
global using UserDataStreamBase = BinanceVendor.StreamProviders.UserDataStreams.UserDataStreamBase;
global using BinanceCloseOrderWorker = BinanceVendor.Business.Factories.Workers.BinanceCloseOrderWorker;
global using BinanceOrderVendor = BinanceVendor.BinanceOrderVendor;
global using BinanceOrderFactory = 낗.BinanceOrderFactory;
global using PnlCalculationFormula = 낙.PnlCalculationFormula;
global using PnlCalculationPrice = 낙.PnlCalculationPrice;
global using MarginMarketDataVendor = 낗.MarginMarketDataVendor;
global using MarginUserDataStream = BinanceVendor.StreamProviders.UserDataStreams.MarginUserDataStream;
global using BinanceMarginVendor = BinanceVendor.Vendors.BinanceMarginVendor;
global using MarginAccountMessageFactory = BinanceVendor.Margin.MarginAccountMessageFactory;
global using BinanceFactoryAccountWorker = BinanceVendor.Business.Factories.Workers.BinanceFactoryAccountWorker;
global using BinanceTradingVendorBase = 낗.BinanceTradingVendorBase;
global using BalanceCalculatorFactory = 낙.BalanceCalculatorFactory;
global using UmCurrentBalanceCalculator = BinanceVendor.BalanceCalculators.UmCurrent.UmCurrentBalanceCalculator;
global using IBinanceCalculationService = 낙.IBinanceCalculationService;
global using OrderMarginRequest = BinanceVendor.Trading.OrderMarginRequest;
global using CoinMarginedMarginCalculator = 낙.CoinMarginedMarginCalculator;
global using BinanceOrderBookProvider = BinanceVendor.Business.BinanceOrderBookProvider;
global using PortfolioMarginAccountCreator = 낗.PortfolioMarginAccountCreator;
global using BinanceClosePositionOrderWorker = BinanceVendor.Business.Factories.Workers.BinanceClosePositionOrderWorker;
global using CmCurrentBalanceCalculator = BinanceVendor.BalanceCalculators.CmCurrent.CmCurrentBalanceCalculator;
// One thing under two names: the names the code gives some of the part's classes.
// The sub-vendors' base, which BinanceVendor names BinanceVendorBase, is the part's StreamVendor: the connection's context
// and message factory (VendorContext and VendorFactory), the shared repeater, the disconnected flag its stream errors
// set, and the listener that joins the stream manager at Connect. The futures trading vendor names the message factory
// BinanceFactory and its account worker BinanceAccountWorker; the calculators name the calculation service
// BinanceAccountCalculator and its order margin request BinanceOrderPreview.
global using BinanceVendorBase = BinanceVendor.StreamVendor;
global using BinanceFactory = 낙.VendorFactory;
global using BinanceAccountWorker = BinanceVendor.Business.Factories.Workers.BinanceFactoryAccountWorker;
global using AccountMessageFactory = 낙.AccountFactoryWorker;
global using AccountMessageContext = 낙.VendorContext;
global using BinanceAccountCalculator = 낙.IBinanceCalculationService;
global using BinanceOrderPreview = BinanceVendor.Trading.OrderMarginRequest;
