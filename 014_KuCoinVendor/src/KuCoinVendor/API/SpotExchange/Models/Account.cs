/*
 * Plain data model for one account balance read from JSON, mapping id, balance, available, holds,
 * currency and type onto properties. AccountBalance derives from it and overwrites Balance,
 * Available and Holds as updates arrive, so these setters also carry live changes.
 */
using Newtonsoft.Json;

namespace KuCoinVendor.API.SpotExchange.Models
{
    class Account
    {
        string id;

        [JsonProperty("id")]
        public string Id
        {
            get { return id; }
            set { id = value; }
        }

        double balance;

        [JsonProperty("balance")]
        public double Balance
        {
            get { return balance; }
            set { balance = value; }
        }

        double available;

        [JsonProperty("available")]
        public double Available
        {
            get { return available; }
            set { available = value; }
        }

        double holds;

        [JsonProperty("holds")]
        public double Holds
        {
            get { return holds; }
            set { holds = value; }
        }

        string currency;

        [JsonProperty("currency")]
        public string Currency
        {
            get { return currency; }
            set { currency = value; }
        }

        AccountType type;

        [JsonProperty("type")]
        public AccountType Type
        {
            get { return type; }
            set { type = value; }
        }
    }
}
