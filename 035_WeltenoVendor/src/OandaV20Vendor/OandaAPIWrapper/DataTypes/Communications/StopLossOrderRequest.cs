  /*
   * Stop-loss order request on an existing trade at a fixed price; the constructor sets its order
   * type string.
   */
  using System.Text.Json.Serialization;

  namespace OandaV20Vendor.OandaAPIWrapper.DataTypes.Communications
  {
      sealed class StopLossOrderRequest : CloseOrderRequestBase
      {
          [JsonPropertyName("price")]
          public double Price { get; set; }

          public StopLossOrderRequest()
          {
              OrderType = OrderTypeOanda.StopLoss.SerializeToJson();
          }
      }
  }
