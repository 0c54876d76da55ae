using System;
using System.Collections.Generic;
using System.Text.Json.Serialization;
using OandaV20Vendor.OandaAPIWrapper.DataTypes.Transactions;

namespace OandaV20Vendor.OandaAPIWrapper.DataTypes;

/// <summary>
/// One account transaction (of the transactions pages, the order replies and the transaction stream), with the fields
/// of all transaction types the vendor reads; a field absent from a type stays at its default. A stream line of type
/// HEARTBEAT is a heartbeat. Written from OandaV20Vendor's callers.
/// </summary>
internal class Transaction : IHeartbeat
{
	[JsonPropertyName("id")]
	public string TransactionID { get; set; }
	[JsonPropertyName("type")]
	public TransactionTypeEnum TransactionType { get; set; }
	[JsonPropertyName("accountID")]
	public string AccountID { get; set; }
	[JsonPropertyName("time")]
	public DateTime Time { get; set; }
	[JsonPropertyName("orderID")]
	public string OrderID { get; set; }
	[JsonPropertyName("tradeID")]
	public string TradeID { get; set; }
	[JsonPropertyName("instrument")]
	public string InstrumentId { get; set; }
	[JsonPropertyName("units")]
	public double Amount { get; set; }
	[JsonPropertyName("price")]
	public double Price { get; set; }
	[JsonPropertyName("distance")]
	public double Distance { get; set; }
	[JsonPropertyName("timeInForce")]
	public TimeInForceOanda TimeInForce { get; set; }
	[JsonPropertyName("gtdTime")]
	public DateTime GTDTime { get; set; }
	[JsonPropertyName("reason")]
	public string Reason { get; set; }
	[JsonPropertyName("rejectReason")]
	public string RejectReason { get; set; }
	[JsonPropertyName("pl")]
	public double Pl { get; set; }
	[JsonPropertyName("financing")]
	public double Financing { get; set; }
	[JsonPropertyName("commission")]
	public double Commission { get; set; }
	[JsonPropertyName("accountBalance")]
	public double AccountBalance { get; set; }
	[JsonPropertyName("takeProfitOnFill")]
	public SlTpDetails TakeProfitOnFill { get; set; }
	[JsonPropertyName("stopLossOnFill")]
	public SlTpDetails StopLossOnFill { get; set; }
	[JsonPropertyName("trailingStopLossOnFill")]
	public TrailingStopLossDetails TrailingStopLossOnFill { get; set; }
	[JsonPropertyName("tradeOpened")]
	public TradeOpen TradeOpened { get; set; }
	[JsonPropertyName("tradeReduced")]
	public TradeReduce tradeReduced { get; set; }
	[JsonPropertyName("tradesClosed")]
	public List<TradeReduce> tradesClosed { get; set; }
	[JsonPropertyName("clientExtensions")]
	public ClientExtensions ClientExtensions { get; set; }

	public bool IsHeartbeat() => TransactionType == TransactionTypeEnum.Heartbeat;
}
