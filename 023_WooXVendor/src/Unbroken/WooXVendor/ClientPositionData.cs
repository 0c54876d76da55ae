/*
 * Maps a positions JSON object onto a dictionary keyed by its property names.
 */
namespace Unbroken.WooXVendor
{
    using Newtonsoft.Json;
    using System;
    using System.Collections.Generic;

    internal class ClientPositionData
    {
        [JsonProperty("positions")]
        public IDictionary<String, ClientPositionInfoData> Positions { get; set; }
    }
}
