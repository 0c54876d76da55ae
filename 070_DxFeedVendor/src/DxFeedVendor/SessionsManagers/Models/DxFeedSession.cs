/*
 * Binds one session entry of a schedule day: start and end instants plus a type string.
 * SessionType maps the four known strings to the enum; any other value, null included, becomes
 * Undefined, which the manager then treats as a regular session.
 */
using System;
using System.Text.Json.Serialization;

using TradingPlatform.BusinessLayer;

namespace DxFeedVendor.SessionsManagers.Models;

class DxFeedSession
{
	private const string NO_TRADING_TYPE = "NO_TRADING";
	private const string PRE_MARKET_TYPE = "PRE_MARKET";
	private const string REGULAR_TYPE = "REGULAR";
	private const string AFTER_MARKET_TYPE = "AFTER_MARKET";

	[JsonPropertyName("startTime")]
	public DateTime StartTime { get; set; }

	[JsonPropertyName("endTime")]
	public DateTime EndTime { get; set; }

	[JsonPropertyName("type")]
	public string Type { get; set; }

	public DxFeedSessionType SessionType => Type switch
	{
		NO_TRADING_TYPE => DxFeedSessionType.NoTrading,
		PRE_MARKET_TYPE => DxFeedSessionType.PreMarket,
		REGULAR_TYPE => DxFeedSessionType.Regular,
		AFTER_MARKET_TYPE => DxFeedSessionType.PostMarket,
		_ => DxFeedSessionType.Undefined
	};
}
