  /*
   * Market order request with an optional price bound; the constructor stamps the Market type into
   * OrderType.
   */
  using System.Text.Json.Serialization;

  namespace OandaV20Vendor.OandaAPIWrapper.DataTypes.Communications;

  class MarketOrderRequest : MainOrderRequestBase
  {
      [JsonPropertyName("priceBound")]
      public double? PriceBound { get; set; }

      public MarketOrderRequest()
      {
          OrderType = OrderTypeOanda.Market.SerializeToJson();
      }
  }
