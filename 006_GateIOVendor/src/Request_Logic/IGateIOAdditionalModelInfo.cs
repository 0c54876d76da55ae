namespace GateIOVendor.Request_Logic;

/// <summary>
/// 거래상대에 대한 추가정보
/// </summary>
interface IGateIOAdditionalModelInfo
{
	/// <summary>
	/// Gate.io의 Symbol 고유아이디
	/// </summary>
	string GateIOInstrumentId { get; }

	string Name { get; }

	/// <summary>
	/// Spot or Futures; the value tells consumers which market this instrument belongs to.
	/// </summary>
	global::GateIOVendor.API.GateIOInstrumentType InstrumentType { get; }
}
