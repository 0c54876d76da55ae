// The obfuscated AlpacaBroker and the readable files name the same classes under two names. These
// aliases point each obfuscated name at the one class of the part that holds it.
global using 낒냟 = AlpacaVendor.Internal.PositionSnapshot;
global using 낒넑 = AlpacaVendor.Internal.TradeUpdateModel;
global using AlpacaVendorBase = AlpacaVendor.Broker.AlpacaBroker;
// AlpacaBroker imports both the SDK and the core namespaces; each has an IOrder. The part means the SDK's order.
global using IOrder = Alpaca.Markets.IOrder;
