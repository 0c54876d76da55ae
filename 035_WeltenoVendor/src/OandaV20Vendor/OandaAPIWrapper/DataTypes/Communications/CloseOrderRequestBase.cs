  /*
   * Base for order requests that act on an existing trade, adding the trade id they target.
   */
  using System.Text.Json.Serialization;

  namespace OandaV20Vendor.OandaAPIWrapper.DataTypes.Communications
  {
      abstract class CloseOrderRequestBase : OrderRequestBase
      {
          [JsonPropertyName("tradeID")]
          public string TradeID { get; set; }
      }
  }
