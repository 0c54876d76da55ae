/*
 * JSON description of one data point parameter: its name, its DataPointType, and a default value
 * that is always held as a string, whatever the type says.
 */
using Newtonsoft.Json;
using DxFeedVendor.Entities;

namespace DxFeedVendor.Models
{
	internal class DataPointParameter
	{
		private string name;

		private DataPointType type;

		private string defaultValue;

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

		[JsonProperty("type")]
		public DataPointType Type
		{
			get
			{
				return type;
			}
			set
			{
				type = value;
			}
		}

		[JsonProperty("defaultValue")]
		public string DefaultValue
		{
			get
			{
				return defaultValue;
			}
			set
			{
				defaultValue = value;
			}
		}
	}
}
