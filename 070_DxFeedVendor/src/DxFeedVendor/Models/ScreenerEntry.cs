/*
 * JSON record of one screener result row: a symbol and an array of output strings, under "symbol"
 * and "outputs".
 */
using Newtonsoft.Json;

namespace DxFeedVendor.Models
{
	internal class ScreenerEntry
	{
		private string symbol;

		private string[] outputs;

		[JsonProperty("symbol")]
		public string Symbol
		{
			get
			{
				return symbol;
			}
			set
			{
				symbol = value;
			}
		}

		[JsonProperty("outputs")]
		public string[] Outputs
		{
			get
			{
				return outputs;
			}
			set
			{
				outputs = value;
			}
		}
	}
}
