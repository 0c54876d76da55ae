/*
 * Holds parallel arrays of symbols and per-symbol resolution lists and answers whether a symbol
 * supports a resolution; the JSON attributes fill the private fields.
 */
using Newtonsoft.Json;
using System;

namespace Bitmex.Api.Models
{
    public class BitmexUDFSymbolInfo
    {
        [JsonProperty(PropertyName = "symbol")]
        private String[] symbols;

        [JsonProperty(PropertyName = "supported_resolutions")]
        private BitmexBarHistoryResolution[][] supportedResolutions;

        public Boolean IsResolutionSupported(String symbol, BitmexBarHistoryResolution resolution)
        {
            var indexSymbol = Array.FindIndex(this.symbols, (s) => s == symbol);

            // An unknown symbol, or one past the end of the resolution lists, is treated as
            // supporting every resolution.
            if (indexSymbol == -1) return true;

            if (indexSymbol >= this.supportedResolutions.Length) return true;

            var indexResolution = Array.FindIndex(this.supportedResolutions[indexSymbol], (r) => r == resolution);

            return indexResolution != -1;
        }
    }
}
