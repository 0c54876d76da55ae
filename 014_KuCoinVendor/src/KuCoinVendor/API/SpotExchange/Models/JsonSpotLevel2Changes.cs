/*
 * Container for ask and bid level-2 changes, filled by JsonSpotLevel2ChangesConverter through its
 * attribute; a list is null when the message had no array for that side.
 */
using KuCoinVendor.API.SpotExchange;
using Newtonsoft.Json;

namespace KuCoinVendor.API.SpotExchange.Models
{
    using KuCoinVendor.API.SpotExchange.Data;
    using System.Collections.Generic;

    [JsonConverter(typeof(JsonSpotLevel2ChangesConverter))]
    class JsonSpotLevel2Changes
    {
        IList<Level2Change> asks;

        public IList<Level2Change> Asks
        {
            get { return asks; }
            set { asks = value; }
        }

        IList<Level2Change> bids;

        public IList<Level2Change> Bids
        {
            get { return bids; }
            set { bids = value; }
        }
    }
}
