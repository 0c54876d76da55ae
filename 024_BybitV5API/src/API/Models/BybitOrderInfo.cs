#region Using directives

using System.Text.Json.Serialization;

#endregion
namespace BybitV5API.API.Models
{
	/// <summary>
	/// Order request reply information
	/// </summary>
	public class BybitOrderInfo
	{
		// NOTE: Not all information is listed; just what we need

		/// <summary>
		/// Symbol
		/// </summary>
		[JsonPropertyName("symbol")]
		public string Symbol { get; set; }

		/// <summary>
		/// Order Id
		/// </summary>
		[JsonPropertyName("orderId")]
		public string OrderId { get; set; }
	}
}
