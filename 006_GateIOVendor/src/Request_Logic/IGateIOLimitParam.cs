/*
 * Parameters for one limit order, where Price is nullable and may be left unset while Amount
 * always holds a value.
 */
namespace GateIOVendor.Request_Logic;

/// <summary>
/// 단일주문에 대한 파라메터
/// </summary>
interface IGateIOLimitParam
{
	string Id { get; set; }

	double? Price { get; set; }

	double Amount { get; set; }

	global::GateIOVendor.API.GateIOInstrumentType SymbolType { get; }

	string InstrumentId { get; }
}
