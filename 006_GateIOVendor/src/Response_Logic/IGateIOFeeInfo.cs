using System;

namespace GateIOVendor.Response_Logic;

/// <summary>
/// 수수료 정보
/// </summary>
interface IGateIOFeeInfo
{
	/// <summary>
	/// Time is the only member, so implementations expose no fee rates through this interface.
	/// </summary>
	DateTime Time { get; }
}
