using Alpaca.Markets;
using AlpacaVendor;
using TradingPlatform.BusinessLayer;

namespace AlpacaVendor.Broker
{
    /// <summary>
    /// AlpacaBroker's conversions under their obfuscated name: each 낿 is the part's AlpacaConversions.Convert of the
    /// same argument type.
    /// </summary>
    internal static class AlpacaBrokerConversions
    {
        public static Side 낿(OrderSide value) => value.Convert();

        public static OrderSide 낿(Side value) => value.Convert();

        public static string 낿(Alpaca.Markets.OrderType value) => value.Convert();

        public static Alpaca.Markets.OrderType 낿(string value) => value.Convert();

        public static TradingPlatform.BusinessLayer.TimeInForce 낿(Alpaca.Markets.TimeInForce value) => value.Convert();

        public static Alpaca.Markets.TimeInForce 낿(TradingPlatform.BusinessLayer.TimeInForce value) => value.Convert();

        public static TradingPlatform.BusinessLayer.OrderStatus 낿(Alpaca.Markets.OrderStatus value) => value.Convert();

        public static Side 낿(PositionSide value) => value.Convert();

        public static SymbolType 낿(AssetClass value) => value.Convert();
    }
}
