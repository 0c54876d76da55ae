/*
 * Describes one transfer into or out of the account, filled by Newtonsoft.Json from the attributed
 * keys. The "timestamp" key becomes a UTC DateTime through UnixTimestampConverter. Type has no
 * attribute, so it binds only to a key named like the property, ignoring case, and otherwise keeps
 * the enum's default value.
 */
using Newtonsoft.Json;
using PoloniexVendor.PoloniexAPI.Models;
using System;

namespace 낷
{
    class DepositWithdrawal
    {
        private PoloniexTransferType type;

        private string currency;
        private string address;
        private double amount;
        private DateTime dateTime;
        private string status;
        private int confirmations;
        private string txId;
        private int withdrawalNumber;
        private string ipAddress;

        public PoloniexTransferType Type
        {
            get { return type; }
            set { type = value; }
        }

        [JsonProperty(PropertyName = "currency")]
        public string Currency
        {
            get { return currency; }
            set { currency = value; }
        }
        [JsonProperty(PropertyName = "address")]
        public string Address
        {
            get { return address; }
            set { address = value; }
        }
        [JsonProperty(PropertyName = "amount")]
        public double Amount
        {
            get { return amount; }
            set { amount = value; }
        }

        [JsonProperty(PropertyName = "timestamp")]
        [JsonConverter(typeof(UnixTimestampConverter))]
        public DateTime DateTime
        {
            get { return dateTime; }
            set { dateTime = value; }
        }

        [JsonProperty(PropertyName = "status")]
        public string Status
        {
            get { return status; }
            set { status = value; }
        }

        [JsonProperty(PropertyName = "confirmations")]
        public int Confirmations
        {
            get { return confirmations; }
            set { confirmations = value; }
        }

        /// <summary>
        /// Bound to the lowercase key "txid". Json.NET tries the exact name first and then falls
        /// back to a case-insensitive match.
        /// </summary>
        [JsonProperty(PropertyName = "txid")]
        public string TxID
        {
            get { return txId; }
            set { txId = value; }
        }

        /// <summary>
        /// When a key is absent from the JSON, its field keeps the default: 0 for the int fields
        /// and null for the string fields.
        /// </summary>
        [JsonProperty(PropertyName = "withdrawalNumber")]
        public int WithdrawalNumber
        {
            get { return withdrawalNumber; }
            set { withdrawalNumber = value; }
        }

        [JsonProperty(PropertyName = "ipAddress")]
        public string IpAddress
        {
            get { return ipAddress; }
            set { ipAddress = value; }
        }
    }
}
