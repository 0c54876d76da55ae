  /*
   * Attached take-profit or stop-loss details, adding a fixed price to the close-order fields.
   */
  using System.Text.Json.Serialization;

  namespace OandaV20Vendor.OandaAPIWrapper.DataTypes
  {
      class SlTpDetails : CloseOrderDetails
      {
          [JsonPropertyName("price")]
          public double Price { get; set; }
      }
  }
