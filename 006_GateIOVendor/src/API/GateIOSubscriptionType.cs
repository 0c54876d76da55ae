/*
 * Six subscription kinds numbered 0 to 5 in declaration order, so reordering them changes their
 * values.
 */
using System.Reflection;

namespace GateIOVendor.API;

/// <summary>
/// 订阅类型
/// </summary>
[Obfuscation(Exclude = true)]
enum GateIOSubscriptionType
{
	Last,
	Mark,
	Quote,
	Level2,
	Ticker,
	OpenInterest
}
