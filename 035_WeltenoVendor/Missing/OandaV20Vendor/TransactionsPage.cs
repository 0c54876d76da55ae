using System;
using System.Collections.Generic;
using System.Text.Json.Serialization;

namespace OandaV20Vendor.OandaAPIWrapper.DataTypes;

/// <summary>
/// The reply of the transactions request: the addresses of the pages that hold the transactions (each read with
/// Rest.GetTransactions). Written from OandaV20Vendor's trades and orders-history callers.
/// </summary>
internal class TransactionsPage
{
	[JsonPropertyName("from")]
	public DateTime From { get; set; }
	[JsonPropertyName("to")]
	public DateTime To { get; set; }
	[JsonPropertyName("pageSize")]
	public int PageSize { get; set; }
	[JsonPropertyName("count")]
	public int Count { get; set; }
	[JsonPropertyName("pages")]
	public List<string> Pages { get; set; } = new();
	[JsonPropertyName("lastTransactionID")]
	public string LastTransactionID { get; set; }
}
