/*
 * Lists the supported bar resolutions read from a UDF config response.
 */
using Newtonsoft.Json;

namespace Bitmex.Api.Models
{
    public class BitmexUDFConfig
    {
        [JsonProperty(PropertyName = "supported_resolutions")]
        public BitmexBarHistoryResolution[] SupportedResolutions { get; private set; }
    }
}
