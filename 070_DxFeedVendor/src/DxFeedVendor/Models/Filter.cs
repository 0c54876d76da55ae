/*
 * JSON filter for a screener request: an integer under "datapoint" and a list of FilterAlternative
 * entries under "alternatives"; no count or order is enforced here.
 */
using System.Collections.Generic;
using Newtonsoft.Json;

namespace DxFeedVendor.Models
{
	internal class Filter
	{
		private int datapoint;

		private IList<FilterAlternative> alternatives;

		[JsonProperty("datapoint")]
		public int Datapoint
		{
			get
			{
				return datapoint;
			}
			set
			{
				datapoint = value;
			}
		}

		[JsonProperty("alternatives")]
		public IList<FilterAlternative> Alternatives
		{
			get
			{
				return alternatives;
			}
			set
			{
				alternatives = value;
			}
		}
	}
}
