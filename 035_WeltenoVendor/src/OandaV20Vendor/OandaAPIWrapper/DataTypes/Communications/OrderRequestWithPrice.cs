  /*
   * Adds a price to main order requests; limit, stop and market-if-touched requests derive from
   * it.
   */
  using System.Text.Json.Serialization;

  namespace OandaV20Vendor.OandaAPIWrapper.DataTypes.Communications
  {
      abstract class OrderRequestWithPrice : MainOrderRequestBase
      {
          [JsonPropertyName("price")]
          public double Price { get; set; }
      }
  }
