/*
 * Protobuf enum of trading features that can be withheld from a user; every member name starts
 * with Disallow. Values run from 3 to 13, and no member has value 0, so a default-initialized
 * field holds 0 and matches no name.
 */
using ProtoBuf;

namespace TradeRouting2;

[ProtoContract()]
public enum TradingFeatureEntitlement
{
	/// <summary>
	/// The numbers, not the names, are serialized, so they must stay fixed; 7 and 10 have no
	/// member.
	/// </summary>
	[ProtoEnum(Name = @"TRADING_FEATURE_ENTITLEMENT_DISALLOW_SKIP_NON_FAST_CLICK_CONFIRMATIONS")]
	TradingFeatureEntitlementDisallowSkipNonFastClickConfirmations = 3,

	[ProtoEnum(Name = @"TRADING_FEATURE_ENTITLEMENT_DISALLOW_SKIP_NON_DDT_FAST_CLICK_CONFIRMATIONS")]
	TradingFeatureEntitlementDisallowSkipNonDdtFastClickConfirmations = 4,

	[ProtoEnum(Name = @"TRADING_FEATURE_ENTITLEMENT_DISALLOW_HEADS_UP")]
	TradingFeatureEntitlementDisallowHeadsUp = 5,

	[ProtoEnum(Name = @"TRADING_FEATURE_ENTITLEMENT_DISALLOW_ORDER_VIEW")]
	TradingFeatureEntitlementDisallowOrderView = 6,

	[ProtoEnum(Name = @"TRADING_FEATURE_ENTITLEMENT_DISALLOW_RESPONSIVE_DOM_TRADER")]
	TradingFeatureEntitlementDisallowResponsiveDomTrader = 8,

	[ProtoEnum(Name = @"TRADING_FEATURE_ENTITLEMENT_DISALLOW_DYNAMIC_DOM_TRADER")]
	TradingFeatureEntitlementDisallowDynamicDomTrader = 9,

	[ProtoEnum(Name = @"TRADING_FEATURE_ENTITLEMENT_DISALLOW_BUY_SELL_FAST_CLICK")]
	TradingFeatureEntitlementDisallowBuySellFastClick = 11,

	[ProtoEnum(Name = @"TRADING_FEATURE_ENTITLEMENT_DISALLOW_SKIP_DDT_FAST_CLICK_CONFIRMATIONS")]
	TradingFeatureEntitlementDisallowSkipDdtFastClickConfirmations = 12,

	[ProtoEnum(Name = @"TRADING_FEATURE_ENTITLEMENT_DISALLOW_SKIP_FORCE_ORDER_CONFIRMATION")]
	TradingFeatureEntitlementDisallowSkipForceOrderConfirmation = 13
}
