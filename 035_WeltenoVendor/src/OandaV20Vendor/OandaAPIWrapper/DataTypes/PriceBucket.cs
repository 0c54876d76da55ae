  /*
   * One price level and its liquidity, with the liquidity read as an integer.
   */
  using System.Text.Json.Serialization;

  namespace OandaV20Vendor.OandaAPIWrapper.DataTypes
  {
      sealed class PriceBucket
      {
          [JsonPropertyName("price")]
          public double Price { get; set; }

          [JsonPropertyName("liquidity")]
          public int Liquidity { get; set; }
      }
  }
