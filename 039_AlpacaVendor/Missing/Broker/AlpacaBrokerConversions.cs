using Alpaca.Markets;
using AlpacaVendor;
using TradingPlatform.BusinessLayer;

namespace AlpacaVendor.Broker
{
    /// <summary>
    /// AlpacaBroker's conversions: each Convert is the part's AlpacaConversions.Convert of the
    /// same argument type.
    /// </summary>
    internal static class AlpacaBrokerConversions
    {
        public static Side Convert(OrderSide value) => value.Convert();

        public static OrderSide Convert(Side value) => value.Convert();

        public static string Convert(Alpaca.Markets.OrderType value) => value.Convert();

        public static Alpaca.Markets.OrderType Convert(string value) => value.Convert();

        public static TradingPlatform.BusinessLayer.TimeInForce Convert(Alpaca.Markets.TimeInForce value) => value.Convert();

        public static Alpaca.Markets.TimeInForce Convert(TradingPlatform.BusinessLayer.TimeInForce value) => value.Convert();

        public static TradingPlatform.BusinessLayer.OrderStatus Convert(Alpaca.Markets.OrderStatus value) => value.Convert();

        public static Side Convert(PositionSide value) => value.Convert();

        public static SymbolType Convert(AssetClass value) => value.Convert();
    }
}
