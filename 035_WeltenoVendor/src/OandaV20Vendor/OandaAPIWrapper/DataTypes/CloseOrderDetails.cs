  /*
   * Holds the time-in-force, good-till-date time and client extensions common to orders attached
   * to a trade, which SlTpDetails and TrailingStopLossDetails extend.
   */
  using System;
  using System.Text.Json.Serialization;

  namespace OandaV20Vendor.OandaAPIWrapper.DataTypes
  {
      class CloseOrderDetails
      {
          [JsonPropertyName("timeInForce")]
          public string TimeInForce { get; set; }

          [JsonPropertyName("gtdTime")]
          public DateTime GTDTime { get; set; }

          [JsonPropertyName("clientExtensions")]
          public ClientExtensions ClientExtensions { get; set; }
      }
  }
