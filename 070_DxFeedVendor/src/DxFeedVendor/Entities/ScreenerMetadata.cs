/*
 * JSON record holding screener metadata: an array of instrument categories and an array of data
 * point descriptions, bound to "instrumentCategories" and "datapoints". Either array stays null if
 * its key is absent.
 */
using Newtonsoft.Json;
using DxFeedVendor.Models;

namespace DxFeedVendor.Entities
{
	internal class ScreenerMetadata
	{
		private InstrumentCategoryInfo[] instrumentCategories;

		private DataPointDescription[] datapoints;

		[JsonProperty("instrumentCategories")]
		public InstrumentCategoryInfo[] InstrumentCategories
		{
			get
			{
				return instrumentCategories;
			}
			set
			{
				instrumentCategories = value;
			}
		}

		[JsonProperty("datapoints")]
		public DataPointDescription[] Datapoints
		{
			get
			{
				return datapoints;
			}
			set
			{
				datapoints = value;
			}
		}
	}
}
