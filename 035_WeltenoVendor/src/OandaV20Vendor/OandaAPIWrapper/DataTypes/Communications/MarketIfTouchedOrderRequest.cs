  /*
   * Market-if-touched order request with a trigger price and optional price bound; the constructor
   * sets its order type string.
   */
  using System.Text.Json.Serialization;

  namespace OandaV20Vendor.OandaAPIWrapper.DataTypes.Communications
  {
      sealed class MarketIfTouchedOrderRequest : OrderRequestWithPrice
      {
          [JsonPropertyName("priceBound")]
          public double? PriceBound { get; set; }

          public MarketIfTouchedOrderRequest()
          {
              OrderType = OrderTypeOanda.MarketIfTouched.SerializeToJson();
          }
      }
  }
