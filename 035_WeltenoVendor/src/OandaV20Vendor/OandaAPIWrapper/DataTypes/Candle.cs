  /*
   * Maps one candlestick from a JSON response: up to three price sets (ask, bid and mid), each an
   * open, high, low and close, plus a time stamp, a completeness flag and a volume. CandleBarData
   * is the shape all three sets share, and a set missing from the JSON leaves its property null.
   */
  using System;
  using System.Text.Json.Serialization;

  namespace OandaV20Vendor.OandaAPIWrapper.DataTypes
  {
      sealed class Candle
      {
          [JsonPropertyName("ask")]
          public CandleBarData Ask { get; set; }

          [JsonPropertyName("bid")]
          public CandleBarData Bid { get; set; }

          [JsonPropertyName("mid")]
          public CandleBarData Mid { get; set; }

          [JsonPropertyName("complete")]
          public bool Complete { get; set; }

          [JsonPropertyName("time")]
          public DateTime Time { get; set; }

          [JsonPropertyName("volume")]
          public double Volume { get; set; }
      }

      public sealed class CandleBarData
      {
          [JsonPropertyName("o")]
          public double Open { get; set; }

          [JsonPropertyName("h")]
          public double High { get; set; }

          [JsonPropertyName("l")]
          public double Low { get; set; }

          [JsonPropertyName("c")]
          public double Close { get; set; }
      }
  }
