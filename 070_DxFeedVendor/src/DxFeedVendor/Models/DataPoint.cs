/*
 * JSON data point for a screener request: a name and an expression string, under the "name" and
 * "expr" keys.
 */
using Newtonsoft.Json;

namespace DxFeedVendor.Models
{
	internal class DataPoint
	{
		private string name;

		private string expr;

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

		[JsonProperty("expr")]
		public string Expr
		{
			get
			{
				return expr;
			}
			set
			{
				expr = value;
			}
		}
	}
}
