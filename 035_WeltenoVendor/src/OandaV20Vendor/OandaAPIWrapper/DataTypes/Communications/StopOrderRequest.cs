  /*
   * Stop order request with a price and optional price bound; the constructor sets its order type
   * string.
   */
  using System.Text.Json.Serialization;

  namespace OandaV20Vendor.OandaAPIWrapper.DataTypes.Communications
  {
      sealed class StopOrderRequest : OrderRequestWithPrice
      {
          [JsonPropertyName("priceBound")]
          public double? PriceBound { get; set; }

          public StopOrderRequest()
          {
              OrderType = OrderTypeOanda.Stop.SerializeToJson();
          }
      }
  }
