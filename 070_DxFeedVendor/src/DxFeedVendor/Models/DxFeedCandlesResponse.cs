/*
 * Maps the JSON candle response: the inherited status plus candle arrays keyed by symbol.
 */
using System.Collections.Generic;
using DxFeedVendor.API.REST;
using DxFeedVendor.Common;
using Newtonsoft.Json;

namespace DxFeedVendor.Models;

class DxFeedCandlesResponse : DxFeedStatusResponse
{
	[JsonProperty("Candle")]
	public Dictionary<string, DxFeedCandlePriceLevel[]> CandlesBySymbol { get; set; }
}
