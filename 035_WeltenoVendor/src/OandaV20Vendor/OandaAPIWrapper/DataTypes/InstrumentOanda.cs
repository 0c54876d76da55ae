  /*
   * Describes one tradable instrument as read from JSON: identifiers, display precision, order and
   * position size limits, trailing-stop distance limits, margin rate, and commission terms held in
   * InstrumentCommission. Setting DisplayPrecision also recomputes TickSize, so the two stay in
   * step.
   */
  using System;
  using System.Text.Json.Serialization;

  namespace OandaV20Vendor.OandaAPIWrapper.DataTypes
  {
      sealed class InstrumentOanda
      {
          /// <summary>
          /// The JSON displayName lands in Name and the JSON name in Id; the attribute's key, not
          /// the property name, decides which value each property gets.
          /// </summary>
          [JsonPropertyName("displayName")]
          public string Name { get; set; }

          [JsonPropertyName("name")]
          public string Id { get; set; }

          int displayPrecision;

          [JsonPropertyName("displayPrecision")]
          public int DisplayPrecision
          {
              get => displayPrecision;

              set
              {
                  displayPrecision = value;
                  // TickSize is one unit in the last displayed digit: a precision of 5 gives
                  // 0.1^5, about 0.00001 (Math.Pow returns a close binary value), and a precision
                  // of 0 gives 1.
                  TickSize = Math.Pow(0.1, DisplayPrecision);
              }
          }

          [JsonPropertyName("maximumOrderUnits")]
          public int MaximumOrderUnits { get; set; }

          [JsonPropertyName("maximumPositionSize")]
          public double MaximumPositionSize { get; set; }

          [JsonPropertyName("minimumTradeSize")]
          public double MinimumTradeSize { get; set; }

          [JsonPropertyName("maximumTrailingStopDistance")]
          public double MaximumTrailingStopDistance { get; set; }

          [JsonPropertyName("minimumTrailingStopDistance")]
          public double MinimumTrailingStopDistance { get; set; }

          [JsonPropertyName("pipLocation")]
          public int PipLocation { get; set; }

          [JsonPropertyName("tradeUnitsPrecision")]
          public int TradeUnitsPrecision { get; set; }

          [JsonPropertyName("type")]
          public string InstrumentType { get; set; }

          [JsonPropertyName("marginRate")]
          public double MarginRate { get; set; }

          [JsonPropertyName("commission")]
          public InstrumentCommission Commission { get; set; }

          /// <summary>
          /// Starts at 1 and is replaced whenever DisplayPrecision is set; the initializer runs
          /// before deserialization sets properties, so if the JSON has no displayPrecision,
          /// TickSize stays 1.
          /// </summary>
          public double TickSize = 1;
      }

      sealed class InstrumentCommission
      {
          [JsonPropertyName("name")]
          public string InstrumentId { get; set; }

          [JsonPropertyName("commission")]
          public double Commission { get; set; }

          [JsonPropertyName("unitsTraded")]
          public double UnitsTraded { get; set; }

          [JsonPropertyName("minimumCommission")]
          public double MinimumCommission { get; set; }
      }
  }
