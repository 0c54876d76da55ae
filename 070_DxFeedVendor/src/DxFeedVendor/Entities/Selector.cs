/*
 * Abstract JSON base for a request selector: Select names what is selected and only subclasses may
 * set it, while Values lists the values.
 */
using Newtonsoft.Json;

namespace DxFeedVendor.Entities
{
	internal abstract class Selector
	{
		private string select;

		private string[] values;

		[JsonProperty("select")]
		public string Select
		{
			get
			{
				return select;
			}
			protected set
			{
				select = value;
			}
		}

		[JsonProperty("values")]
		public string[] Values
		{
			get
			{
				return values;
			}
			set
			{
				values = value;
			}
		}
	}
}
