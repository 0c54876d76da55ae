namespace GateIOVendor.Request_Logic;

/// <summary>
/// 단일거래에 대한 파라메터
/// </summary>
interface IGateIOOrderParam
{
	/// <summary>
	/// ex: BTCUSDT
	/// </summary>
	string SymbolName { get; set; }

	double Amount { get; set; }

	double Price { get; set; }

	/// <summary>
	/// Time in force is a plain string, not GateIOOrderTimeInForce.
	/// </summary>
	string TimeInForce { get; set; }

	string Iceberg { get; set; }
}
