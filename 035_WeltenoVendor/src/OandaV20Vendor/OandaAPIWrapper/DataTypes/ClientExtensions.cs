  /*
   * Holds the comment, id and tag strings sent or received as client extensions on orders and
   * trades.
   */
  using System.Text.Json.Serialization;

  namespace OandaV20Vendor.OandaAPIWrapper.DataTypes
  {
      sealed class ClientExtensions
      {
          [JsonPropertyName("comment")]
          public string Comment { get; set; }
          [JsonPropertyName("id")]
          public string Id { get; set; }
          [JsonPropertyName("tag")]
          public string Tag { get; set; }
      }
  }
