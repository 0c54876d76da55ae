  /*
   * Maps a trade's calculated state from JSON: its trade id, unrealized profit or loss, and
   * financing, both read as doubles.
   */
  using System.Text.Json.Serialization;

  namespace OandaV20Vendor.OandaAPIWrapper.DataTypes
  {
      sealed class CalculatedTradeState
      {
          [JsonPropertyName("id")]
          public string TradeId { get; set; }
          [JsonPropertyName("unrealizedPL")]
          public double UnrealizedPL { get; set; }
          [JsonPropertyName("financing")]
          public double Financing { get; set; }
      }
  }
