/*
 * JSON record for an instrument category: a name and an array of type strings, bound to the "name"
 * and "types" keys.
 */
using Newtonsoft.Json;

namespace DxFeedVendor.Entities
{
	internal class InstrumentCategoryInfo
	{
		private string name;

		private string[] types;

		[JsonProperty("name")]
		public string Name
		{
			get
			{
				return name;
			}
			set
			{
				name = value;
			}
		}

		[JsonProperty("types")]
		public string[] Types
		{
			get
			{
				return types;
			}
			set
			{
				types = value;
			}
		}
	}
}
