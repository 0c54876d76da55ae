using GateIOVendor.API.REST.JsonConverters;
using GateIOVendor.API.REST.Models;
using Newtonsoft.Json;
using System;

namespace GateIOVendor.API.REST.Models
{

    /// <summary>
    /// Request body for placing an order. It has no JsonProperty attributes, so the wire field
    /// names and formats come entirely from JsonOrderRequestConverter. A renamed or added property
    /// is not serialized until that converter handles it.
    /// </summary>
    [JsonConverter(typeof(JsonOrderRequestConverter))]
    class GateIOOrderRequest
    {
        /// <summary>
        /// User defined information
        /// </summary>
        private string _text;

        /// <summary>
        /// 	Currency pair
        /// </summary>
        private string _symbolName;

        /// <summary>
        /// Type ordering
        /// </summary>
        private GateIOOrderType _orderType;

        /// <summary>
        /// Order type, spot, margin, cross_margin
        /// </summary>
        private GateIOAccountType _accountType;

        /// <summary>
        /// Buy or sell order
        /// </summary>
        private GateIOSide _side;

        /// <summary>
        /// sended currency amount
        /// In case of lending it stands for amount to be lent. It is required that amount must be greater or less for buy and sell respectively than or equal to GateIOSymbol.MinBaseAmount and less or greater for buy and sell respectively than or equal to GateIOSymbol.MaxBaseAmount.
        /// </summary>
        private double _amount;

        /// <summary>
        /// Price for limit order
        /// Any legit positive value if lending otherwise 0
        /// </summary>
        private double _price;

        /// <summary>
        /// Time in force policies
        /// </summary>
        private GateIOOrderTimeInForce _timeInForce;

        /// <summary>
        /// Amount to display for iceberg order, Null for normal orders. Set to -1 to hide order completely
        /// </summary>
        private string _iceberg;

        public string Text
        {
            get => _text;
            set => _text = value;
        }

        public string SymbolName
        {
            get => _symbolName;
            set => _symbolName = value;
        }

        public GateIOOrderType OrderType
        {
            get => _orderType;
            set => _orderType = value;
        }

        public GateIOAccountType AccountType
        {
            get => _accountType;
            set => _accountType = value;
        }

        public GateIOSide Side
        {
            get => _side;
            set => _side = value;
        }

        public double Amount
        {
            get => _amount;
            set => _amount = value;
        }

        public double Price
        {
            get => _price;
            set => _price = value;
        }

        public GateIOOrderTimeInForce TimeInForce
        {
            get => _timeInForce;
            set => _timeInForce = value;
        }

        public string Iceberg
        {
            get => _iceberg;
            set => _iceberg = value;
        }

        /// <summary>
        /// Text is not set here, so it stays null unless the caller assigns it after construction.
        /// Iceberg defaults to null, which the field comment reads as a normal, non-iceberg order.
        /// </summary>
        public GateIOOrderRequest(string symbolName, GateIOOrderType orderType, GateIOAccountType accountType, GateIOSide side, double amount, double price, GateIOOrderTimeInForce timeInForce, string iceberg = null)
        {
            SymbolName = symbolName;
            OrderType = orderType;
            AccountType = accountType;
            Side = side;
            Amount = amount;
            Price = price;
            TimeInForce = timeInForce;
            Iceberg = iceberg;
        }

        /// <summary>
        /// Parameterless constructor: every field keeps its default, so enums take their zero value
        /// and amounts and price are 0 until set.
        /// </summary>
        public GateIOOrderRequest()
        {
        }
    }
}
