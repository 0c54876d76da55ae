  /*
   * Request envelope that wraps one order under the "order" key.
   */
  using System.Text.Json.Serialization;

  namespace OandaV20Vendor.OandaAPIWrapper.DataTypes.Communications;

  sealed class PlaceOrderRequest
  {
      /// <summary>
      /// Typed as the polymorphic base, so the concrete request's own fields are serialized too.
      /// </summary>
      [JsonPropertyName("order")]
      public OrderRequestBase Order { get; set; }
  }
