  using System.Text.Json.Serialization;

  namespace OandaV20Vendor.OandaAPIWrapper.DataTypes.Communications
  {
      sealed class CloseTradeRequest
      {
          public double Units;

          [JsonInclude]
          [JsonPropertyName("units")]
          private string AmountSerialize
          {
              // Zero or NaN (no quantity given) means the whole trade and renders as the literal
              // "ALL". Any other value renders as its text, for example 500 becomes "500".
              get => Units == 0 || double.IsNaN(Units) ? "ALL" : Units.ToString();
              // The setter discards its input, so the value only flows outward.
              set { }
          }
      }
  }
