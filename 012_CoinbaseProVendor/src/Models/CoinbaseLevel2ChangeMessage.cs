/*
 * Level 2 change message that a custom converter builds by hand from the raw JSON instead of by
 * attribute mapping. The converter is tied to the class through the JsonConverter attribute. It
 * loads the whole object into a JContainer, copies the product id, and turns each positional
 * change array into a CoinbaseLevel2Update.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;

namespace CoinbaseProVendor.Models
{
    [JsonConverter(typeof(CoinbaseLevel2ChangeMessageConverter))]
    class CoinbaseLevel2ChangeMessage : CoinbaseWebsocketMessage
    {
        public override CoinbaseMessageType Type => CoinbaseMessageType.Level2ChangeMessage;
        
        public string ProductId 
        {
            get
            {
                return productId;
            }
            set
            {
                productId = value;
            }
        }
        private string productId;
        
        public List<CoinbaseLevel2Update> Changes 
        {
            get
            {
                return changes;
            }
            set
            {
                changes = value;
            }
        }
        private List<CoinbaseLevel2Update> changes;
    }

    class CoinbaseLevel2ChangeMessageConverter : JsonConverter
    {
        public override bool CanConvert(Type objectType)
        {
            return true;
        }

        /// <summary>
        /// Keys come from StringTable.String36 and String39, and the side text is matched against
        /// String9. A missing key makes the indexer yield null, and the following ToString or
        /// foreach then throws.
        /// </summary>
        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            var result = new CoinbaseLevel2ChangeMessage();
            // Created before the loop, so a message with an empty change array still yields an
            // empty, non-null list.
            result.Changes = new List<CoinbaseLevel2Update>();
            var jsonObject = serializer.Deserialize<JContainer>(reader);
            result.ProductId = jsonObject[StringTable.String36()].ToString();
            foreach(var item in jsonObject[StringTable.String39()])
            {
                result.Changes.Add(
                    new CoinbaseLevel2Update() {
                        Type = item[0].ToString().Equals(StringTable.String9()) ? API.CoinbaseLevel2Type.Bid : API.CoinbaseLevel2Type.Ask,
                        Price = item[1].Value<double>(),
                        Size = item[2].Value<double>()
                    }
                );
            }
            return result;
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
        }
    }
}
