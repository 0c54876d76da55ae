/*
 * Maps four JSON keys onto string properties through Newtonsoft.Json attributes, so the C#
 * property names can differ from the names on the wire.
 */
using Newtonsoft.Json;

namespace LorneRix.Models
{
    class ContractDescription
    {
        private string _exchangeID;
        private string _id;
        private string _contractType;
        private string _description;
        [JsonProperty("exchangeID")]        
        public string ExchangeID { 
            get { return _exchangeID; }
            set { _exchangeID = value; }
        }

        /// <summary>
        /// The JSON key is "contractID" while the property is Id, so renaming the property keeps
        /// the mapping but changing this string breaks it.
        /// </summary>
        [JsonProperty("contractID")]
        public string Id
        {
            get { return _id; }
            set { _id = value; }
        }

        [JsonProperty("contractType")]
        public string ContractType
        {
            get { return _contractType; }
            set { _contractType = value; }
        }

        [JsonProperty("description")]
        public string Description
        {
            get { return _description; }
            set { _description = value; }
        }
    }
}
