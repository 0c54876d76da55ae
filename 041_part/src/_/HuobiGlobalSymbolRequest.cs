/*
 * Request body that adds a symbol JSON field to whatever 낣낿 serializes.
 */
using Newtonsoft.Json;

namespace 낣
{
	internal class HuobiGlobalSymbolRequest : 낣낿
	{
		private string symbol;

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
	}
}
