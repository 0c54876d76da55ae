/*
 * JSON body of a screener request: instrument category, selectors, data points, filters, sorters
 * and options, each under the key in its attribute. Newtonsoft writes each list item by its
 * runtime type, so SymbolSelector and TypeSelector entries come out with their select and values
 * keys. Sorters is typed as object, so each sorter is written in whatever shape its own object
 * has.
 */
using System.Collections.Generic;
using Newtonsoft.Json;
using DxFeedVendor.Entities;

namespace DxFeedVendor.Models
{
	internal class ScreenerRequest
	{
		private string instrumentCategory;

		private IList<Selector> selectors;

		private IList<DataPoint> dataPoints;

		private IList<Filter> filters;

		private IList<object> sorters;

		private ScreenerOptions options;

		[JsonProperty("instrumentCategory")]
		public string InstrumentCategory
		{
			get
			{
				return instrumentCategory;
			}
			set
			{
				instrumentCategory = value;
			}
		}

		[JsonProperty("selectors")]
		public IList<Selector> Selectors
		{
			get
			{
				return selectors;
			}
			set
			{
				selectors = value;
			}
		}

		[JsonProperty("datapoints")]
		public IList<DataPoint> DataPoints
		{
			get
			{
				return dataPoints;
			}
			set
			{
				dataPoints = value;
			}
		}

		[JsonProperty("filters")]
		public IList<Filter> Filters
		{
			get
			{
				return filters;
			}
			set
			{
				filters = value;
			}
		}

		[JsonProperty("sorters")]
		public IList<object> Sorters
		{
			get
			{
				return sorters;
			}
			set
			{
				sorters = value;
			}
		}

		[JsonProperty("options")]
		public ScreenerOptions Options
		{
			get
			{
				return options;
			}
			set
			{
				options = value;
			}
		}
	}
}
