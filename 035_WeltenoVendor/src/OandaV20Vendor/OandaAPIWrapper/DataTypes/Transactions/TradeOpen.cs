  /*
   * Maps a trade opened by a transaction: its id, its units as a double, and its client
   * extensions.
   */
  using System.Text.Json.Serialization;

  namespace OandaV20Vendor.OandaAPIWrapper.DataTypes.Transactions
  {
      sealed class TradeOpen
      {
          [JsonPropertyName("tradeID")]
          public string TradeId { get; set; }

          [JsonPropertyName("units")]
          public double Amount { get; set; }

          [JsonPropertyName("clientExtensions")]
          public ClientExtensions TradeClientExtensions { get; set; }
      }
  }
