/*
 * Deserialized record of one execution, carrying the order it belongs to and the fill's price,
 * quantity, fee and time. Most fields are nullable, so a value missing from the JSON stays null.
 * ExecTime converts the raw millisecond stamp each time it is read.
 */
using System;
using System.Text.Json.Serialization;
using BybitV5API.Utils;

namespace BybitV5API.API.Models;

public class BybitExecution : IBybitOrderBased {
  [JsonPropertyName("category")]
  public BybitCategory Category { get; set; }

  [JsonPropertyName("symbol")]
  public string? Symbol { get; set; }

  /// <summary>
  /// Holds the order's id taken from orderId, not the fill's own id, which is kept in ExecId.
  /// </summary>
  [JsonPropertyName("orderId")]
  public string? Id { get; set; }

  [JsonPropertyName("orderLinkId")]
  public string? OrderLinkId { get; set; }

  [JsonPropertyName("side")]
  public BybitSide? Side { get; set; }

  [JsonPropertyName("orderPrice")]
  public double? OrderPrice { get; set; }

  [JsonPropertyName("orderQty")]
  public double? OrderQty { get; set; }

  [JsonPropertyName("leavesQty")]
  public double? LeavesQty { get; set; }

  [JsonPropertyName("orderType")]
  public BybitOrderType? OrderType { get; set; }

  [JsonPropertyName("stopOrderType")]
  public BybitStopOrderType? StopOrderType { get; set; }

  [JsonPropertyName("execType")]
  public string? ExecType { get; set; }

  [JsonPropertyName("execFee")]
  public double? ExecFee { get; set; }

  [JsonPropertyName("execPrice")]
  public double? ExecPrice { get; set; }

  [JsonPropertyName("execQty")]
  public double? ExecQty { get; set; }

  [JsonPropertyName("execId")]
  public string? ExecId { get; set; }

  [JsonPropertyName("execValue")]
  public double? ExecValue { get; set; }

  [JsonPropertyName("feeRate")]
  public double? FeeRate { get; set; }

  [JsonPropertyName("closedSize")]
  public double? ClosedSize { get; set; }

  [JsonPropertyName("execTime")]
  public long? ExecTimeMs { get; set; }

  /// <summary>
  /// Computed from ExecTimeMs through the FromMillisecondsToUtcDateTime extension on every read, so
  /// changing ExecTimeMs changes it too.
  /// </summary>
  public DateTime ExecTime => ExecTimeMs.FromMillisecondsToUtcDateTime();
}
