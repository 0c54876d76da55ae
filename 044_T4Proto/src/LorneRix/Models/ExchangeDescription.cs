/*
 * Maps three JSON keys onto string properties with Newtonsoft.Json attributes; the values are
 * stored unchanged.
 */
using Newtonsoft.Json;

namespace LorneRix.Models
{
    class ExchangeDescription
    {
        private string _id;
        private string _name;
        private string _description;

        [JsonProperty("exchangeId")]
        public string Id
        {
            get { return _id; }
            set { _id = value; }
        }
        /// <summary>
        /// Name is filled from the "clearingExchange" key, so JSON that carries only a "name" key
        /// leaves Name null.
        /// </summary>
        [JsonProperty("clearingExchange")]
        public string Name
        {
            get { return _name; }
            set { _name = value; }
        }
        [JsonProperty("description")]
        public string Description
        {
            get { return _description; }
            set { _description = value; }
        }
    }
}
