  /*
   * Adds the fields shared by orders that open or change a position: instrument, unit count,
   * position-fill mode, trade client extensions, and optional take-profit, stop-loss and
   * trailing-stop details attached on fill. The constructor sets PositionFill to "DEFAULT", so a
   * request sends that value unless a caller overwrites it after construction.
   */
  using System.Text.Json.Serialization;

  namespace OandaV20Vendor.OandaAPIWrapper.DataTypes.Communications
  {
      abstract class MainOrderRequestBase : OrderRequestBase
      {
          [JsonPropertyName("instrument")]
          public string InstrumentId { get; set; }

          [JsonPropertyName("units")]
          public decimal Units { get; set; }

          [JsonPropertyName("positionFill")]
          public string PositionFill { get; set; }

          [JsonPropertyName("tradeClientExtensions")]
          public ClientExtensions TradeClientExtensions { get; set; }

          [JsonPropertyName("takeProfitOnFill")]
          public SlTpDetails TakeProfitOnFill { get; set; }

          [JsonPropertyName("stopLossOnFill")]
          public SlTpDetails StopLossOnFill { get; set; }

          [JsonPropertyName("trailingStopLossOnFill")]
          public TrailingStopLossDetails TrailingStopLossOnFill { get; set; }

          public MainOrderRequestBase()
          {
              PositionFill = "DEFAULT";
          }
      }
  }
