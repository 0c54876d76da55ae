/*
 * Builds an order book snapshot for one product from JSON through a custom converter. The
 * converter turns each side's array of price and size pairs into CoinbaseLevel2Update entries
 * tagged Ask or Bid. Type is fixed to Level2SnapshotNew whatever the JSON type says.
 */
using CoinbaseProVendor.API;
using CoinbaseProVendor.Models;

namespace CoinbaseProVendor.Base
{
    using System;
    using System.Collections.Generic;
    using Newtonsoft.Json;
    using Newtonsoft.Json.Linq;

    [JsonConverter(typeof(CoinbaseLevel2SnaphotJsonConverter))]
    internal class CoinbaseLevel2Snaphot : JsonResponse
    {

        private string productId;
        private List<CoinbaseLevel2Update> bids;
        private List<CoinbaseLevel2Update> asks;

        public override CoinbaseMessageType Type =>CoinbaseMessageType.Level2SnapshotNew;

        /// <summary>
        /// These JsonProperty names are not consulted when reading, since the converter on the
        /// class reads product_id, asks and bids itself.
        /// </summary>
        [JsonProperty("product_id")]
        public string ProductId { get => productId; set => productId = value; }
        [JsonProperty("bids")]
        public List<CoinbaseLevel2Update> Bids { get => bids; set => bids = value; }
        [JsonProperty("asks")]
        public List<CoinbaseLevel2Update> Asks { get => asks; set => asks = value; }
    }

    internal class CoinbaseLevel2SnaphotJsonConverter : JsonConverter
    {
        public override bool CanConvert(Type objectType)
        {
            return true;
        }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            var item = new CoinbaseLevel2Snaphot()
            {
                Asks = new List<CoinbaseLevel2Update>(),
                Bids = new List<CoinbaseLevel2Update>(),
            };


            JContainer result = serializer.Deserialize<JContainer>(reader);

            // A missing product_id makes the indexer return null and ToString throw, so the whole
            // snapshot fails.
            item.ProductId = result["product_id"].ToString();

            // Each entry is read as [price, size] in JSON order, e.g. [100.5, 2] gives Price 100.5
            // and Size 2; asks are filled before bids.
            foreach (var part in result["asks"])
            {
                item.Asks.Add(new CoinbaseLevel2Update()
                {
                    Type = CoinbaseLevel2Type.Ask,
                    Price = part[0].Value<double>(),
                    Size = part[1].Value<double>()
                });
            }
            foreach (var part in result["bids"])
            {
                item.Bids.Add(new CoinbaseLevel2Update()
                {
                    Type = CoinbaseLevel2Type.Bid,
                    Price = part[0].Value<double>(),
                    Size = part[1].Value<double>()
                });
            }
            return item;
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {

        }
    }
}
