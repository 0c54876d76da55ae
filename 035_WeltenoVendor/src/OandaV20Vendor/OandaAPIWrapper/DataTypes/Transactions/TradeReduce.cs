  /*
   * Maps a trade reduced by a transaction: its id, the units reduced, realized profit or loss, and
   * financing, all numeric.
   */
  using System.Text.Json.Serialization;

  namespace OandaV20Vendor.OandaAPIWrapper.DataTypes.Transactions
  {
      sealed class TradeReduce
      {
          [JsonPropertyName("tradeID")]
          public string TradeId { get; set; }

          [JsonPropertyName("units")]
          public double Amount { get; set; }

          [JsonPropertyName("realizedPL")]
          public double RealizedPL { get; set; }

          [JsonPropertyName("financing")]
          public double Financing { get; set; }
      }
  }
