  /*
   * Maps an error response body: its error code, message and the last transaction id as a long.
   */
  using System.Text.Json.Serialization;

  namespace OandaV20Vendor.OandaAPIWrapper.DataTypes
  {
      sealed class RequestError
      {
          [JsonPropertyName("errorCode")]
          public string Code { get; set; }

          [JsonPropertyName("errorMessage")]
          public string Message { get; set; }

          [JsonPropertyName("lastTransactionID")]
          public long LastTransactionId { get; set; }
      }
  }
