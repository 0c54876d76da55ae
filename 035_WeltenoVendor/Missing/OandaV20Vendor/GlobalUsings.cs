// Rest.GetSingleTrade answers SingleTradeResponce; the vendor names that reply TradeIdResponce.
global using TradeIdResponce = OandaV20Vendor.OandaAPIWrapper.DataTypes.Communications.SingleTradeResponce;
