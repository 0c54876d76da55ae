  /*
   * Trailing stop-loss order request on an existing trade, given as a price distance; the
   * constructor sets its order type string.
   */
  using System.Text.Json.Serialization;

  namespace OandaV20Vendor.OandaAPIWrapper.DataTypes.Communications
  {
      sealed class TrailingStopLossOrderRequest : CloseOrderRequestBase
      {
          [JsonPropertyName("distance")]
          public double Distance { get; set; }

          public TrailingStopLossOrderRequest()
          {
              OrderType = OrderTypeOanda.TrailingStopLoss.SerializeToJson();
          }
      }
  }
