/*
 * Declares the protobuf enums shared by the T4Proto messages, each member tagged with
 * pbr::OriginalName so that Google.Protobuf's reflection, JSON formatter and JSON parser can map
 * between the C# member and its proto name, such as ACCOUNT_MODE_BY_MARKET. The enums have no
 * state or methods. On the wire an enum is encoded as an int32 varint, so only the number travels
 * and the names matter only in text forms. In proto3 a field left unset reads back as the member
 * whose value is 0, so each enum's zero member decides what absent data means. A received number
 * with no member still casts to the enum as a raw integer.
 */
#region Designer generated code

using pb = global::Google.Protobuf;
using pbc = global::Google.Protobuf.Collections;
using pbr = global::Google.Protobuf.Reflection;
using scg = global::System.Collections.Generic;
namespace T4Proto.V1.Common {

  #region Enums
  /// <summary>
  /// ByMarket is the zero value, so an unset AccountMode reads as ByMarket. Practice shares that
  /// value, so Practice == ByMarket is true in C#, and Enum.ToString on 0 may return either name;
  /// compare by value, not by string. Both zero members carry the same proto name, and
  /// PreferredAlias = false leaves ByMarket as the alias Google.Protobuf prefers.
  /// </summary>
  public enum AccountMode {
    [pbr::OriginalName("ACCOUNT_MODE_BY_MARKET")] ByMarket = 0,
    // The zero value under the name AccountDetails.cs gives it (written against another generation of these enums).
    [pbr::OriginalName("ACCOUNT_MODE_BY_MARKET", PreferredAlias = false)] Practice = 0,
    [pbr::OriginalName("ACCOUNT_MODE_BY_CONTRACT")] ByContract = 1,
    [pbr::OriginalName("ACCOUNT_MODE_BY_ACCOUNT")] ByAccount = 2,
    [pbr::OriginalName("ACCOUNT_MODE_BY_ACCOUNT_DAY")] ByAccountDay = 3,
    [pbr::OriginalName("ACCOUNT_MODE_BY_PORTFOLIO")] ByPortfolio = 4,
    [pbr::OriginalName("ACCOUNT_MODE_T500")] T500 = 5,
    [pbr::OriginalName("ACCOUNT_MODE_T500_DEMO")] T500Demo = 6,
    [pbr::OriginalName("ACCOUNT_MODE_AUTO_LIQ")] AutoLiq = 7,
    /// <summary>
    /// Unknown is -1 rather than 0, so an absent field never reads as Unknown. As a negative int32
    /// it is encoded as a ten-byte varint, and it is numerically below every other member.
    /// </summary>
    [pbr::OriginalName("ACCOUNT_MODE_UNKNOWN")] Unknown = -1,
  }
  /// <summary>
  /// Bid is 1 and Offer is -1, so the two sides are integer negatives of each other. Undefined at 0
  /// is what an unset field reads as, and BuySell below uses the same sign pattern.
  /// </summary>
  public enum BidOffer {
    [pbr::OriginalName("BID_OFFER_UNDEFINED")] Undefined = 0,
    [pbr::OriginalName("BID_OFFER_BID")] Bid = 1,
    [pbr::OriginalName("BID_OFFER_OFFER")] Offer = -1,
  }
  /// <summary>
  /// None at 0 is what an unset indicator reads as, and the other two members are 1 and 2.
  /// </summary>
  public enum AvgPriceIndicatorType {
    [pbr::OriginalName("AVG_PRICE_INDICATOR_TYPE_NONE")] None = 0,
    [pbr::OriginalName("AVG_PRICE_INDICATOR_TYPE_AVERAGE_PRICE_GROUP")] AveragePriceGroup = 1,
    [pbr::OriginalName("AVG_PRICE_INDICATOR_TYPE_NOTIONAL_VALUE_AVERAGE")] NotionalValueAverage = 2,
  }
  
  /// <summary>
  /// The 59 members are numbered from 0 to 58 without gaps. Undefined (0) and None (1) are
  /// distinct, so an unset field reads as Undefined, while None has to be sent explicitly as 1.
  /// </summary>
  public enum AccountCode {
    [pbr::OriginalName("ACCOUNT_CODE_UNDEFINED")] Undefined = 0,
    [pbr::OriginalName("ACCOUNT_CODE_NONE")] None = 1,
    [pbr::OriginalName("ACCOUNT_CODE_GIVE_UP_TO_SINGLE_FIRM")] GiveUpToSingleFirm = 2,
    [pbr::OriginalName("ACCOUNT_CODE_GIVE_UP_TO_MULTIPLE_FIRMS")] GiveUpToMultipleFirms = 3,
    [pbr::OriginalName("ACCOUNT_CODE_MARKET_MAKER")] MarketMaker = 4,
    [pbr::OriginalName("ACCOUNT_CODE_AGENT_A1")] AgentA1 = 5,
    [pbr::OriginalName("ACCOUNT_CODE_GIVE_UP_G1")] GiveUpG1 = 6,
    [pbr::OriginalName("ACCOUNT_CODE_GIVE_UP_G2")] GiveUpG2 = 7,
    [pbr::OriginalName("ACCOUNT_CODE_MARKET_MAKER_M1")] MarketMakerM1 = 8,
    [pbr::OriginalName("ACCOUNT_CODE_MARKET_MAKER_M2")] MarketMakerM2 = 9,
    [pbr::OriginalName("ACCOUNT_CODE_PROPRIETARY_P1")] ProprietaryP1 = 10,
    [pbr::OriginalName("ACCOUNT_CODE_PROPRIETARY_P2")] ProprietaryP2 = 11,
    [pbr::OriginalName("ACCOUNT_CODE_SEGREGATED")] Segregated = 12,
    [pbr::OriginalName("ACCOUNT_CODE_NON_SEGREGATED")] NonSegregated = 13,
    [pbr::OriginalName("ACCOUNT_CODE_HOUSE")] House = 14,
    [pbr::OriginalName("ACCOUNT_CODE_LOCAL")] Local = 15,
    [pbr::OriginalName("ACCOUNT_CODE_DEFAULT")] Default = 16,
    [pbr::OriginalName("ACCOUNT_CODE_ALLOCATED")] Allocated = 17,
    [pbr::OriginalName("ACCOUNT_CODE_SPLIT")] Split = 18,
    [pbr::OriginalName("ACCOUNT_CODE_UNASSIGNED")] Unassigned = 19,
    [pbr::OriginalName("ACCOUNT_CODE_GAS_ASSOCIATE")] GasAssociate = 20,
    [pbr::OriginalName("ACCOUNT_CODE_CUSTOMER")] Customer = 21,
    [pbr::OriginalName("ACCOUNT_CODE_US_CUSTOMER_FUTURES")] UsCustomerFutures = 22,
    [pbr::OriginalName("ACCOUNT_CODE_US_CUSTOMER_SWAPS")] UsCustomerSwaps = 23,
    [pbr::OriginalName("ACCOUNT_CODE_US_CUSTOMER_FBOT")] UsCustomerFbot = 24,
    [pbr::OriginalName("ACCOUNT_CODE_FIRM")] Firm = 25,
    [pbr::OriginalName("ACCOUNT_CODE_MEMBER_CUSTOMER_SEGREGATED_ACCOUNT")] MemberCustomerSegregatedAccount = 26,
    [pbr::OriginalName("ACCOUNT_CODE_MEMBER_HOUSE_ACCOUNT")] MemberHouseAccount = 27,
    [pbr::OriginalName("ACCOUNT_CODE_MEMBER_SIPC_PROTECTED_ACCOUNT")] MemberSipcProtectedAccount = 28,
    [pbr::OriginalName("ACCOUNT_CODE_USER_PROXY_FOR_TRADER_CUSTOMER_SEGREGATED_ACCOUNT")] UserProxyForTraderCustomerSegregatedAccount = 29,
    [pbr::OriginalName("ACCOUNT_CODE_USER_PROXY_FOR_TRADER_HOUSE_ACCOUNT")] UserProxyForTraderHouseAccount = 30,
    [pbr::OriginalName("ACCOUNT_CODE_USER_PROXY_FOR_TRADER_SIPC_PROTECTED_ACCOUNT")] UserProxyForTraderSipcProtectedAccount = 31,
    [pbr::OriginalName("ACCOUNT_CODE_NON_MEMBER_HOUSE_ACCOUNT")] NonMemberHouseAccount = 32,
    [pbr::OriginalName("ACCOUNT_CODE_NON_MEMBER_SIPC_PROTECTED_ACCOUNT")] NonMemberSipcProtectedAccount = 33,
    [pbr::OriginalName("ACCOUNT_CODE_CUSTOMER_FLOOR_BROKER_WORKSTATION")] CustomerFloorBrokerWorkstation = 34,
    [pbr::OriginalName("ACCOUNT_CODE_AGENT_A2")] AgentA2 = 35,
    [pbr::OriginalName("ACCOUNT_CODE_AGENT_A3")] AgentA3 = 36,
    [pbr::OriginalName("ACCOUNT_CODE_AGENT_A4")] AgentA4 = 37,
    [pbr::OriginalName("ACCOUNT_CODE_AGENT_A5")] AgentA5 = 38,
    [pbr::OriginalName("ACCOUNT_CODE_AGENT_A6")] AgentA6 = 39,
    [pbr::OriginalName("ACCOUNT_CODE_AGENT_A7")] AgentA7 = 40,
    [pbr::OriginalName("ACCOUNT_CODE_AGENT_A8")] AgentA8 = 41,
    [pbr::OriginalName("ACCOUNT_CODE_AGENT_A9")] AgentA9 = 42,
    [pbr::OriginalName("ACCOUNT_CODE_CLIENT_SEGREGATED_E")] ClientSegregatedE = 43,
    [pbr::OriginalName("ACCOUNT_CODE_CLIENT_SEGREGATED_K")] ClientSegregatedK = 44,
    [pbr::OriginalName("ACCOUNT_CODE_CLIENT_SEGREGATED_R")] ClientSegregatedR = 45,
    [pbr::OriginalName("ACCOUNT_CODE_SEGREGATED_T")] SegregatedT = 46,
    /// <summary>
    /// The four gross and two net indirect-clearing members occupy the contiguous values 47 to 52.
    /// </summary>
    [pbr::OriginalName("ACCOUNT_CODE_INDIRECT_CLEARING_GROSS_ISOC_CASS")] IndirectClearingGrossIsocCass = 47,
    [pbr::OriginalName("ACCOUNT_CODE_INDIRECT_CLEARING_GROSS_ISOC_TTFCA")] IndirectClearingGrossIsocTtfca = 48,
    [pbr::OriginalName("ACCOUNT_CODE_INDIRECT_CLEARING_GROSS_CASS")] IndirectClearingGrossCass = 49,
    [pbr::OriginalName("ACCOUNT_CODE_INDIRECT_CLEARING_GROSS_TTFCA")] IndirectClearingGrossTtfca = 50,
    [pbr::OriginalName("ACCOUNT_CODE_INDIRECT_CLEARING_NET_CASS")] IndirectClearingNetCass = 51,
    [pbr::OriginalName("ACCOUNT_CODE_INDIRECT_CLEARING_NETS_TTFCA")] IndirectClearingNetsTtfca = 52,
    [pbr::OriginalName("ACCOUNT_CODE_RO")] Ro = 53,
    [pbr::OriginalName("ACCOUNT_CODE_LIQUIDITY_PROVIDER")] LiquidityProvider = 54,
    [pbr::OriginalName("ACCOUNT_CODE_RELATED_PARTY")] RelatedParty = 55,
    [pbr::OriginalName("ACCOUNT_CODE_STRUCTURED_PRODUCT_MARKET_MAKER")] StructuredProductMarketMaker = 56,
    [pbr::OriginalName("ACCOUNT_CODE_OMEGA_CLIENT")] OmegaClient = 57,
    [pbr::OriginalName("ACCOUNT_CODE_CERES_CLIENT")] CeresClient = 58,
  }
  /// <summary>
  /// Immediate is 0, so an unset ActivationType reads as Immediate, while Undefined is -1 and has
  /// to be set on purpose.
  /// </summary>
  public enum ActivationType {
    [pbr::OriginalName("ACTIVATION_TYPE_IMMEDIATE")] Immediate = 0,
    [pbr::OriginalName("ACTIVATION_TYPE_HOLD")] Hold = 1,
    [pbr::OriginalName("ACTIVATION_TYPE_TRIGGERED")] Triggered = 2,
    [pbr::OriginalName("ACTIVATION_TYPE_AT_OR_AFTER_TIME")] AtOrAfterTime = 3,
    [pbr::OriginalName("ACTIVATION_TYPE_AT_OR_ABOVE_TRADE_TICKS")] AtOrAboveTradeTicks = 4,
    [pbr::OriginalName("ACTIVATION_TYPE_AT_OR_BELOW_TRADE_TICKS")] AtOrBelowTradeTicks = 5,
    [pbr::OriginalName("ACTIVATION_TYPE_ON_MARKET_MODE")] OnMarketMode = 6,
    /// <summary>
    /// The triggered variants sit at no fixed offset from their plain forms. AtOrAfterTime 3
    /// becomes 7 and OnMarketMode 6 becomes 10 (offset 4), Queue 11 becomes TriggeredQueue 12
    /// (offset 1), and AtOrAboveTicks 14 becomes 16 (offset 2). Converting between the two forms
    /// therefore needs an explicit mapping, not arithmetic.
    /// </summary>
    [pbr::OriginalName("ACTIVATION_TYPE_TRIGGERED_AT_OR_AFTER_TIME")] TriggeredAtOrAfterTime = 7,
    [pbr::OriginalName("ACTIVATION_TYPE_TRIGGERED_AT_OR_ABOVE_TRADE_TICKS")] TriggeredAtOrAboveTradeTicks = 8,
    [pbr::OriginalName("ACTIVATION_TYPE_TRIGGERED_AT_OR_BELOW_TRADE_TICKS")] TriggeredAtOrBelowTradeTicks = 9,
    [pbr::OriginalName("ACTIVATION_TYPE_TRIGGERED_ON_MARKET_MODE")] TriggeredOnMarketMode = 10,
    [pbr::OriginalName("ACTIVATION_TYPE_QUEUE")] Queue = 11,
    [pbr::OriginalName("ACTIVATION_TYPE_TRIGGERED_QUEUE")] TriggeredQueue = 12,
    [pbr::OriginalName("ACTIVATION_TYPE_PIT_FILLED_QUEUE")] PitFilledQueue = 13,
    [pbr::OriginalName("ACTIVATION_TYPE_AT_OR_ABOVE_TICKS")] AtOrAboveTicks = 14,
    [pbr::OriginalName("ACTIVATION_TYPE_AT_OR_BELOW_TICKS")] AtOrBelowTicks = 15,
    [pbr::OriginalName("ACTIVATION_TYPE_TRIGGERED_AT_OR_ABOVE_TICKS")] TriggeredAtOrAboveTicks = 16,
    [pbr::OriginalName("ACTIVATION_TYPE_TRIGGERED_AT_OR_BELOW_TICKS")] TriggeredAtOrBelowTicks = 17,
    /// <summary>
    /// MarketOnClose at 18 is the highest value. The members cover 0 to 18, and Undefined lies
    /// outside that range at -1.
    /// </summary>
    [pbr::OriginalName("ACTIVATION_TYPE_MARKET_ON_CLOSE")] MarketOnClose = 18,
    [pbr::OriginalName("ACTIVATION_TYPE_UNDEFINED")] Undefined = -1,
  }
  /// <summary>
  /// Only four values are named (0, 1, 10 and 255), yet any int casts to DepthLevels. For example,
  /// (DepthLevels)5 is a valid value with no member, and Enum.IsDefined returns false for it.
  /// </summary>
  public enum DepthLevels {
    [pbr::OriginalName("DEPTH_LEVELS_UNDEFINED")] Undefined = 0,
    [pbr::OriginalName("DEPTH_LEVELS_BEST_ONLY")] BestOnly = 1,
    [pbr::OriginalName("DEPTH_LEVELS_NORMAL")] Normal = 10,
    [pbr::OriginalName("DEPTH_LEVELS_ALL")] All = 255,
  }
  /// <summary>
  /// The values run from 0 to 8 without gaps but do not follow the order of the names: FastTrade
  /// and TradeOnly come after All at 7 and 8. A range test such as value &gt;= All also matches
  /// them, so compare by equality.
  /// </summary>
  public enum DepthBuffer {
    [pbr::OriginalName("DEPTH_BUFFER_NO_SUBSCRIPTION")] NoSubscription = 0,
    [pbr::OriginalName("DEPTH_BUFFER_SLOW_TRADE")] SlowTrade = 1,
    [pbr::OriginalName("DEPTH_BUFFER_SMART_TRADE")] SmartTrade = 2,
    [pbr::OriginalName("DEPTH_BUFFER_SLOW_SMART")] SlowSmart = 3,
    [pbr::OriginalName("DEPTH_BUFFER_SMART")] Smart = 4,
    [pbr::OriginalName("DEPTH_BUFFER_FAST_SMART")] FastSmart = 5,
    [pbr::OriginalName("DEPTH_BUFFER_ALL")] All = 6,
    [pbr::OriginalName("DEPTH_BUFFER_FAST_TRADE")] FastTrade = 7,
    [pbr::OriginalName("DEPTH_BUFFER_TRADE_ONLY")] TradeOnly = 8,
  }
  public enum AccountMarginType {
    /// <summary>
    /// Spec is 0, so an unset margin type reads as Spec and equally as UsePlatform, since the two
    /// share that value.
    /// </summary>
    [pbr::OriginalName("ACCOUNT_MARGIN_TYPE_SPEC")] Spec = 0,
    // The zero value under the name AccountDetails.cs gives it.
    [pbr::OriginalName("ACCOUNT_MARGIN_TYPE_SPEC", PreferredAlias = false)] UsePlatform = 0,
    [pbr::OriginalName("ACCOUNT_MARGIN_TYPE_HEDGE_OR_MEMBER")] HedgeOrMember = 1,
    [pbr::OriginalName("ACCOUNT_MARGIN_TYPE_FIRM_OR_ACCOUNT")] FirmOrAccount = 2,
  }
  /// <summary>
  /// None at 0 is the unset default, and the liquidation-related members occupy 3 to 6.
  /// </summary>
  public enum ContractRiskStatus {
    [pbr::OriginalName("CONTRACT_RISK_STATUS_NONE")] None = 0,
    [pbr::OriginalName("CONTRACT_RISK_STATUS_DAY_TRADING")] DayTrading = 1,
    [pbr::OriginalName("CONTRACT_RISK_STATUS_ALERTING")] Alerting = 2,
    [pbr::OriginalName("CONTRACT_RISK_STATUS_LIQUIDATION")] Liquidation = 3,
    [pbr::OriginalName("CONTRACT_RISK_STATUS_LIQUIDATION_WAITING")] LiquidationWaiting = 4,
    [pbr::OriginalName("CONTRACT_RISK_STATUS_BLOCK_EXPIRATION_LIQUIDATION")] BlockExpirationLiquidation = 5,
    [pbr::OriginalName("CONTRACT_RISK_STATUS_PRICE_LIMIT_LIQUIDATION")] PriceLimitLiquidation = 6,
  }
  /// <summary>
  /// Manual is 0 and is therefore what an unset ApplicationType reads as.
  /// </summary>
  public enum ApplicationType {
    [pbr::OriginalName("APPLICATION_TYPE_MANUAL")] Manual = 0,
    [pbr::OriginalName("APPLICATION_TYPE_ATS")] Ats = 1,
    [pbr::OriginalName("APPLICATION_TYPE_PROFESSIONAL")] Professional = 2,
    [pbr::OriginalName("APPLICATION_TYPE_NON_PROFESSIONAL")] NonProfessional = 3,
    [pbr::OriginalName("APPLICATION_TYPE_TRADE_DESK")] TradeDesk = 4,
    [pbr::OriginalName("APPLICATION_TYPE_WALLBOARD")] Wallboard = 5,
    [pbr::OriginalName("APPLICATION_TYPE_SUB_VENDOR")] SubVendor = 6,
    [pbr::OriginalName("APPLICATION_TYPE_ATS_DISPLAY")] AtsDisplay = 7,
    [pbr::OriginalName("APPLICATION_TYPE_FINANCIAL_PROFESSIONAL")] FinancialProfessional = 8,
  }
  /// <summary>
  /// Undefined (0) is what an unset field reads as, while None is -1, so the two are different
  /// states and None must be set explicitly.
  /// </summary>
  public enum CTI {
    [pbr::OriginalName("CTI_UNDEFINED")] Undefined = 0,
    [pbr::OriginalName("CTI_MEMBER")] Member = 1,
    [pbr::OriginalName("CTI_PROPRIETARY")] Proprietary = 2,
    [pbr::OriginalName("CTI_BROKER_MEMBER")] BrokerMember = 3,
    [pbr::OriginalName("CTI_BROKER_CUSTOMER")] BrokerCustomer = 4,
    [pbr::OriginalName("CTI_NONE")] None = -1,
  }
  /// <summary>
  /// None at 0 is the unset default, and the values run without gaps to Other at 6.
  /// </summary>
  public enum CustOrderHandlingInstType {
    [pbr::OriginalName("CUST_ORDER_HANDLING_INST_TYPE_NONE")] None = 0,
    [pbr::OriginalName("CUST_ORDER_HANDLING_INST_TYPE_DESK")] Desk = 1,
    [pbr::OriginalName("CUST_ORDER_HANDLING_INST_TYPE_ELECTRONIC")] Electronic = 2,
    [pbr::OriginalName("CUST_ORDER_HANDLING_INST_TYPE_VENDOR_PROVIDED_PLATFORM")] VendorProvidedPlatform = 3,
    [pbr::OriginalName("CUST_ORDER_HANDLING_INST_TYPE_SPONSORED_ACCESS_VIA_API_OR_FIX")] SponsoredAccessViaApiOrFix = 4,
    [pbr::OriginalName("CUST_ORDER_HANDLING_INST_TYPE_PREMIUM_ALGO_TRADING_PROVIDER")] PremiumAlgoTradingProvider = 5,
    [pbr::OriginalName("CUST_ORDER_HANDLING_INST_TYPE_OTHER")] Other = 6,
  }
  /// <summary>
  /// This is the wire counterpart of ValvatixSymbolType; Any is -1 here but 11 there.
  /// </summary>
  public enum ContractType {
    [pbr::OriginalName("CONTRACT_TYPE_UNKNOWN")] Unknown = 0,
    [pbr::OriginalName("CONTRACT_TYPE_OPTION")] Option = 1,
    [pbr::OriginalName("CONTRACT_TYPE_OPTION_CALL")] OptionCall = 2,
    [pbr::OriginalName("CONTRACT_TYPE_OPTION_PUT")] OptionPut = 3,
    [pbr::OriginalName("CONTRACT_TYPE_STOCK")] Stock = 4,
    [pbr::OriginalName("CONTRACT_TYPE_FUTURE")] Future = 5,
    [pbr::OriginalName("CONTRACT_TYPE_INDEX")] Index = 6,
    [pbr::OriginalName("CONTRACT_TYPE_SYNTHETIC")] Synthetic = 7,
    [pbr::OriginalName("CONTRACT_TYPE_BINARY_OPTION")] BinaryOption = 8,
    /// <summary>
    /// ValvatixSymbolType's UDS and FXSpot appear here as Uds and FxSpot, so a case-sensitive
    /// Enum.Parse from one enum's name to the other fails for those two unless ignoreCase is set.
    /// For Unknown through FxSpot (0 to 10) the integers match, so a cast carries the value across.
    /// </summary>
    [pbr::OriginalName("CONTRACT_TYPE_UDS")] Uds = 9,
    [pbr::OriginalName("CONTRACT_TYPE_FX_SPOT")] FxSpot = 10,
    [pbr::OriginalName("CONTRACT_TYPE_ANY")] Any = -1,
  }
  /// <summary>
  /// Buy is 1 and Sell is -1, so (int)side is +1 or -1 and (int)BuySell.Sell == -(int)BuySell.Buy.
  /// Undefined at 0 remains the value of an unset field.
  /// </summary>
  public enum BuySell {
    [pbr::OriginalName("BUY_SELL_UNDEFINED")] Undefined = 0,
    [pbr::OriginalName("BUY_SELL_BUY")] Buy = 1,
    [pbr::OriginalName("BUY_SELL_SELL")] Sell = -1,
  }
  /// <summary>
  /// ExecutionPrice is 0, so it applies whenever the field is unset.
  /// </summary>
  public enum ClearingTradePriceType {
    [pbr::OriginalName("CLEARING_TRADE_PRICE_TYPE_EXECUTION_PRICE")] ExecutionPrice = 0,
    [pbr::OriginalName("CLEARING_TRADE_PRICE_TYPE_ALTERNATE_CLEARING_PRICE")] AlternateClearingPrice = 1,
  }
  /// <summary>
  /// Disabled is 0, so a message that omits this field reads as Disabled rather than Enabled.
  /// </summary>
  public enum AccountEnabled {
    [pbr::OriginalName("ACCOUNT_ENABLED_DISABLED")] Disabled = 0,
    [pbr::OriginalName("ACCOUNT_ENABLED_ENABLED")] Enabled = 1,
    [pbr::OriginalName("ACCOUNT_ENABLED_BACK_OFFICE_ONLY")] BackOfficeOnly = 2,
    [pbr::OriginalName("ACCOUNT_ENABLED_PIT_TRADE_ONLY")] PitTradeOnly = 3,
  }
  /// <summary>
  /// Unknown at 0 is the unset default, and the values run without gaps to LossLimitExceeded at 9.
  /// </summary>
  public enum AccountStatus {
    [pbr::OriginalName("ACCOUNT_STATUS_UNKNOWN")] Unknown = 0,
    [pbr::OriginalName("ACCOUNT_STATUS_BLOCKED")] Blocked = 1,
    [pbr::OriginalName("ACCOUNT_STATUS_OK")] Ok = 2,
    [pbr::OriginalName("ACCOUNT_STATUS_UNRESTRICTED")] Unrestricted = 3,
    [pbr::OriginalName("ACCOUNT_STATUS_DELETED")] Deleted = 4,
    [pbr::OriginalName("ACCOUNT_STATUS_DISABLED")] Disabled = 5,
    [pbr::OriginalName("ACCOUNT_STATUS_OUTSIDE_ACTIVE_TIME")] OutsideActiveTime = 6,
    [pbr::OriginalName("ACCOUNT_STATUS_NOT_ACCESSIBLE")] NotAccessible = 7,
    [pbr::OriginalName("ACCOUNT_STATUS_PIT_TRADE_ONLY")] PitTradeOnly = 8,
    [pbr::OriginalName("ACCOUNT_STATUS_LOSS_LIMIT_EXCEEDED")] LossLimitExceeded = 9,
  }
  /// <summary>
  /// No member has the value 1: None is 0 and AllUpdates is 2, so (AccountSubscribeType)1 is a
  /// value without a name.
  /// </summary>
  public enum AccountSubscribeType {
    [pbr::OriginalName("ACCOUNT_SUBSCRIBE_TYPE_NONE")] None = 0,
    [pbr::OriginalName("ACCOUNT_SUBSCRIBE_TYPE_ALL_UPDATES")] AllUpdates = 2,
  }
  /// <summary>
  /// Undefined at 0 is what an unset billing fee reads as, and the other members run from 1 to 5.
  /// </summary>
  public enum BillingFee {
    [pbr::OriginalName("BILLING_FEE_UNDEFINED")] Undefined = 0,
    [pbr::OriginalName("BILLING_FEE_CUSTOMER")] Customer = 1,
    [pbr::OriginalName("BILLING_FEE_EQUITY_MEMBER")] EquityMember = 2,
    [pbr::OriginalName("BILLING_FEE_FIRM_106HJ")] Firm106Hj = 3,
    [pbr::OriginalName("BILLING_FEE_LESSEE_106F_EMPLOYEE")] Lessee106FEmployee = 4,
    [pbr::OriginalName("BILLING_FEE_CBOE_MEMBER")] CboeMember = 5,
  }
  #endregion
}

#endregion Designer generated code
