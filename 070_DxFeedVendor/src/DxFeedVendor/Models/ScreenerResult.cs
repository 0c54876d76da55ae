/*
 * JSON screener result: output names under "outputNames" and result rows under "entries"; nothing
 * here ties each row's outputs to the names.
 */
using Newtonsoft.Json;

namespace DxFeedVendor.Models
{
	internal class ScreenerResult
	{
		private string[] outputNames;

		private ScreenerEntry[] entries;

		[JsonProperty("outputNames")]
		public string[] OutputNames
		{
			get
			{
				return outputNames;
			}
			set
			{
				outputNames = value;
			}
		}

		[JsonProperty("entries")]
		public ScreenerEntry[] Entries
		{
			get
			{
				return entries;
			}
			set
			{
				entries = value;
			}
		}
	}
}
