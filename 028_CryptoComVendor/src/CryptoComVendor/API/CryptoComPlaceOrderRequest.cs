/*
 * Builds the request body for placing an order. Each static Create overload picks the order type
 * from its arguments, turns price, quantity and trigger values into strings through
 * CryptoComFormatter.FormatNumber, and fills a new instance through private setters. The
 * JsonProperty names on the properties set the serialized field names. The instrument name is read
 * on demand from the symbol passed to the constructor. Only ClientOrderId has a public setter, so
 * a caller can attach it after Create returns.
 */
namespace CryptoComVendor.API
{
    using Newtonsoft.Json;
    using CryptoComVendor.API.Enums;
    using CryptoComVendor.API.Models;

    internal class CryptoComPlaceOrderRequest
    {
        /// <summary>
        /// Supplies the instrument name at serialization time; it is set once by the private
        /// constructor and never replaced.
        /// </summary>
        private readonly CryptoComSymbol symbol;
        private CryptoComSide side;
        private CryptoComOrderType type;
        private string price;
        private string quantity;
        private string triggerPrice;
        private CryptoComTimeInForce? tif;
        private string[] execInst;
        private string clientOrderId;

        [JsonProperty("instrument_name")] internal string SymbolId => symbol.Id;

        [JsonProperty("side")]
        public CryptoComSide Side
        {
            get => side;
            private set => side = value;
        }

        [JsonProperty("type")]
        public CryptoComOrderType Type
        {
            get => type;
            private set => type = value;
        }

        [JsonProperty("price")]
        public string Price
        {
            get => price;
            private set => price = value;
        }

        [JsonProperty("quantity")]
        public string Quantity
        {
            get => quantity;
            private set => quantity = value;
        }

        [JsonProperty("ref_price")]
        public string TriggerPrice
        {
            get => triggerPrice;
            private set => triggerPrice = value;
        }

        [JsonProperty("time_in_force")]
        public CryptoComTimeInForce? Tif
        {
            get => tif;
            private set => tif = value;
        }

        [JsonProperty("exec_inst")]
        public string[] ExecInst
        {
            get => execInst;
            private set => execInst = value;
        }

        [JsonProperty("client_oid")]
        public string ClientOrderId
        {
            get => clientOrderId;
            set => clientOrderId = value;
        }

        /// <summary>
        /// Private, so instances come only from the Create overloads, each of which sets Type, Side
        /// and Quantity.
        /// </summary>
        private CryptoComPlaceOrderRequest(CryptoComSymbol symbol) => this.symbol = symbol;

        /// <summary>
        /// Market order: only type, side and quantity are set, so Price, TriggerPrice, Tif and
        /// ExecInst stay null.
        /// </summary>
        internal static CryptoComPlaceOrderRequest Create(CryptoComSymbol symbol, CryptoComSide side, double quantity) =>
            new CryptoComPlaceOrderRequest(symbol)
            {
                Type = CryptoComOrderType.Market,
                Side = side,
                Quantity = CryptoComFormatter.FormatNumber(quantity)
            };

        /// <summary>
        /// Limit order carrying the caller's time in force, with price and quantity formatted the
        /// same way as in the market overload.
        /// </summary>
        internal static CryptoComPlaceOrderRequest Create(CryptoComSymbol symbol, CryptoComSide side,
            double price, double quantity,
            CryptoComTimeInForce timeInForce, bool postOnly)
        {
            var request = new CryptoComPlaceOrderRequest(symbol)
            {
                Price = CryptoComFormatter.FormatNumber(price),
                Side = side,
                Type = CryptoComOrderType.Limit,
                Tif = timeInForce,
                Quantity = CryptoComFormatter.FormatNumber(quantity)
            };
            // Post-only replaces whatever time in force the caller passed with GTC and adds the
            // post-only execution instruction taken from Strings.Literals.
            if (postOnly)
            {
                request.ExecInst = new[] { Strings.Literals.PostOnly() };
                request.Tif = CryptoComTimeInForce.GTC;
            }
            return request;
        }

        /// <summary>
        /// Trigger order without a limit price. Type is assigned after the initializer because it
        /// depends on the Side just set.
        /// </summary>
        internal static CryptoComPlaceOrderRequest Create(CryptoComSymbol symbol, CryptoComSide side, double triggerPrice, double quantity, bool reversed = false)
        {
            var request = new CryptoComPlaceOrderRequest(symbol)
            {
                Side = side,
                TriggerPrice = CryptoComFormatter.FormatNumber(triggerPrice),
                Quantity = CryptoComFormatter.FormatNumber(quantity)
            };
            // With reversed false, a Sell becomes StopLoss and a Buy becomes TakeProfit. With
            // reversed true the mapping swaps, so a Buy becomes StopLoss and a Sell becomes
            // TakeProfit.
            if (reversed) request.Type = request.Side == CryptoComSide.Buy ? CryptoComOrderType.StopLoss : CryptoComOrderType.TakeProfit;
            else request.Type = request.Side == CryptoComSide.Sell ? CryptoComOrderType.StopLoss : CryptoComOrderType.TakeProfit;
            return request;
        }

        /// <summary>
        /// Same as the trigger overload above but also carries a limit price, so it chooses between
        /// the limit variants of the two order types.
        /// </summary>
        internal static CryptoComPlaceOrderRequest Create(CryptoComSymbol symbol, CryptoComSide side, double price, double triggerPrice, double quantity, bool reversed = false)
        {
            var request = new CryptoComPlaceOrderRequest(symbol)
            {
                Side = side,
                Price = CryptoComFormatter.FormatNumber(price),
                TriggerPrice = CryptoComFormatter.FormatNumber(triggerPrice),
                Quantity = CryptoComFormatter.FormatNumber(quantity)
            };

            // Mirrors the overload without a limit price: reversed false gives Sell StopLimit and
            // Buy TakeProfitLimit, and reversed true gives Buy StopLimit and Sell TakeProfitLimit.
            if (reversed) request.Type = request.Side == CryptoComSide.Buy ? CryptoComOrderType.StopLimit : CryptoComOrderType.TakeProfitLimit;
            else request.Type = request.Side == CryptoComSide.Sell ? CryptoComOrderType.StopLimit : CryptoComOrderType.TakeProfitLimit;

            return request;
        }
    }
}
