  /*
   * Maps the trade-close part of a market order transaction: trade id, client trade id, and units
   * kept as a string.
   */
  using System.Text.Json.Serialization;

  namespace OandaV20Vendor.OandaAPIWrapper.DataTypes.Transactions
  {
      sealed class MarketOrderTradeClose
      {
          [JsonPropertyName("tradeID")]
          public string TradeId { get; set; }

          [JsonPropertyName("units")]
          public string Amount { get; set; }

          [JsonPropertyName("clientTradeID")]
          public string ClientTradeID { get; set; }
      }
  }
