  /*
   * Holds the fields every order request serializes: the type string, time-in-force,
   * good-till-date time and client extensions. Each concrete subclass sets OrderType in its
   * constructor.
   */
  using System;
  using System.Text.Json.Serialization;

  namespace OandaV20Vendor.OandaAPIWrapper.DataTypes.Communications
  {
    /// <summary>
    /// Derived types are registered without discriminators, so serializing through an
    /// OrderRequestBase reference writes the runtime type's own properties, and an unlisted
    /// subclass is written as its nearest registered ancestor.
    /// </summary>
    [JsonPolymorphic(UnknownDerivedTypeHandling = JsonUnknownDerivedTypeHandling.FallBackToNearestAncestor)]
    [JsonDerivedType(typeof(MarketOrderRequest))]
    [JsonDerivedType(typeof(LimitOrderRequest))]
    [JsonDerivedType(typeof(StopOrderRequest))]
    [JsonDerivedType(typeof(TakeProfitOrderRequest))]
    [JsonDerivedType(typeof(StopLossOrderRequest))]
    [JsonDerivedType(typeof(TrailingStopLossOrderRequest))]
    [JsonDerivedType(typeof(MarketIfTouchedOrderRequest))]
    abstract class OrderRequestBase
      {
          [JsonPropertyName("type")]
          public string OrderType { get; set; }

          [JsonPropertyName("timeInForce")]
          public string TimeInForce { get; set; }

          [JsonPropertyName("gtdTime")]
          public DateTime GTDTime { get; set; }

          [JsonPropertyName("clientExtensions")]
          public ClientExtensions ClientExtensions { get; set; }
      }
  }
