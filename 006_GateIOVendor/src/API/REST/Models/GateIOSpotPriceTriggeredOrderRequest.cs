/*
 * Models a price-triggered spot order request made of three parts: the trigger condition, the
 * order to place once it fires, and the market. The full constructor fills all three in one step.
 * It maps the rule enum to a rule string and stamps the order text from the string resources.
 * Newtonsoft writes the outer object by its JsonProperty names. The trigger and order parts each
 * go through their own attached converter instead.
 */
using GateIOVendor.API.REST.JsonConverters;
using GateIOVendor.API.REST.Models;
using Newtonsoft.Json;

namespace GateIOVendor.API.REST.Models
{
    class GateIOSpotPriceTriggeredOrderRequest
    {
        /// <summary>
        /// 	Trigger condition
        /// </summary>
        private GateIOSpotPriceTrigger _trigger;

        /// <summary>
        /// 	Order detail
        /// </summary>
        private GateIOSpotPriceTriggeredOrderPut _put;

        /// <summary>
        /// 	Trading market
        /// </summary>
        private string _symbolName;

        [JsonProperty("trigger")]
        public GateIOSpotPriceTrigger Trigger { get => _trigger; set => _trigger = value; }

        [JsonProperty("put")]
        public GateIOSpotPriceTriggeredOrderPut Put { get => _put; set => _put = value; }

        [JsonProperty("market")]
        public string SymbolName { get => _symbolName; set => _symbolName = value; }

        /// <summary>
        /// Leaves Trigger, Put and SymbolName null. Only the full constructor builds the nested
        /// trigger and order objects.
        /// </summary>
        public GateIOSpotPriceTriggeredOrderRequest()
        {

        }

        /// <summary>
        /// triggerPrice goes to Trigger.Price and price goes to Put.Price. Both are doubles, as is
        /// amount, so swapped arguments still compile. Example: a stop that fires at 95 and then
        /// sells at a limit of 94 passes triggerPrice 95 and price 94.
        /// </summary>
        public GateIOSpotPriceTriggeredOrderRequest(string symbolName, double triggerPrice, GateIOSpotPriceTriggeredOrderRule rule, long expiration, GateIOOrderType orderType, GateIOSide side, double price, double amount, GateIOSpotPriceTriggeredOrderAccountType account, GateIOOrderTimeInForce timeInForce)
        {
            SymbolName = symbolName;
            Trigger = new GateIOSpotPriceTrigger
            {
                Price = triggerPrice,
                Expiration = expiration
            };
            // Only GreaterThanEqual selects the greater-or-equal string; every other enum value
            // falls through to less-or-equal. Rule is stored as a string, so the enum is
            // translated here and not by the trigger object.
            Trigger.Rule = rule == GateIOSpotPriceTriggeredOrderRule.GreaterThanEqual ? GateIOStringResources.TriggerRuleGreaterOrEqual() : GateIOStringResources.TriggerRuleLessOrEqual();
            // Text is not a constructor parameter. Put.Text always starts as DefaultOrderText(),
            // and only later assignment to Put.Text can change it.
            Put = new GateIOSpotPriceTriggeredOrderPut
            {
                OrderType = orderType,
                Side = side,
                Price = price,
                Amount = amount,
                Account = account,
                TIF = timeInForce,
                Text = GateIOStringResources.DefaultOrderText()
            };
        }
    }

    /// <summary>
    /// Has no JsonProperty attributes. The class-level converter alone decides how Price, Rule and
    /// Expiration appear in JSON.
    /// </summary>
    [JsonConverter(typeof(JsonSpotPriceTriggerConverter))]
    class GateIOSpotPriceTrigger
    {
        /// <summary>
        /// 	Trigger price
        /// </summary>
        private double _price;

        /// <summary>
        /// Trigger condition to determine whether the orders can be triggered
        /// </summary>
        private string _rule;

        /// <summary>
        /// 	Maximum waiting time for this relative maker order if price triggered. 0 means never expire
        /// </summary>
        private long _expiration;

        public double Price
        {
            get => _price;
            set => _price = value;
        }

        public string Rule
        {
            get => _rule;
            set => _rule = value;
        }

        public long Expiration
        {
            get => _expiration;
            set => _expiration = value;
        }
    }


    /// <summary>
    /// Like the trigger, this type is written only through its attached converter, so a new field
    /// here also needs handling there to reach the JSON.
    /// </summary>
    [JsonConverter(typeof(JsonSpotPriceTriggeredOrderPutConverter))]
    class GateIOSpotPriceTriggeredOrderPut
    {
        /// <summary>
        /// 	Order type
        /// </summary>
        private GateIOOrderType _orderType;

        /// <summary>
        /// Order side
        /// </summary>
        private GateIOSide _side;

        /// <summary>
        /// 	Order price
        /// </summary>
        private double _price;

        /// <summary>
        /// Order amount
        /// </summary>
        private double _amount;

        /// <summary>
        /// Order account type
        /// </summary>
        private GateIOSpotPriceTriggeredOrderAccountType _account;

        /// <summary>
        /// Time in force policies
        /// </summary>
        private GateIOOrderTimeInForce _tIF;

        /// <summary>
        /// Textual description that is useful for marketing or affiliate programs
        /// </summary>
        private string _text;

        public GateIOOrderType OrderType
        {
            get => _orderType;
            set => _orderType = value;
        }

        public GateIOSide Side
        {
            get => _side;
            set => _side = value;
        }

        public double Price
        {
            get => _price;
            set => _price = value;
        }

        public double Amount
        {
            get => _amount;
            set => _amount = value;
        }

        public GateIOSpotPriceTriggeredOrderAccountType Account
        {
            get => _account;
            set => _account = value;
        }

        /// <summary>
        /// Holds the same time-in-force value that the plain order request calls TimeInForce.
        /// </summary>
        public GateIOOrderTimeInForce TIF
        {
            get => _tIF;
            set => _tIF = value;
        }

        public string Text
        {
            get => _text;
            set => _text = value;
        }
    }
}
