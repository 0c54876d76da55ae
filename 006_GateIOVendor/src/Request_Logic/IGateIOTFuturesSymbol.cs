using System;

namespace GateIOVendor.Request_Logic;

/// <summary>
/// 선물 종목에 대한 인터페이스
/// </summary>
interface IGateIOTFuturesSymbol
{
	/// <summary>
	/// ex: BTCUSDT
	/// </summary>
	string SymbolId { get; }

	/// <summary>
	/// 資金費率
	/// </summary>
	double? FundingRate { get; }

	/// <summary>
	/// 資金時間
	/// </summary>
	DateTime? FundingTime { get; }

	/// <summary>
	/// Funding rate and funding time are nullable, so they may be absent.
	/// </summary>
	bool IsValid { get; }
}
