  /*
   * Take-profit order request on an existing trade at a fixed price; the constructor sets its
   * order type string.
   */
  using System.Text.Json.Serialization;

  namespace OandaV20Vendor.OandaAPIWrapper.DataTypes.Communications
  {
      sealed class TakeProfitOrderRequest : CloseOrderRequestBase
      {
          [JsonPropertyName("price")]
          public double Price { get; set; }

          public TakeProfitOrderRequest()
          {
              OrderType = OrderTypeOanda.TakeProfit.SerializeToJson();
          }
      }
  }
