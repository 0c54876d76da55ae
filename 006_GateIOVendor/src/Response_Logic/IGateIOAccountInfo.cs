using System.Collections.Generic;

namespace GateIOVendor.Response_Logic;

/// <summary>
/// 사용자 계정정보
/// </summary>
interface IGateIOAccountInfo
{
	// 종목별 잔고정보
	IReadOnlyDictionary<string, global::GateIOVendor.Request_Logic.IGateIOBalance> SpotBalance { get; }
}
