// AlpacaBroker imports both the SDK and the core namespaces; each has an IOrder. The part means the SDK's order.
global using IOrder = Alpaca.Markets.IOrder;
