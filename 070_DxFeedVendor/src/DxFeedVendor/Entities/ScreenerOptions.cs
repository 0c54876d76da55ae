/*
 * JSON options for a screener request: an integer under "snapshotSize" and a boolean under
 * "allAsOutputs", which default to 0 and false when unset.
 */
using Newtonsoft.Json;

namespace DxFeedVendor.Entities
{
	internal class ScreenerOptions
	{
		private int snapshotSize;

		private bool allAsOutputs;

		[JsonProperty("snapshotSize")]
		public int SnapshotSize
		{
			get
			{
				return snapshotSize;
			}
			set
			{
				snapshotSize = value;
			}
		}

		[JsonProperty("allAsOutputs")]
		public bool AllAsOutputs
		{
			get
			{
				return allAsOutputs;
			}
			set
			{
				allAsOutputs = value;
			}
		}
	}
}
