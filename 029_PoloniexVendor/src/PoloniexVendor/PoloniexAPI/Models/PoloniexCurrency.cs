/*
 * Holds one currency's metadata and the account's balances in it. Newtonsoft.Json fills the
 * attributed properties from their JSON keys, while Name and the four balance properties have no
 * attribute. Every property is a plain get and set over its own backing field, with no validation.
 */
using Newtonsoft.Json;

namespace PoloniexVendor.PoloniexAPI.Models
{
    public class PoloniexCurrency
    {
        private string name; // Name of currency

        public string Name
        {
            get { return name; }
            set { name = value; }
        }

        private int id; // id
        private string description; // Full name of currency
        private double txFee;  // Currency TX fee
        private double minConf;  // minConf required for currency to be deposited
        private string depositAddress; // depositaddress address of the currency

        private bool disabled;
        private bool delisted;
        private bool frozen;

        private double balanceAvailable;
        private double balanceOnOrders;
        private double btcValue;
        private double marginBalanceAvailable;

        [JsonProperty(PropertyName = "id")]
        public int Id
        {
            get { return id; }
            set { id = value; }
        }

        /// <summary>
        /// The JSON "name" key binds here, to Description, because Json.NET matches exact property
        /// names first. Name therefore stays null after deserialization unless it is assigned.
        /// </summary>
        [JsonProperty(PropertyName = "name")]
        public string Description
        {
            get { return description; }
            set { description = value; }
        }

        [JsonProperty(PropertyName = "txFee")]
        public double TxFee
        {
            get { return txFee; }
            set { txFee = value; }
        }

        [JsonProperty(PropertyName = "minConf")]
        public double MinConf
        {
            get { return minConf; }
            set { minConf = value; }
        }

        [JsonProperty(PropertyName = "depositAddress")]
        public string DepositAddress
        {
            get { return depositAddress; }
            set { depositAddress = value; }
        }

        [JsonProperty(PropertyName = "disabled")]
        public bool Disabled
        {
            get { return disabled; }
            set { disabled = value; }
        }

        [JsonProperty(PropertyName = "delisted")]
        public bool Delisted
        {
            get { return delisted; }
            set { delisted = value; }
        }

        /// <summary>
        /// Frosen is bound to the JSON "frozen" key by its attribute. The property can be renamed
        /// without changing the binding, as long as the attribute value stays the same.
        /// </summary>
        [JsonProperty(PropertyName = "frozen")]
        public bool Frosen
        {
            get { return frozen; }
            set { frozen = value; }
        }

        /// <summary>
        /// The four balance properties have no JsonProperty attribute. They bind only to JSON keys
        /// that match the property name, ignoring case, and otherwise stay 0.
        /// </summary>
        public double BalanceAvailable
        {
            get { return balanceAvailable; }
            set { balanceAvailable = value; }
        }

        public double BalanceOnOrders
        {
            get { return balanceOnOrders; }
            set { balanceOnOrders = value; }
        }

        public double BTCValue
        {
            get { return btcValue; }
            set { btcValue = value; }
        }

        public double MarginBalanceAvailable
        {
            get { return marginBalanceAvailable; }
            set { marginBalanceAvailable = value; }
        }

        public override string ToString()
        {
            // Joins Name, the value returned by a.aw.냏() and BalanceAvailable. If Name is null,
            // the result starts with that middle value. The balance is formatted with the current
            // culture's number rules.
            return $"{Name}{a.aw.냏()}{BalanceAvailable}";
        }
    }
}
