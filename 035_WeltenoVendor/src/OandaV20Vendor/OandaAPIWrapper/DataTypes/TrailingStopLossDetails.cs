  /*
   * Attached trailing stop-loss details, adding a distance to the close-order fields.
   */
  using System.Text.Json.Serialization;

  namespace OandaV20Vendor.OandaAPIWrapper.DataTypes
  {
      class TrailingStopLossDetails : CloseOrderDetails
      {
          [JsonPropertyName("distance")]
          public double Distance { get; set; }
      }
  }
