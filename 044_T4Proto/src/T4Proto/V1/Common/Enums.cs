/*
 * Declares the protobuf enum types shared under T4Proto.V1.Common, plus a static holder that
 * builds the protobuf file descriptor describing them. Each member carries its protobuf name in an
 * OriginalName attribute. Google.Protobuf reflection and JSON use that attribute instead of the C#
 * identifier, while the binary wire carries only the integer. Renaming a C# member therefore
 * changes neither JSON nor wire data, but changing a number or an OriginalName string does. The
 * descriptor is built once, on first use of EnumsReflection. The static constructor joins the
 * StringTable parts in order, Base64-decodes them and passes the bytes to
 * FileDescriptor.FromGeneratedCode together with the CLR enum types listed in declaration order.
 */
#pragma warning disable 1591, 0612, 3021, 8981
#region Designer generated code

using pb = global::Google.Protobuf;
using pbc = global::Google.Protobuf.Collections;
using pbr = global::Google.Protobuf.Reflection;
using scg = global::System.Collections.Generic;
using protectedStrings = global::StringProtection.StringTable;
#region Enums
namespace T4Proto.V1.Common {

  /// <summary>---------------------- 枚舉（IntEnum） ----------------------</summary>
  public enum LoginResult {
    /// <summary>
    /// Success has the value 0. A LoginResult that was never assigned, including
    /// default(LoginResult) or a zeroed field, therefore reads as Success. The number alone cannot
    /// tell such a value from a success that was actually reported.
    /// </summary>
    [pbr::OriginalName("Success")] Success = 0,
    /// <summary>
    /// Values run without gaps from 0 to 84. An integer outside that range still fits in a
    /// LoginResult variable but matches no named member. Enum.IsDefined returns false for it, and
    /// ToString prints the bare number, for example "85".
    /// </summary>
    [pbr::OriginalName("NetworkError")] NetworkError = 1,
    [pbr::OriginalName("ServerError")] ServerError = 2,
    [pbr::OriginalName("SigIncorrectPassword")] SigIncorrectPassword = 3,
    [pbr::OriginalName("SigTradingClosedYourCashBalanceIsEqualTo")] SigTradingClosedYourCashBalanceIsEqualTo = 4,
    [pbr::OriginalName("SigMidWeekClosureUntil")] SigMidWeekClosureUntil = 5,
    [pbr::OriginalName("SigClosedForWeekendUntil")] SigClosedForWeekendUntil = 6,
    [pbr::OriginalName("SigHolidayClosed")] SigHolidayClosed = 7,
    [pbr::OriginalName("SigRestrictedCountry")] SigRestrictedCountry = 8,
    [pbr::OriginalName("SigUnknownServerSide")] SigUnknownServerSide = 9,
    [pbr::OriginalName("SigWeLostConnectivity")] SigWeLostConnectivity = 10,
    [pbr::OriginalName("SigInvalidLogin")] SigInvalidLogin = 11,
    [pbr::OriginalName("SigUnknown")] SigUnknown = 12,
    [pbr::OriginalName("SigTradingDisabledTryAgainIn")] SigTradingDisabledTryAgainIn = 13,
    /// <summary>
    /// Any member added between existing ones must not reuse a number already in service. The wire
    /// carries only the integer, so a reused number would be read as the other member by any peer
    /// that still uses the old numbering.
    /// </summary>
    [pbr::OriginalName("SigNoActiveAccountsRunningOnThe")] SigNoActiveAccountsRunningOnThe = 14,
    [pbr::OriginalName("SigExpiredAccountPleaseDialingSomeOne")] SigExpiredAccountPleaseDialingSomeOne = 15,
    [pbr::OriginalName("SigYourAccountIsBlocked")] SigYourAccountIsBlocked = 16,
    [pbr::OriginalName("SigYourAccountIsSuspended")] SigYourAccountIsSuspended = 17,
    [pbr::OriginalName("SigYourAccountStatusIsNotActive")] SigYourAccountStatusIsNotActive = 18,
    [pbr::OriginalName("SigYourComputerTimeZoneIsIncorrect")] SigYourComputerTimeZoneIsIncorrect = 19,
    [pbr::OriginalName("SigNotAllowedToDoDriveThruActions")] SigNotAllowedToDoDriveThruActions = 20,
    [pbr::OriginalName("SigYourAccKidMissingOrCorrupted")] SigYourAccKidMissingOrCorrupted = 21,
    [pbr::OriginalName("SigYourClientApplicationNotifiedMeThat")] SigYourClientApplicationNotifiedMeThat = 22,
    [pbr::OriginalName("SigYouAreNotAllowedToChangeTheSubscribeScope")] SigYouAreNotAllowedToChangeTheSubscribeScope = 23,
    [pbr::OriginalName("SigPasswordChangeRequired")] SigPasswordChangeRequired = 24,
    [pbr::OriginalName("SigChangePasswordFailInvalidOldPassword")] SigChangePasswordFailInvalidOldPassword = 25,
    [pbr::OriginalName("SigChangePasswordFailNonMatchingPasswordPairs")] SigChangePasswordFailNonMatchingPasswordPairs = 26,
    [pbr::OriginalName("SigChangePasswordFailNonDistinctPassword")] SigChangePasswordFailNonDistinctPassword = 27,
    [pbr::OriginalName("SigChangePasswordFailPasswordPolicyVoilation")] SigChangePasswordFailPasswordPolicyVoilation = 28,
    /// <summary>
    /// The Sig...Login2Response... names are stored whole as OriginalName strings. JSON output for
    /// value 29 is that full protobuf name, and JSON input must match it exactly for the parser to
    /// map it back to 29.
    /// </summary>
    [pbr::OriginalName("SigLogin2ResponseWeakPasswordSecurityRiskChangePasswordRequested")] SigLogin2ResponseWeakPasswordSecurityRiskChangePasswordRequested = 29,
    [pbr::OriginalName("SigLogin2ResponseSoftAccountLockTooManyLoginAttempts")] SigLogin2ResponseSoftAccountLockTooManyLoginAttempts = 30,
    [pbr::OriginalName("SigLogin2ResponseLockedAllowedPasswordRetriesAttemptsExceeded")] SigLogin2ResponseLockedAllowedPasswordRetriesAttemptsExceeded = 31,
    [pbr::OriginalName("SigLogin2ResponseDoneChangePasswordFailedPasswordHashIdentical")] SigLogin2ResponseDoneChangePasswordFailedPasswordHashIdentical = 32,
    [pbr::OriginalName("SigLogin2ResponseDoneChangePasswordFailedPasswordLengthOutOfRange")] SigLogin2ResponseDoneChangePasswordFailedPasswordLengthOutOfRange = 33,
    [pbr::OriginalName("SigLogin2ResponseDoneChangePasswordFailedPasswordContainsBadCharacters")] SigLogin2ResponseDoneChangePasswordFailedPasswordContainsBadCharacters = 34,
    [pbr::OriginalName("SigLogin2ResponseDoneChangePasswordFailedPasswordTooSimple")] SigLogin2ResponseDoneChangePasswordFailedPasswordTooSimple = 35,
    [pbr::OriginalName("SigLogin2ResponseDoneChangePasswordFailedPasswordPreviouslyUsed")] SigLogin2ResponseDoneChangePasswordFailedPasswordPreviouslyUsed = 36,
    [pbr::OriginalName("SigSessionInvalidated")] SigSessionInvalidated = 37,
    [pbr::OriginalName("SigAlreadyLoggedIn")] SigAlreadyLoggedIn = 38,
    [pbr::OriginalName("SigAccountTemporarilyInactive")] SigAccountTemporarilyInactive = 39,
    [pbr::OriginalName("SigHijackedByAnotherSession")] SigHijackedByAnotherSession = 40,
    [pbr::OriginalName("SigServerFatalError")] SigServerFatalError = 41,
    [pbr::OriginalName("SigServerBusy")] SigServerBusy = 42,
    [pbr::OriginalName("SigMissingUdsSessionArguments")] SigMissingUdsSessionArguments = 43,
    [pbr::OriginalName("SigDuplicateSession")] SigDuplicateSession = 44,
    [pbr::OriginalName("SigInvalidUdsSessionArguments")] SigInvalidUdsSessionArguments = 45,
    [pbr::OriginalName("SigLoginTimeout")] SigLoginTimeout = 46,
    [pbr::OriginalName("SigPendingCommandSuspended")] SigPendingCommandSuspended = 47,
    [pbr::OriginalName("SigSessionDisabled")] SigSessionDisabled = 48,
    [pbr::OriginalName("SigMaintenance")] SigMaintenance = 49,
    /// <summary>
    /// The C# identifier ends in "ID" while the OriginalName ends in "Id". JSON and reflection use
    /// the "Id" spelling. Renaming the C# member affects only source code, but editing the
    /// attribute string changes what JSON writes and accepts.
    /// </summary>
    [pbr::OriginalName("SigRejectServiceBindingUserTypeNotAllowedFromSourceSameAsChannelSequenceId")] SigRejectServiceBindingUserTypeNotAllowedFromSourceSameAsChannelSequenceID = 50,
    [pbr::OriginalName("SigRejectServiceBindingOtherPendingLoginCommandExistsAlreadyForThisConnection")] SigRejectServiceBindingOtherPendingLoginCommandExistsAlreadyForThisConnection = 51,
    [pbr::OriginalName("SigRejectServiceBindingConnectedUserTypeMismatch")] SigRejectServiceBindingConnectedUserTypeMismatch = 52,
    [pbr::OriginalName("SigRejectServiceBindingFirstUserTypeIsLeftForGroup")] SigRejectServiceBindingFirstUserTypeIsLeftForGroup = 53,
    /// <summary>
    /// Same split as SigRejectServiceBindingUserTypeNotAllowedFromSourceSameAsChannelSequenceID:
    /// the C# name ends in "ID" and the protobuf name ends in "Id", so JSON text differs from the
    /// C# identifier.
    /// </summary>
    [pbr::OriginalName("SigRejectServiceBindingInvalidServiceBindingUserTypeForChannelSequenceId")] SigRejectServiceBindingInvalidServiceBindingUserTypeForChannelSequenceID = 54,
    [pbr::OriginalName("SigRejectServiceBindingMissingLicenseManagerForService")] SigRejectServiceBindingMissingLicenseManagerForService = 55,
    [pbr::OriginalName("SigRejectServiceBindingPrimaryNotAllowedOnApplicationCurrentlyOpened")] SigRejectServiceBindingPrimaryNotAllowedOnApplicationCurrentlyOpened = 56,
    [pbr::OriginalName("SigPreviousOpenedPageAbruptlyClosedWithOnServiceUnsubscribe")] SigPreviousOpenedPageAbruptlyClosedWithOnServiceUnsubscribe = 57,
    /// <summary>
    /// Also spelled "ID" in C# and "Id" in the OriginalName. Code that converts C# names to JSON
    /// strings by hand, instead of through the protobuf formatter, would produce text the protobuf
    /// parser does not match.
    /// </summary>
    [pbr::OriginalName("SigFirstResponseToRedirectedOrNewChannelSequenceId")] SigFirstResponseToRedirectedOrNewChannelSequenceID = 58,
    [pbr::OriginalName("SigInvalidConnectedToUserPleaseLoginAgain")] SigInvalidConnectedToUserPleaseLoginAgain = 59,
    [pbr::OriginalName("SigUpMsgRejectServiceBindingCurrentGroupUserTypeCommandIsNotAllowed")] SigUpMsgRejectServiceBindingCurrentGroupUserTypeCommandIsNotAllowed = 60,
    [pbr::OriginalName("SigUpMsgRejectServiceBindingInvalidAuthenticationOrUserGroupToken")] SigUpMsgRejectServiceBindingInvalidAuthenticationOrUserGroupToken = 61,
    [pbr::OriginalName("SigUpMsgRejectServiceBindingJustOneChannelIsAllowedPerSession")] SigUpMsgRejectServiceBindingJustOneChannelIsAllowedPerSession = 62,
    [pbr::OriginalName("SigUpMsgRejectServiceBindingDuplicateMainUserTypeAlreadyExistedForLicenceKiddWithSession")] SigUpMsgRejectServiceBindingDuplicateMainUserTypeAlreadyExistedForLicenceKiddWithSession = 63,
    [pbr::OriginalName("SigUpMsgRejectServiceBindingWrongMainUserType")] SigUpMsgRejectServiceBindingWrongMainUserType = 64,
    [pbr::OriginalName("SigPasswordChange2RequiredAgree")] SigPasswordChange2RequiredAgree = 65,
    [pbr::OriginalName("SigOnlyEgyptianResidentsAllowedPleaseContactOurSupportDesk")] SigOnlyEgyptianResidentsAllowedPleaseContactOurSupportDesk = 66,
    [pbr::OriginalName("SigOnlyInternalCallCenterUsageOrTestingUsers")] SigOnlyInternalCallCenterUsageOrTestingUsers = 67,
    [pbr::OriginalName("SigAccountBlocked")] SigAccountBlocked = 68,
    /// <summary>
    /// Uses the same "ID"/"Id" split as the other ChannelSequence members. Value 69 is what crosses
    /// the binary wire, whichever spelling is used.
    /// </summary>
    [pbr::OriginalName("SigInvalidApplicationTypeChannelSequenceId")] SigInvalidApplicationTypeChannelSequenceID = 69,
    [pbr::OriginalName("SigSessionSignInNotAllowedDisclaimerConsentRequired")] SigSessionSignInNotAllowedDisclaimerConsentRequired = 70,
    [pbr::OriginalName("SigWebApiLoginCredentialsNotValid")] SigWebApiLoginCredentialsNotValid = 71,
    [pbr::OriginalName("SigAccountAlreadyLoggedIn")] SigAccountAlreadyLoggedIn = 72,
    [pbr::OriginalName("SigThirdPartyEligbility")] SigThirdPartyEligbility = 73,
    [pbr::OriginalName("SigSignInFailedLoginAs")] SigSignInFailedLoginAs = 74,
    [pbr::OriginalName("SigGeneralCanNotConnectPleaseTryAgain")] SigGeneralCanNotConnectPleaseTryAgain = 75,
    [pbr::OriginalName("SigInvalidCurrency")] SigInvalidCurrency = 76,
    [pbr::OriginalName("SigTheService")] SigTheService = 77,
    [pbr::OriginalName("SigWaitingForRedirectLoginResponseBeforeCalling")] SigWaitingForRedirectLoginResponseBeforeCalling = 78,
    [pbr::OriginalName("SigWeLostConnectionToTheTradingApiGatewayTryToLogin")] SigWeLostConnectionToTheTradingApiGatewayTryToLogin = 79,
    [pbr::OriginalName("SigPasswordChangeRequested")] SigPasswordChangeRequested = 80,
    [pbr::OriginalName("SigRedirectRequestFromLoginProcess")] SigRedirectRequestFromLoginProcess = 81,
    [pbr::OriginalName("SigLoginFailedAfterRedirect")] SigLoginFailedAfterRedirect = 82,
    [pbr::OriginalName("SigInvalidTradingAccountCurrencyCurrencyOutOfBound")] SigInvalidTradingAccountCurrencyCurrencyOutOfBound = 83,
    /// <summary>
    /// SigMissingDisclaimer holds the highest value, 84. A result appended after it would take 85
    /// and must also appear in the descriptor bytes that EnumsReflection decodes. Otherwise
    /// reflection and JSON know nothing of the new name.
    /// </summary>
    [pbr::OriginalName("SigMissingDisclaimer")] SigMissingDisclaimer = 84,
  }

  /// <summary>--- T4Definitions.PriceFormat(Int) ---</summary>
  public enum PriceFormat {
    /// <summary>
    /// Default is 0, so a zeroed or unassigned PriceFormat reads as Default.
    /// </summary>
    [pbr::OriginalName("Default")] Default = 0,
    /// <summary>
    /// The C# identifier N32nd differs from the protobuf name "_32nd". JSON writes and parses
    /// "_32nd", and the same mapping applies to N64th and N128th below.
    /// </summary>
    [pbr::OriginalName("_32nd")] N32nd = 1,
    [pbr::OriginalName("_64th")] N64th = 2,
    [pbr::OriginalName("_128th")] N128th = 3,
    [pbr::OriginalName("YearlyBonds")] YearlyBonds = 4,
    /// <summary>
    /// EnumCount is 5, the number of members 0 through 4 above it. It stays a count only if it is
    /// renumbered whenever a member is inserted before it. It serializes like any other member, so
    /// a value of 5 can arrive on the wire.
    /// </summary>
    [pbr::OriginalName("EnumCount")] EnumCount = 5,
  }

  /// <summary>T4Definitions.AccountMode(Int)</summary>
  public enum AccountMode {
    /// <summary>
    /// JSON and reflection use the upper-case "PRACTICE" and "LIVE" from OriginalName, not the C#
    /// names Practice and Live. Practice is 0 and so is the default.
    /// </summary>
    [pbr::OriginalName("PRACTICE")] Practice = 0,
    [pbr::OriginalName("LIVE")] Live = 1,
  }

  /// <summary>T4Definitions.MarketMode(Int)</summary>
  public enum MarketMode {
    /// <summary>
    /// OpenMarket is 0 and is the value of a zeroed MarketMode. It is not UnknownMarket, even
    /// though UnknownMarket might be expected as the "no data" state.
    /// </summary>
    [pbr::OriginalName("OpenMarket")] OpenMarket = 0,
    [pbr::OriginalName("ClosedMarket")] ClosedMarket = 1,
    [pbr::OriginalName("AfterHourMarket")] AfterHourMarket = 2,
    /// <summary>
    /// EnumCount is 3, the number of members 0 through 2. UnknownMarket is below zero and not
    /// included, so looping from 0 while below EnumCount visits exactly OpenMarket, ClosedMarket
    /// and AfterHourMarket.
    /// </summary>
    [pbr::OriginalName("EnumCount")] EnumCount = 3,
    /// <summary>
    /// A negative enum value is legal in protobuf. On the binary wire, though, an int32 of -1 is
    /// sign-extended to a 10-byte varint, whereas values 0 to 127 take one byte.
    /// </summary>
    [pbr::OriginalName("UnknownMarket")] UnknownMarket = -1,
  }

  /// <summary>T4Definitions.DepthBuffer(Int)</summary>
  public enum DepthBuffer {
    /// <summary>
    /// Quote is 0 and is the default. DepthCount, 2, counts Quote and Depth.
    /// </summary>
    [pbr::OriginalName("Quote")] Quote = 0,
    [pbr::OriginalName("Depth")] Depth = 1,
    [pbr::OriginalName("DepthCount")] DepthCount = 2,
    /// <summary>
    /// Unknown is -1, so it lies outside the range 0 to DepthCount and is skipped by a loop that
    /// starts at 0. On the wire it costs 10 bytes as a sign-extended varint.
    /// </summary>
    [pbr::OriginalName("Unknown")] Unknown = -1,
  }

  /// <summary>T4Definitions.DepthLevels(Int)</summary>
  public enum DepthLevels {
    /// <summary>
    /// Each member's value equals the number in its name. For example, Level_5_F is 5, so casting a
    /// zero-based level index n with (DepthLevels)n yields the matching member for n from 0 to 32.
    /// </summary>
    [pbr::OriginalName("Level_0_A")] Level0A = 0,
    [pbr::OriginalName("Level_1_B")] Level1B = 1,
    [pbr::OriginalName("Level_2_C")] Level2C = 2,
    [pbr::OriginalName("Level_3_D")] Level3D = 3,
    [pbr::OriginalName("Level_4_E")] Level4E = 4,
    [pbr::OriginalName("Level_5_F")] Level5F = 5,
    [pbr::OriginalName("Level_6_G")] Level6G = 6,
    [pbr::OriginalName("Level_7_H")] Level7H = 7,
    [pbr::OriginalName("Level_8_I")] Level8I = 8,
    [pbr::OriginalName("Level_9_J")] Level9J = 9,
    [pbr::OriginalName("Level_10_K")] Level10K = 10,
    [pbr::OriginalName("Level_11_L")] Level11L = 11,
    [pbr::OriginalName("Level_12_M")] Level12M = 12,
    [pbr::OriginalName("Level_13_N")] Level13N = 13,
    [pbr::OriginalName("Level_14_O")] Level14O = 14,
    [pbr::OriginalName("Level_15_P")] Level15P = 15,
    [pbr::OriginalName("Level_16_Q")] Level16Q = 16,
    [pbr::OriginalName("Level_17_R")] Level17R = 17,
    [pbr::OriginalName("Level_18_S")] Level18S = 18,
    [pbr::OriginalName("Level_19_T")] Level19T = 19,
    [pbr::OriginalName("Level_20_U")] Level20U = 20,
    [pbr::OriginalName("Level_21_V")] Level21V = 21,
    [pbr::OriginalName("Level_22_W")] Level22W = 22,
    [pbr::OriginalName("Level_23_X")] Level23X = 23,
    [pbr::OriginalName("Level_24_Y")] Level24Y = 24,
    [pbr::OriginalName("Level_25_Z")] Level25Z = 25,
    /// <summary>
    /// From 26 on, the protobuf names end in doubled letters such as "AA". The C# names lower-case
    /// the second letter (Level26Aa), but JSON uses "Level_26_AA" exactly as in the attribute.
    /// </summary>
    [pbr::OriginalName("Level_26_AA")] Level26Aa = 26,
    [pbr::OriginalName("Level_27_BB")] Level27Bb = 27,
    [pbr::OriginalName("Level_28_CC")] Level28Cc = 28,
    [pbr::OriginalName("Level_29_DD")] Level29Dd = 29,
    [pbr::OriginalName("Level_30_EE")] Level30Ee = 30,
    [pbr::OriginalName("Level_31_FF")] Level31Ff = 31,
    [pbr::OriginalName("Level_32_GG")] Level32Gg = 32,
    /// <summary>
    /// LevelCount is 33, the count of Level0A through Level32Gg (values 0 to 32). A loop with i
    /// &lt; (int)DepthLevels.LevelCount therefore visits 33 levels, the last being 32.
    /// </summary>
    [pbr::OriginalName("LevelCount")] LevelCount = 33,
    /// <summary>
    /// Unknown is -1 and sits below Level0A, so index-based loops starting at 0 never reach it.
    /// Code that turns it into an array index would get -1.
    /// </summary>
    [pbr::OriginalName("Unknown")] Unknown = -1,
  }

  /// <summary>T4Definitions.BidOffer(Int)</summary>
  public enum BidOffer {
    /// <summary>
    /// Bid is 0 and is the default for an unassigned BidOffer.
    /// </summary>
    [pbr::OriginalName("Bid")] Bid = 0,
    [pbr::OriginalName("Offer")] Offer = 1,
    /// <summary>
    /// Both is 2 and is not the bitwise union of Bid and Offer: 0 | 1 gives 1, which is Offer.
    /// Tests must compare for equality with Both rather than mask bits.
    /// </summary>
    [pbr::OriginalName("Both")] Both = 2,
  }

  /// <summary>T4Definitions.MarketFlags2(Int)</summary>
  public enum MarketFlags2 {
    /// <summary>
    /// Each value is a distinct power of two, from 1 (2^0) up to 524288 (2^19) over 20 members, so
    /// several flags can be OR-ed into one integer. The enum has no [Flags] attribute. A
    /// combination such as 3 (FlagIsTradable | FlagIsNextTradeDateReset) prints as "3" and is not a
    /// defined member. No member is 0, so a zeroed value means no bit set and has no name.
    /// </summary>
    [pbr::OriginalName("FlagIsTradable")] FlagIsTradable = 1,
    [pbr::OriginalName("FlagIsNextTradeDateReset")] FlagIsNextTradeDateReset = 2,
    [pbr::OriginalName("Flag_CBBC_CallSoldOut")] FlagCbbcCallSoldOut = 4,
    [pbr::OriginalName("Flag_CBBC_PutSoldOut")] FlagCbbcPutSoldOut = 8,
    [pbr::OriginalName("FlagBuySellAllowed")] FlagBuySellAllowed = 16,
    /// <summary>
    /// Test a single flag with a mask, for example (value &amp; MarketFlags2.FlagBuyCloseOnly) !=
    /// 0. An equality check fails as soon as any other bit is also set, as in 32 | 1 = 33.
    /// </summary>
    [pbr::OriginalName("FlagBuyCloseOnly")] FlagBuyCloseOnly = 32,
    [pbr::OriginalName("FlagSellCloseOnly")] FlagSellCloseOnly = 64,
    [pbr::OriginalName("FlagIsLowCap")] FlagIsLowCap = 128,
    [pbr::OriginalName("FlagIsDefaultEtoro")] FlagIsDefaultEtoro = 256,
    [pbr::OriginalName("FlagIsHasReferenceMarketFeature")] FlagIsHasReferenceMarketFeature = 512,
    [pbr::OriginalName("FlagIsRemoteMarket")] FlagIsRemoteMarket = 1024,
    [pbr::OriginalName("FlagIsBetaMarket")] FlagIsBetaMarket = 2048,
    [pbr::OriginalName("FlagBrokerMarginData")] FlagBrokerMarginData = 4096,
    [pbr::OriginalName("FlagIsWhiteLabel")] FlagIsWhiteLabel = 8192,
    [pbr::OriginalName("FlagIsPrimaryMarket")] FlagIsPrimaryMarket = 16384,
    [pbr::OriginalName("FlagIsAlertsTradable")] FlagIsAlertsTradable = 32768,
    [pbr::OriginalName("FlagIsPriceAlertsTradable")] FlagIsPriceAlertsTradable = 65536,
    [pbr::OriginalName("FlagIsDisplayPriceAlert")] FlagIsDisplayPriceAlert = 131072,
    [pbr::OriginalName("FlagOnlyCloseByAlerts")] FlagOnlyCloseByAlerts = 262144,
    /// <summary>
    /// FlagIsMarketOpenOrderingEnabled is the highest bit, 1 &lt;&lt; 19. A further flag would take
    /// 1 &lt;&lt; 20 = 1048576. Positive int32 values leave room up to 1 &lt;&lt; 30, and 1
    /// &lt;&lt; 31 is negative in an int.
    /// </summary>
    [pbr::OriginalName("FlagIsMarketOpenOrderingEnabled")] FlagIsMarketOpenOrderingEnabled = 524288,
  }

  /// <summary>T4Definitions.ContractType(Int)</summary>
  public enum ContractType {
    /// <summary>
    /// Values run from 0 to 10, so MarketSp500MinPrice is the default. The C# names adjust letter
    /// case (for example ContractCfd for "ContractCFD"), and JSON keeps the attribute spelling.
    /// </summary>
    [pbr::OriginalName("MarketSP500MinPrice")] MarketSp500MinPrice = 0,
    [pbr::OriginalName("MarketCock100MinPrice")] MarketCock100MinPrice = 1,
    [pbr::OriginalName("ContractFixTermIndex")] ContractFixTermIndex = 2,
    [pbr::OriginalName("ContractCFD")] ContractCfd = 3,
    [pbr::OriginalName("ContractPerpetualDollarIndex")] ContractPerpetualDollarIndex = 4,
    [pbr::OriginalName("ContractCBBC")] ContractCbbc = 5,
    [pbr::OriginalName("ContractCFDOil")] ContractCfdOil = 6,
    [pbr::OriginalName("ContractCFDStramerIndex")] ContractCfdStramerIndex = 7,
    [pbr::OriginalName("ContractP4P")] ContractP4P = 8,
    [pbr::OriginalName("ContractOptionsLeg")] ContractOptionsLeg = 9,
    [pbr::OriginalName("ContractCfdInterest")] ContractCfdInterest = 10,
  }

  /// <summary>T4Definitions.MarketDataType(Int)</summary>
  public enum MarketDataType {
    /// <summary>
    /// JSON and reflection use "DELAYED" and "INSTANT". Delayed is 0, so a zeroed MarketDataType
    /// reads as Delayed.
    /// </summary>
    [pbr::OriginalName("DELAYED")] Delayed = 0,
    [pbr::OriginalName("INSTANT")] Instant = 1,
  }

  /// <summary>T4Definitions.StrategyType(Int)</summary>
  public enum StrategyType {
    /// <summary>
    /// Normal is 0 and is the default. Members are contiguous up to StrategyMaxIndex.
    /// </summary>
    [pbr::OriginalName("Normal")] Normal = 0,
    [pbr::OriginalName("AsyncClosing")] AsyncClosing = 1,
    [pbr::OriginalName("Simulative")] Simulative = 2,
    [pbr::OriginalName("PairsTrade")] PairsTrade = 3,
    [pbr::OriginalName("OcoClosing")] OcoClosing = 4,
    [pbr::OriginalName("LevelQuantity")] LevelQuantity = 5,
    [pbr::OriginalName("IfThenProposeOrderType")] IfThenProposeOrderType = 6,
    [pbr::OriginalName("AgentStwch")] AgentStwch = 7,
    [pbr::OriginalName("FastBuy")] FastBuy = 8,
    [pbr::OriginalName("Custom")] Custom = 9,
    /// <summary>
    /// StrategyMaxIndex is 10, the number of members 0 through 9 above it. It counts them only if
    /// it is moved up whenever a strategy is inserted before it.
    /// </summary>
    [pbr::OriginalName("StrategyMaxIndex")] StrategyMaxIndex = 10,
  }

  /// <summary>T4Definitions.ContractRiskStatus(Int)</summary>
  public enum ContractRiskStatus {
    /// <summary>
    /// ContractRiskStatus starts at 1 and no member is 0. A zeroed or default value therefore
    /// matches no name, and Enum.IsDefined returns false for it.
    /// </summary>
    [pbr::OriginalName("Enabled")] Enabled = 1,
    [pbr::OriginalName("CashOnly")] CashOnly = 2,
    [pbr::OriginalName("Disabled")] Disabled = 3,
    [pbr::OriginalName("Pending")] Pending = 4,
  }

  /// <summary>T4Definitions.AccountStatus(Int)</summary>
  public enum AccountStatus {
    /// <summary>
    /// AccountStatus runs from 0 to 8. Pending, Rejected and Referred are 6, 7 and 8 here but 7, 8
    /// and 9 in AccountEnabled. Casting through int maps AccountStatus.Pending (6) to
    /// AccountEnabled.TransferLiquidationProcess, so these enums must be converted by name.
    /// </summary>
    [pbr::OriginalName("Active")] Active = 0,
    [pbr::OriginalName("NotActive")] NotActive = 1,
    [pbr::OriginalName("Blocked")] Blocked = 2,
    [pbr::OriginalName("Suspended")] Suspended = 3,
    [pbr::OriginalName("SleepAccount")] SleepAccount = 4,
    [pbr::OriginalName("Closed")] Closed = 5,
    [pbr::OriginalName("Pending")] Pending = 6,
    [pbr::OriginalName("Rejected")] Rejected = 7,
    [pbr::OriginalName("Referred")] Referred = 8,
  }

  /// <summary>T4Definitions.AccountEnabled(Int)</summary>
  public enum AccountEnabled {
    /// <summary>
    /// Enabled is 0 and is the default. Several names here also exist in AccountStatus with
    /// different numbers, so values of the two enums must not be compared or cast as plain
    /// integers.
    /// </summary>
    [pbr::OriginalName("Enabled")] Enabled = 0,
    [pbr::OriginalName("EnabledLong")] EnabledLong = 1,
    [pbr::OriginalName("EnabledShort")] EnabledShort = 2,
    [pbr::OriginalName("Disabled")] Disabled = 3,
    [pbr::OriginalName("Transfer")] Transfer = 4,
    [pbr::OriginalName("CloseOnly")] CloseOnly = 5,
    [pbr::OriginalName("TransferLiquidationProcess")] TransferLiquidationProcess = 6,
    [pbr::OriginalName("Pending")] Pending = 7,
    [pbr::OriginalName("Rejected")] Rejected = 8,
    [pbr::OriginalName("Referred")] Referred = 9,
  }

  /// <summary>T4Definitions.AccountMarginType(Int)</summary>
  public enum AccountMarginType {
    /// <summary>
    /// Hedging is 0, so a zeroed AccountMarginType reads as Hedging.
    /// </summary>
    [pbr::OriginalName("Hedging")] Hedging = 0,
    [pbr::OriginalName("Pooling")] Pooling = 1,
  }

  /// <summary>T4Definitions.OrderChange(Int)</summary>
  public enum OrderChange {
    /// <summary>
    /// OrderChange uses powers of two (1, 2, 4) but has no [Flags] attribute and no member for 0. A
    /// combined value such as New | Cancel = 5 is not a defined member, and a default value of 0
    /// has no name.
    /// </summary>
    [pbr::OriginalName("New")] New = 1,
    [pbr::OriginalName("Modify")] Modify = 2,
    [pbr::OriginalName("Cancel")] Cancel = 4,
  }

  /// <summary>T4Definitions.OrderStatus(Int)</summary>
  public enum OrderStatus {
    /// <summary>
    /// Pending is 0, so a zeroed OrderStatus reads as Pending rather than as any terminal state.
    /// Values run without gaps from 0 to 7.
    /// </summary>
    [pbr::OriginalName("Pending")] Pending = 0,
    [pbr::OriginalName("Accepted")] Accepted = 1,
    [pbr::OriginalName("Filled")] Filled = 2,
    [pbr::OriginalName("Rejected")] Rejected = 3,
    [pbr::OriginalName("Zombie")] Zombie = 4,
    [pbr::OriginalName("ClientDeleted")] ClientDeleted = 5,
    [pbr::OriginalName("PartialDeleted")] PartialDeleted = 6,
    [pbr::OriginalName("SeverDeleted")] SeverDeleted = 7,
  }

  /// <summary>T4Definitions.ResponsePending(Int)</summary>
  public enum ResponsePending {
    /// <summary>
    /// None is 0 and is the default for an unassigned ResponsePending. The OrderLink enum also has
    /// a member named ResponsePending (7), which is unrelated in value.
    /// </summary>
    [pbr::OriginalName("None")] None = 0,
    [pbr::OriginalName("OpenPosition")] OpenPosition = 1,
    [pbr::OriginalName("ClosePosition")] ClosePosition = 2,
    [pbr::OriginalName("SystemActivation")] SystemActivation = 3,
    [pbr::OriginalName("ClosingViaOpenMarket")] ClosingViaOpenMarket = 4,
    [pbr::OriginalName("EntryOrderFilledClosingOrderPending")] EntryOrderFilledClosingOrderPending = 5,
  }

  /// <summary>T4Definitions.ActivationType(Int)</summary>
  public enum ActivationType {
    /// <summary>
    /// Flat is 0 and is the default ActivationType.
    /// </summary>
    [pbr::OriginalName("Flat")] Flat = 0,
    [pbr::OriginalName("Percentage")] Percentage = 1,
    [pbr::OriginalName("AtTheMoney")] AtTheMoney = 2,
  }

  /// <summary>T4Definitions.PriceType(Int)</summary>
  public enum PriceType {
    /// <summary>
    /// Market is 0, so a zeroed PriceType reads as Market. An unassigned price type is
    /// indistinguishable from an explicit market price.
    /// </summary>
    [pbr::OriginalName("Market")] Market = 0,
    [pbr::OriginalName("Limit")] Limit = 1,
    [pbr::OriginalName("StopLimit")] StopLimit = 2,
    [pbr::OriginalName("InstantLimit")] InstantLimit = 3,
    [pbr::OriginalName("Complex")] Complex = 4,
  }

  /// <summary>T4Definitions.TimeType(Int)</summary>
  public enum TimeType {
    /// <summary>
    /// JSON uses "GTC", "GTD" and "FOK" from OriginalName. Gtc is 0 and is the default.
    /// </summary>
    [pbr::OriginalName("GTC")] Gtc = 0,
    [pbr::OriginalName("GTD")] Gtd = 1,
    [pbr::OriginalName("FOK")] Fok = 2,
  }

  /// <summary>T4Definitions.ApplicationType(Int)</summary>
  public enum ApplicationType {
    /// <summary>
    /// Opex is 2 and Backend is 3 here, but PrimaryUserType has Backend at 1 and Opex at 5. Members
    /// with the same name carry different numbers in the two enums, so an int cast between them
    /// mislabels the value.
    /// </summary>
    [pbr::OriginalName("NewTrader")] NewTrader = 0,
    [pbr::OriginalName("SmartTrader")] SmartTrader = 1,
    [pbr::OriginalName("Opex")] Opex = 2,
    [pbr::OriginalName("Backend")] Backend = 3,
    [pbr::OriginalName("Tema")] Tema = 4,
    [pbr::OriginalName("Offline")] Offline = 5,
  }

  /// <summary>T4Definitions.BuySell(Int)</summary>
  public enum BuySell {
    /// <summary>
    /// Buy is 0 and Undefined is 2. A zeroed or unassigned BuySell therefore reads as Buy, not
    /// Undefined.
    /// </summary>
    [pbr::OriginalName("Buy")] Buy = 0,
    [pbr::OriginalName("Sell")] Sell = 1,
    [pbr::OriginalName("Undefined")] Undefined = 2,
  }

  /// <summary>T4Definitions.CTI(Int)</summary>
  public enum CTI {
    /// <summary>
    /// CTI starts at 1 and no member is 0. A default value matches no name, and Enum.IsDefined
    /// returns false for it.
    /// </summary>
    [pbr::OriginalName("Customer")] Customer = 1,
    [pbr::OriginalName("Broker")] Broker = 2,
    [pbr::OriginalName("Public")] Public = 3,
    [pbr::OriginalName("ElectronicMarketMaker")] ElectronicMarketMaker = 4,
    [pbr::OriginalName("NonVotingMemberShare")] NonVotingMemberShare = 5,
  }

  /// <summary>T4Definitions.Origin(Int)</summary>
  public enum Origin {
    /// <summary>
    /// Unknown is 0 and is the default. Values run without gaps from 0 to 41.
    /// </summary>
    [pbr::OriginalName("Unknown")] Unknown = 0,
    [pbr::OriginalName("Admin")] Admin = 1,
    [pbr::OriginalName("Customer")] Customer = 2,
    [pbr::OriginalName("Skipper")] Skipper = 3,
    [pbr::OriginalName("Adjustment")] Adjustment = 4,
    [pbr::OriginalName("Outright")] Outright = 5,
    [pbr::OriginalName("AutomaticUpkeep")] AutomaticUpkeep = 6,
    [pbr::OriginalName("Startup")] Startup = 7,
    [pbr::OriginalName("Synthetic")] Synthetic = 8,
    /// <summary>
    /// Dupe, DupeExisting, DupeNew and DupeAuto occupy 9 to 12 consecutively. Inserting a member
    /// among them shifts nothing else only if the new member takes an unused number rather than
    /// renumbering these.
    /// </summary>
    [pbr::OriginalName("Dupe")] Dupe = 9,
    [pbr::OriginalName("DupeExisting")] DupeExisting = 10,
    [pbr::OriginalName("DupeNew")] DupeNew = 11,
    [pbr::OriginalName("DupeAuto")] DupeAuto = 12,
    [pbr::OriginalName("Endday")] Endday = 13,
    [pbr::OriginalName("EnddayAutoclose")] EnddayAutoclose = 14,
    [pbr::OriginalName("EnddayResetLimit")] EnddayResetLimit = 15,
    [pbr::OriginalName("NightlyRecalc")] NightlyRecalc = 16,
    [pbr::OriginalName("Autoclose")] Autoclose = 17,
    [pbr::OriginalName("ForcedClosure")] ForcedClosure = 18,
    [pbr::OriginalName("Terminated")] Terminated = 19,
    [pbr::OriginalName("RiskClosureBounce")] RiskClosureBounce = 20,
    [pbr::OriginalName("RiskMatrix")] RiskMatrix = 21,
    [pbr::OriginalName("CorporateAction")] CorporateAction = 22,
    [pbr::OriginalName("StrikeWorthlessExpiration")] StrikeWorthlessExpiration = 23,
    [pbr::OriginalName("MoneynessExpiration")] MoneynessExpiration = 24,
    /// <summary>
    /// InterestFee is 25 here but 7 in AvgPriceIndicatorType, and DividendFee is 29 here but 15
    /// there. Identical names carry different numbers across enums.
    /// </summary>
    [pbr::OriginalName("InterestFee")] InterestFee = 25,
    [pbr::OriginalName("AutoModifyOrders")] AutoModifyOrders = 26,
    [pbr::OriginalName("InstantTrade")] InstantTrade = 27,
    [pbr::OriginalName("Assignment")] Assignment = 28,
    [pbr::OriginalName("DividendFee")] DividendFee = 29,
    [pbr::OriginalName("DueBill")] DueBill = 30,
    [pbr::OriginalName("OtcRating")] OtcRating = 31,
    [pbr::OriginalName("CashAdjust")] CashAdjust = 32,
    [pbr::OriginalName("CustomerClosing")] CustomerClosing = 33,
    [pbr::OriginalName("CustomerModify")] CustomerModify = 34,
    [pbr::OriginalName("CustomerOpening")] CustomerOpening = 35,
    [pbr::OriginalName("MarketWide")] MarketWide = 36,
    [pbr::OriginalName("OpenPositionDelete")] OpenPositionDelete = 37,
    /// <summary>
    /// TransferLiquidationProcess is 38 here but 6 in AccountEnabled, so the same name does not
    /// imply the same integer.
    /// </summary>
    [pbr::OriginalName("TransferLiquidationProcess")] TransferLiquidationProcess = 38,
    [pbr::OriginalName("PartiallyUnFilledClosing")] PartiallyUnFilledClosing = 39,
    [pbr::OriginalName("DividendCFD2STOCK")] DividendCfd2Stock = 40,
    /// <summary>
    /// EnumerationMaxItem is 41, the number of members 0 through 40 above it. A value of 41 still
    /// serializes and parses as this named member.
    /// </summary>
    [pbr::OriginalName("EnumerationMaxItem")] EnumerationMaxItem = 41,
  }

  /// <summary>T4Definitions.AccountCode(Int)</summary>
  public enum AccountCode {
    /// <summary>
    /// Real is 0, so a zeroed AccountCode reads as Real rather than Demo.
    /// </summary>
    [pbr::OriginalName("Real")] Real = 0,
    [pbr::OriginalName("Demo")] Demo = 1,
  }

  /// <summary>T4Definitions.OpenClose(Int)</summary>
  public enum OpenClose {
    /// <summary>
    /// InvalidOpenClose is -1. Like other negative enum values, it is written to the binary wire as
    /// a sign-extended 10-byte varint.
    /// </summary>
    [pbr::OriginalName("InvalidOpenClose")] InvalidOpenClose = -1,
    [pbr::OriginalName("Open")] Open = 0,
    [pbr::OriginalName("Close")] Close = 1,
    /// <summary>
    /// Min equals Open (0) and Max equals Close (1), so OpenClose.Min == OpenClose.Open is true. A
    /// switch cannot have case labels for both Open and Min, because C# reports a duplicate case.
    /// ToString on 0 may return either name, since Enum.ToString does not specify which name it
    /// picks when values repeat.
    /// </summary>
    [pbr::OriginalName("Min")] Min = 0,
    [pbr::OriginalName("Max")] Max = 1,
  }

  /// <summary>T4Definitions.CustOrderHandlingInstType(Int)</summary>
  public enum CustOrderHandlingInstType {
    /// <summary>
    /// Values start at 1, and no member is 0.
    /// </summary>
    [pbr::OriginalName("DiscretionaryWithUtmostIntegrity")] DiscretionaryWithUtmostIntegrity = 1,
    [pbr::OriginalName("NotHeldOrderAround")] NotHeldOrderAround = 2,
    [pbr::OriginalName("NotDiscretionaryExecution")] NotDiscretionaryExecution = 3,
    /// <summary>
    /// EnumerationMaxIndex is 4, one more than the highest member before it. Because the members
    /// start at 1, that is one more than their count of 3, unlike EnumerationMaxItem in Origin,
    /// which equals its count.
    /// </summary>
    [pbr::OriginalName("EnumerationMaxIndex")] EnumerationMaxIndex = 4,
  }

  /// <summary>T4Definitions.AvgPriceIndicatorType(Int)</summary>
  public enum AvgPriceIndicatorType {
    /// <summary>
    /// AvgPriceIndicatorType starts at 1 and runs to 16, and no member is 0. A default value
    /// therefore matches no name.
    /// </summary>
    [pbr::OriginalName("TradeEntry")] TradeEntry = 1,
    [pbr::OriginalName("TradePartialReversal")] TradePartialReversal = 2,
    [pbr::OriginalName("TradeReversal")] TradeReversal = 3,
    [pbr::OriginalName("InternalTransfer")] InternalTransfer = 4,
    [pbr::OriginalName("TradeTransfer")] TradeTransfer = 5,
    [pbr::OriginalName("Commission")] Commission = 6,
    [pbr::OriginalName("InterestFee")] InterestFee = 7,
    [pbr::OriginalName("WithdrawalFee")] WithdrawalFee = 8,
    [pbr::OriginalName("ConnectivityFee")] ConnectivityFee = 9,
    [pbr::OriginalName("SwitchingFee")] SwitchingFee = 10,
    [pbr::OriginalName("ManualClosure")] ManualClosure = 11,
    [pbr::OriginalName("RiskClosureMarketOpening")] RiskClosureMarketOpening = 12,
    [pbr::OriginalName("BalanceAdjustment")] BalanceAdjustment = 13,
    [pbr::OriginalName("ComplianceClosure")] ComplianceClosure = 14,
    [pbr::OriginalName("DividendFee")] DividendFee = 15,
    [pbr::OriginalName("IgnoreModification")] IgnoreModification = 16,
  }

  /// <summary>T4Definitions.ClearingTradePriceType(Int)</summary>
  public enum ClearingTradePriceType {
    /// <summary>
    /// PriceTypeUnknown is 0, so an unassigned ClearingTradePriceType reads as unknown. Values run
    /// from 0 to 6.
    /// </summary>
    [pbr::OriginalName("PriceTypeUnknown")] PriceTypeUnknown = 0,
    [pbr::OriginalName("PriceTypeFixedCash")] PriceTypeFixedCash = 1,
    [pbr::OriginalName("PriceTypePerUnit")] PriceTypePerUnit = 2,
    [pbr::OriginalName("PriceTypePercentage")] PriceTypePercentage = 3,
    [pbr::OriginalName("PriceTypeFixedAmount")] PriceTypeFixedAmount = 4,
    [pbr::OriginalName("PriceTypeDiscount")] PriceTypeDiscount = 5,
    [pbr::OriginalName("PriceTypePremium")] PriceTypePremium = 6,
  }

  /// <summary>T4Definitions.BillingFee(Int)</summary>
  public enum BillingFee {
    /// <summary>
    /// TypeTradeCommision is 0 and is the default. Members are contiguous from 0 up to MaxItem.
    /// </summary>
    [pbr::OriginalName("TypeTradeCommision")] TypeTradeCommision = 0,
    [pbr::OriginalName("TypeTradeCommisionNonToken")] TypeTradeCommisionNonToken = 1,
    [pbr::OriginalName("TypeDividendCommission")] TypeDividendCommission = 2,
    [pbr::OriginalName("TypeTaxOnCommission")] TypeTaxOnCommission = 3,
    [pbr::OriginalName("TypeTradeEndOfDayCharge")] TypeTradeEndOfDayCharge = 4,
    [pbr::OriginalName("TypeTradeLongEndOfDayCharge")] TypeTradeLongEndOfDayCharge = 5,
    [pbr::OriginalName("TypeTradeShortEndOfDayCharge")] TypeTradeShortEndOfDayCharge = 6,
    [pbr::OriginalName("TypeTradeEndOfDayChargeNonToken")] TypeTradeEndOfDayChargeNonToken = 7,
    [pbr::OriginalName("TypeTradeLongEndOfDayChargeNonToken")] TypeTradeLongEndOfDayChargeNonToken = 8,
    [pbr::OriginalName("TypeTradeShortEndOfDayChargeNonToken")] TypeTradeShortEndOfDayChargeNonToken = 9,
    [pbr::OriginalName("TypeDividendCreditForShort")] TypeDividendCreditForShort = 10,
    [pbr::OriginalName("TypeRebateEndOfDay")] TypeRebateEndOfDay = 11,
    [pbr::OriginalName("TypeMiscellaneous")] TypeMiscellaneous = 12,
    [pbr::OriginalName("TypeDormancyFee")] TypeDormancyFee = 13,
    [pbr::OriginalName("TypeInterestInBalance")] TypeInterestInBalance = 14,
    [pbr::OriginalName("TypeLiquidationRetention")] TypeLiquidationRetention = 15,
    [pbr::OriginalName("TypeReverseLiquidationRetention")] TypeReverseLiquidationRetention = 16,
    [pbr::OriginalName("TypeLiquidationFee")] TypeLiquidationFee = 17,
    [pbr::OriginalName("TypeReverseLiquidationFee")] TypeReverseLiquidationFee = 18,
    [pbr::OriginalName("TypeClosingFee")] TypeClosingFee = 19,
    [pbr::OriginalName("TypeCrossExchange")] TypeCrossExchange = 20,
    [pbr::OriginalName("TypeConnectivity")] TypeConnectivity = 21,
    [pbr::OriginalName("TypeConnectivityNonToken")] TypeConnectivityNonToken = 22,
    [pbr::OriginalName("TypeCrossCurrencyTradeEndOfDayCharge")] TypeCrossCurrencyTradeEndOfDayCharge = 23,
    [pbr::OriginalName("TypeCrossCurrencyTradeLongEndOfDayCharge")] TypeCrossCurrencyTradeLongEndOfDayCharge = 24,
    [pbr::OriginalName("TypeCrossCurrencyTradeShortEndOfDayCharge")] TypeCrossCurrencyTradeShortEndOfDayCharge = 25,
    [pbr::OriginalName("TypeCrossCurrencyTradeCommission")] TypeCrossCurrencyTradeCommission = 26,
    /// <summary>
    /// MaxItem is 27, the number of members 0 through 26 above it. It stays a count only if it is
    /// renumbered whenever a fee type is inserted before it.
    /// </summary>
    [pbr::OriginalName("MaxItem")] MaxItem = 27,
  }

  /// <summary>T4Definitions.OrderLink(Int)</summary>
  public enum OrderLink {
    /// <summary>
    /// PrimaryOrder is 0 and is the default. Values run without gaps from 0 to 14.
    /// </summary>
    [pbr::OriginalName("PrimaryOrder")] PrimaryOrder = 0,
    [pbr::OriginalName("EntryOrder")] EntryOrder = 1,
    [pbr::OriginalName("GroupingEntryOrder")] GroupingEntryOrder = 2,
    [pbr::OriginalName("GroupingStopOneCancelAll")] GroupingStopOneCancelAll = 3,
    [pbr::OriginalName("GroupingQuantityLevelOrder")] GroupingQuantityLevelOrder = 4,
    [pbr::OriginalName("GroupingLimitOrder")] GroupingLimitOrder = 5,
    [pbr::OriginalName("LimitOrder")] LimitOrder = 6,
    /// <summary>
    /// This member shares its name with the ResponsePending enum type in the same namespace.
    /// Outside OrderLink it must be written OrderLink.ResponsePending, because the bare name
    /// resolves to the type.
    /// </summary>
    [pbr::OriginalName("ResponsePending")] ResponsePending = 7,
    [pbr::OriginalName("SurrogateOrder")] SurrogateOrder = 8,
    [pbr::OriginalName("DuplicateOrder")] DuplicateOrder = 9,
    [pbr::OriginalName("GroupingCancelCloseOneAll")] GroupingCancelCloseOneAll = 10,
    [pbr::OriginalName("DuplicateOrderNew")] DuplicateOrderNew = 11,
    [pbr::OriginalName("GroupingOCOOrder")] GroupingOcoOrder = 12,
    [pbr::OriginalName("GroupingOrderClosePanelOrder")] GroupingOrderClosePanelOrder = 13,
    [pbr::OriginalName("ProxyOrder")] ProxyOrder = 14,
  }

  /// <summary>T4Definitions.PrimaryUserType(Int)</summary>
  public enum PrimaryUserType {
    /// <summary>
    /// Client is 0 here but 1 in MasterType. The same member name does not carry the same integer
    /// across these enums.
    /// </summary>
    [pbr::OriginalName("Client")] Client = 0,
    [pbr::OriginalName("Backend")] Backend = 1,
    [pbr::OriginalName("Reporting")] Reporting = 2,
    [pbr::OriginalName("Regulatory")] Regulatory = 3,
    [pbr::OriginalName("Demo")] Demo = 4,
    [pbr::OriginalName("Opex")] Opex = 5,
    /// <summary>
    /// JSON and reflection use "TEMA" from OriginalName, while the C# member is Tema.
    /// </summary>
    [pbr::OriginalName("TEMA")] Tema = 6,
    [pbr::OriginalName("M2M")] M2M = 7,
    [pbr::OriginalName("AdminOrApi")] AdminOrApi = 8,
    [pbr::OriginalName("Maintenace")] Maintenace = 9,
    [pbr::OriginalName("AccountVerification")] AccountVerification = 10,
    [pbr::OriginalName("OpexSupport")] OpexSupport = 11,
  }

  /// <summary>T4Definitions.MasterType(Int)</summary>
  public enum MasterType {
    /// <summary>
    /// MasterType starts at 1 and no member is 0. A default value matches no name, and
    /// Enum.IsDefined returns false for it.
    /// </summary>
    [pbr::OriginalName("Client")] Client = 1,
    [pbr::OriginalName("MutualChannel")] MutualChannel = 2,
  }

  /// <summary>T4Definitions.OrderSource(Int)</summary>
  public enum OrderSource {
    /// <summary>
    /// Api is 0, so a zeroed OrderSource reads as Api.
    /// </summary>
    [pbr::OriginalName("Api")] Api = 0,
    [pbr::OriginalName("CloseAll")] CloseAll = 1,
    [pbr::OriginalName("OpenPanel")] OpenPanel = 2,
    [pbr::OriginalName("ClosePanel")] ClosePanel = 3,
    [pbr::OriginalName("RiskCloseAll")] RiskCloseAll = 4,
    [pbr::OriginalName("MakeOcoCloser")] MakeOcoCloser = 5,
    [pbr::OriginalName("CodeMapEagleEye")] CodeMapEagleEye = 6,
  }

  /// <summary>T4Definitions.OrderSourceMethod(Int)</summary>
  public enum OrderSourceMethod {
    /// <summary>
    /// Single is 0 and is the default. Batch is the only other member.
    /// </summary>
    [pbr::OriginalName("Single")] Single = 0,
    [pbr::OriginalName("Batch")] Batch = 1,
  }

  /// <summary>T4Definitions.AccountSubscribeType(Int)</summary>
  public enum AccountSubscribeType {
    /// <summary>
    /// MasterOnly is 0 and is the default AccountSubscribeType.
    /// </summary>
    [pbr::OriginalName("MasterOnly")] MasterOnly = 0,
    [pbr::OriginalName("MasterAndSubAccounts")] MasterAndSubAccounts = 1,
    [pbr::OriginalName("SubAccountsOnly")] SubAccountsOnly = 2,
  }

  /// <summary>T4Definitions.UPLMode(Int)</summary>
  public enum UPLMode {
    /// <summary>
    /// CurrentOrdersOnly is 0, so an unassigned UPLMode reads as CurrentOrdersOnly.
    /// </summary>
    [pbr::OriginalName("CurrentOrdersOnly")] CurrentOrdersOnly = 0,
    [pbr::OriginalName("IncludeSimulativeOrders")] IncludeSimulativeOrders = 1,
  }

  /// <summary>T4Definitions.UDSStatus(Int)</summary>
  public enum UDSStatus {
    /// <summary>
    /// UDSStatus uses powers of two from 1 (2^0) to 64 (2^6) over 7 members, so values can be
    /// combined. For example, Dividend | StockSplit = 33, which is not a defined member and prints
    /// as "33" because the enum has no [Flags] attribute. No member is 0, so a zeroed value means
    /// no bit set.
    /// </summary>
    [pbr::OriginalName("Dividend")] Dividend = 1,
    [pbr::OriginalName("FaceChange")] FaceChange = 2,
    [pbr::OriginalName("CashRights")] CashRights = 4,
    [pbr::OriginalName("SharesRights")] SharesRights = 8,
    [pbr::OriginalName("CompanyMerger")] CompanyMerger = 16,
    [pbr::OriginalName("StockSplit")] StockSplit = 32,
    /// <summary>
    /// StockRightsConvert is 64, the highest bit used. A further status would take 128 to stay
    /// combinable with the others.
    /// </summary>
    [pbr::OriginalName("StockRightsConvert")] StockRightsConvert = 64,
  }

  #endregion

  /// <summary>
  /// Holds the protobuf file descriptor for every enum declared above. It is the entry point
  /// through which Google.Protobuf reflection reaches their names and values.
  /// </summary>
  public static class EnumsReflection {

    #region Descriptor
    /// <summary>
    /// Reading this property runs the static constructor first, so the descriptor is built before
    /// the field is returned. If that constructor threw, this access throws
    /// TypeInitializationException instead.
    /// </summary>
    public static pbr::FileDescriptor Descriptor {
      get { return descriptor; }
    }
    /// <summary>
    /// Assigned only inside the static constructor and read only through Descriptor.
    /// </summary>
    private static pbr::FileDescriptor descriptor;

    /// <summary>
    /// The CLR runs this constructor once, before the first use of any member of EnumsReflection,
    /// and serializes concurrent first calls. An exception here leaves the type unusable, and every
    /// later access rethrows as TypeInitializationException.
    /// </summary>
    static EnumsReflection() {
      // The parts must be joined in order from Part0 to Part386. Base64 text split at arbitrary
      // points decodes only as the complete joined string. Convert.FromBase64String throws
      // FormatException if the joined text has an invalid length or characters, and that exception
      // escapes the static constructor.
      byte[] descriptorData = global::System.Convert.FromBase64String(
          string.Concat(
            protectedStrings.EnumsDescriptorPart0(),
            protectedStrings.EnumsDescriptorPart1(),
            protectedStrings.EnumsDescriptorPart2(),
            protectedStrings.EnumsDescriptorPart3(),
            protectedStrings.EnumsDescriptorPart4(),
            protectedStrings.EnumsDescriptorPart5(),
            protectedStrings.EnumsDescriptorPart6(),
            protectedStrings.EnumsDescriptorPart7(),
            protectedStrings.EnumsDescriptorPart8(),
            protectedStrings.EnumsDescriptorPart9(),
            protectedStrings.EnumsDescriptorPart10(),
            protectedStrings.EnumsDescriptorPart11(),
            protectedStrings.EnumsDescriptorPart12(),
            protectedStrings.EnumsDescriptorPart13(),
            protectedStrings.EnumsDescriptorPart14(),
            protectedStrings.EnumsDescriptorPart15(),
            protectedStrings.EnumsDescriptorPart16(),
            protectedStrings.EnumsDescriptorPart17(),
            protectedStrings.EnumsDescriptorPart18(),
            protectedStrings.EnumsDescriptorPart19(),
            protectedStrings.EnumsDescriptorPart20(),
            protectedStrings.EnumsDescriptorPart21(),
            protectedStrings.EnumsDescriptorPart22(),
            protectedStrings.EnumsDescriptorPart23(),
            protectedStrings.EnumsDescriptorPart24(),
            protectedStrings.EnumsDescriptorPart25(),
            protectedStrings.EnumsDescriptorPart26(),
            protectedStrings.EnumsDescriptorPart27(),
            protectedStrings.EnumsDescriptorPart28(),
            protectedStrings.EnumsDescriptorPart29(),
            protectedStrings.EnumsDescriptorPart30(),
            protectedStrings.EnumsDescriptorPart31(),
            protectedStrings.EnumsDescriptorPart32(),
            protectedStrings.EnumsDescriptorPart33(),
            protectedStrings.EnumsDescriptorPart34(),
            protectedStrings.EnumsDescriptorPart35(),
            protectedStrings.EnumsDescriptorPart36(),
            protectedStrings.EnumsDescriptorPart37(),
            protectedStrings.EnumsDescriptorPart38(),
            protectedStrings.EnumsDescriptorPart39(),
            protectedStrings.EnumsDescriptorPart40(),
            protectedStrings.EnumsDescriptorPart41(),
            protectedStrings.EnumsDescriptorPart42(),
            protectedStrings.EnumsDescriptorPart43(),
            protectedStrings.EnumsDescriptorPart44(),
            protectedStrings.EnumsDescriptorPart45(),
            protectedStrings.EnumsDescriptorPart46(),
            protectedStrings.EnumsDescriptorPart47(),
            protectedStrings.EnumsDescriptorPart48(),
            protectedStrings.EnumsDescriptorPart49(),
            protectedStrings.EnumsDescriptorPart50(),
            protectedStrings.EnumsDescriptorPart51(),
            protectedStrings.EnumsDescriptorPart52(),
            protectedStrings.EnumsDescriptorPart53(),
            protectedStrings.EnumsDescriptorPart54(),
            protectedStrings.EnumsDescriptorPart55(),
            protectedStrings.EnumsDescriptorPart56(),
            protectedStrings.EnumsDescriptorPart57(),
            protectedStrings.EnumsDescriptorPart58(),
            protectedStrings.EnumsDescriptorPart59(),
            protectedStrings.EnumsDescriptorPart60(),
            protectedStrings.EnumsDescriptorPart61(),
            protectedStrings.EnumsDescriptorPart62(),
            protectedStrings.EnumsDescriptorPart63(),
            protectedStrings.EnumsDescriptorPart64(),
            protectedStrings.EnumsDescriptorPart65(),
            protectedStrings.EnumsDescriptorPart66(),
            protectedStrings.EnumsDescriptorPart67(),
            protectedStrings.EnumsDescriptorPart68(),
            protectedStrings.EnumsDescriptorPart69(),
            protectedStrings.EnumsDescriptorPart70(),
            protectedStrings.EnumsDescriptorPart71(),
            protectedStrings.EnumsDescriptorPart72(),
            protectedStrings.EnumsDescriptorPart73(),
            protectedStrings.EnumsDescriptorPart74(),
            protectedStrings.EnumsDescriptorPart75(),
            protectedStrings.EnumsDescriptorPart76(),
            protectedStrings.EnumsDescriptorPart77(),
            protectedStrings.EnumsDescriptorPart78(),
            protectedStrings.EnumsDescriptorPart79(),
            protectedStrings.EnumsDescriptorPart80(),
            protectedStrings.EnumsDescriptorPart81(),
            protectedStrings.EnumsDescriptorPart82(),
            protectedStrings.EnumsDescriptorPart83(),
            protectedStrings.EnumsDescriptorPart84(),
            protectedStrings.EnumsDescriptorPart85(),
            protectedStrings.EnumsDescriptorPart86(),
            protectedStrings.EnumsDescriptorPart87(),
            protectedStrings.EnumsDescriptorPart88(),
            protectedStrings.EnumsDescriptorPart89(),
            protectedStrings.EnumsDescriptorPart90(),
            protectedStrings.EnumsDescriptorPart91(),
            protectedStrings.EnumsDescriptorPart92(),
            protectedStrings.EnumsDescriptorPart93(),
            protectedStrings.EnumsDescriptorPart94(),
            protectedStrings.EnumsDescriptorPart95(),
            protectedStrings.EnumsDescriptorPart96(),
            protectedStrings.EnumsDescriptorPart97(),
            protectedStrings.EnumsDescriptorPart98(),
            protectedStrings.EnumsDescriptorPart99(),
            protectedStrings.EnumsDescriptorPart100(),
            protectedStrings.EnumsDescriptorPart101(),
            protectedStrings.EnumsDescriptorPart102(),
            protectedStrings.EnumsDescriptorPart103(),
            protectedStrings.EnumsDescriptorPart104(),
            protectedStrings.EnumsDescriptorPart105(),
            protectedStrings.EnumsDescriptorPart106(),
            protectedStrings.EnumsDescriptorPart107(),
            protectedStrings.EnumsDescriptorPart108(),
            protectedStrings.EnumsDescriptorPart109(),
            protectedStrings.EnumsDescriptorPart110(),
            protectedStrings.EnumsDescriptorPart111(),
            protectedStrings.EnumsDescriptorPart112(),
            protectedStrings.EnumsDescriptorPart113(),
            protectedStrings.EnumsDescriptorPart114(),
            protectedStrings.EnumsDescriptorPart115(),
            protectedStrings.EnumsDescriptorPart116(),
            protectedStrings.EnumsDescriptorPart117(),
            protectedStrings.EnumsDescriptorPart118(),
            protectedStrings.EnumsDescriptorPart119(),
            protectedStrings.EnumsDescriptorPart120(),
            protectedStrings.EnumsDescriptorPart121(),
            protectedStrings.EnumsDescriptorPart122(),
            protectedStrings.EnumsDescriptorPart123(),
            protectedStrings.EnumsDescriptorPart124(),
            protectedStrings.EnumsDescriptorPart125(),
            protectedStrings.EnumsDescriptorPart126(),
            protectedStrings.EnumsDescriptorPart127(),
            protectedStrings.EnumsDescriptorPart128(),
            protectedStrings.EnumsDescriptorPart129(),
            protectedStrings.EnumsDescriptorPart130(),
            protectedStrings.EnumsDescriptorPart131(),
            protectedStrings.EnumsDescriptorPart132(),
            protectedStrings.EnumsDescriptorPart133(),
            protectedStrings.EnumsDescriptorPart134(),
            protectedStrings.EnumsDescriptorPart135(),
            protectedStrings.EnumsDescriptorPart136(),
            protectedStrings.EnumsDescriptorPart137(),
            protectedStrings.EnumsDescriptorPart138(),
            protectedStrings.EnumsDescriptorPart139(),
            protectedStrings.EnumsDescriptorPart140(),
            protectedStrings.EnumsDescriptorPart141(),
            protectedStrings.EnumsDescriptorPart142(),
            protectedStrings.EnumsDescriptorPart143(),
            protectedStrings.EnumsDescriptorPart144(),
            protectedStrings.EnumsDescriptorPart145(),
            protectedStrings.EnumsDescriptorPart146(),
            protectedStrings.EnumsDescriptorPart147(),
            protectedStrings.EnumsDescriptorPart148(),
            protectedStrings.EnumsDescriptorPart149(),
            protectedStrings.EnumsDescriptorPart150(),
            protectedStrings.EnumsDescriptorPart151(),
            protectedStrings.EnumsDescriptorPart152(),
            protectedStrings.EnumsDescriptorPart153(),
            protectedStrings.EnumsDescriptorPart154(),
            protectedStrings.EnumsDescriptorPart155(),
            protectedStrings.EnumsDescriptorPart156(),
            protectedStrings.EnumsDescriptorPart157(),
            protectedStrings.EnumsDescriptorPart158(),
            protectedStrings.EnumsDescriptorPart159(),
            protectedStrings.EnumsDescriptorPart160(),
            protectedStrings.EnumsDescriptorPart161(),
            protectedStrings.EnumsDescriptorPart162(),
            protectedStrings.EnumsDescriptorPart163(),
            protectedStrings.EnumsDescriptorPart164(),
            protectedStrings.EnumsDescriptorPart165(),
            protectedStrings.EnumsDescriptorPart166(),
            protectedStrings.EnumsDescriptorPart167(),
            protectedStrings.EnumsDescriptorPart168(),
            protectedStrings.EnumsDescriptorPart169(),
            protectedStrings.EnumsDescriptorPart170(),
            protectedStrings.EnumsDescriptorPart171(),
            protectedStrings.EnumsDescriptorPart172(),
            protectedStrings.EnumsDescriptorPart173(),
            protectedStrings.EnumsDescriptorPart174(),
            protectedStrings.EnumsDescriptorPart175(),
            protectedStrings.EnumsDescriptorPart176(),
            protectedStrings.EnumsDescriptorPart177(),
            protectedStrings.EnumsDescriptorPart178(),
            protectedStrings.EnumsDescriptorPart179(),
            protectedStrings.EnumsDescriptorPart180(),
            protectedStrings.EnumsDescriptorPart181(),
            protectedStrings.EnumsDescriptorPart182(),
            protectedStrings.EnumsDescriptorPart183(),
            protectedStrings.EnumsDescriptorPart184(),
            protectedStrings.EnumsDescriptorPart185(),
            protectedStrings.EnumsDescriptorPart186(),
            protectedStrings.EnumsDescriptorPart187(),
            protectedStrings.EnumsDescriptorPart188(),
            protectedStrings.EnumsDescriptorPart189(),
            protectedStrings.EnumsDescriptorPart190(),
            protectedStrings.EnumsDescriptorPart191(),
            protectedStrings.EnumsDescriptorPart192(),
            protectedStrings.EnumsDescriptorPart193(),
            protectedStrings.EnumsDescriptorPart194(),
            protectedStrings.EnumsDescriptorPart195(),
            protectedStrings.EnumsDescriptorPart196(),
            protectedStrings.EnumsDescriptorPart197(),
            protectedStrings.EnumsDescriptorPart198(),
            protectedStrings.EnumsDescriptorPart199(),
            protectedStrings.EnumsDescriptorPart200(),
            protectedStrings.EnumsDescriptorPart201(),
            protectedStrings.EnumsDescriptorPart202(),
            protectedStrings.EnumsDescriptorPart203(),
            protectedStrings.EnumsDescriptorPart204(),
            protectedStrings.EnumsDescriptorPart205(),
            protectedStrings.EnumsDescriptorPart206(),
            protectedStrings.EnumsDescriptorPart207(),
            protectedStrings.EnumsDescriptorPart208(),
            protectedStrings.EnumsDescriptorPart209(),
            protectedStrings.EnumsDescriptorPart210(),
            protectedStrings.EnumsDescriptorPart211(),
            protectedStrings.EnumsDescriptorPart212(),
            protectedStrings.EnumsDescriptorPart213(),
            protectedStrings.EnumsDescriptorPart214(),
            protectedStrings.EnumsDescriptorPart215(),
            protectedStrings.EnumsDescriptorPart216(),
            protectedStrings.EnumsDescriptorPart217(),
            protectedStrings.EnumsDescriptorPart218(),
            protectedStrings.EnumsDescriptorPart219(),
            protectedStrings.EnumsDescriptorPart220(),
            protectedStrings.EnumsDescriptorPart221(),
            protectedStrings.EnumsDescriptorPart222(),
            protectedStrings.EnumsDescriptorPart223(),
            protectedStrings.EnumsDescriptorPart224(),
            protectedStrings.EnumsDescriptorPart225(),
            protectedStrings.EnumsDescriptorPart226(),
            protectedStrings.EnumsDescriptorPart227(),
            protectedStrings.EnumsDescriptorPart228(),
            protectedStrings.EnumsDescriptorPart229(),
            protectedStrings.EnumsDescriptorPart230(),
            protectedStrings.EnumsDescriptorPart231(),
            protectedStrings.EnumsDescriptorPart232(),
            protectedStrings.EnumsDescriptorPart233(),
            protectedStrings.EnumsDescriptorPart234(),
            protectedStrings.EnumsDescriptorPart235(),
            protectedStrings.EnumsDescriptorPart236(),
            protectedStrings.EnumsDescriptorPart237(),
            protectedStrings.EnumsDescriptorPart238(),
            protectedStrings.EnumsDescriptorPart239(),
            protectedStrings.EnumsDescriptorPart240(),
            protectedStrings.EnumsDescriptorPart241(),
            protectedStrings.EnumsDescriptorPart242(),
            protectedStrings.EnumsDescriptorPart243(),
            protectedStrings.EnumsDescriptorPart244(),
            protectedStrings.EnumsDescriptorPart245(),
            protectedStrings.EnumsDescriptorPart246(),
            protectedStrings.EnumsDescriptorPart247(),
            protectedStrings.EnumsDescriptorPart248(),
            protectedStrings.EnumsDescriptorPart249(),
            protectedStrings.EnumsDescriptorPart250(),
            protectedStrings.EnumsDescriptorPart251(),
            protectedStrings.EnumsDescriptorPart252(),
            protectedStrings.EnumsDescriptorPart253(),
            protectedStrings.EnumsDescriptorPart254(),
            protectedStrings.EnumsDescriptorPart255(),
            protectedStrings.EnumsDescriptorPart256(),
            protectedStrings.EnumsDescriptorPart257(),
            protectedStrings.EnumsDescriptorPart258(),
            protectedStrings.EnumsDescriptorPart259(),
            protectedStrings.EnumsDescriptorPart260(),
            protectedStrings.EnumsDescriptorPart261(),
            protectedStrings.EnumsDescriptorPart262(),
            protectedStrings.EnumsDescriptorPart263(),
            protectedStrings.EnumsDescriptorPart264(),
            protectedStrings.EnumsDescriptorPart265(),
            protectedStrings.EnumsDescriptorPart266(),
            protectedStrings.EnumsDescriptorPart267(),
            protectedStrings.EnumsDescriptorPart268(),
            protectedStrings.EnumsDescriptorPart269(),
            protectedStrings.EnumsDescriptorPart270(),
            protectedStrings.EnumsDescriptorPart271(),
            protectedStrings.EnumsDescriptorPart272(),
            protectedStrings.EnumsDescriptorPart273(),
            protectedStrings.EnumsDescriptorPart274(),
            protectedStrings.EnumsDescriptorPart275(),
            protectedStrings.EnumsDescriptorPart276(),
            protectedStrings.EnumsDescriptorPart277(),
            protectedStrings.EnumsDescriptorPart278(),
            protectedStrings.EnumsDescriptorPart279(),
            protectedStrings.EnumsDescriptorPart280(),
            protectedStrings.EnumsDescriptorPart281(),
            protectedStrings.EnumsDescriptorPart282(),
            protectedStrings.EnumsDescriptorPart283(),
            protectedStrings.EnumsDescriptorPart284(),
            protectedStrings.EnumsDescriptorPart285(),
            protectedStrings.EnumsDescriptorPart286(),
            protectedStrings.EnumsDescriptorPart287(),
            protectedStrings.EnumsDescriptorPart288(),
            protectedStrings.EnumsDescriptorPart289(),
            protectedStrings.EnumsDescriptorPart290(),
            protectedStrings.EnumsDescriptorPart291(),
            protectedStrings.EnumsDescriptorPart292(),
            protectedStrings.EnumsDescriptorPart293(),
            protectedStrings.EnumsDescriptorPart294(),
            protectedStrings.EnumsDescriptorPart295(),
            protectedStrings.EnumsDescriptorPart296(),
            protectedStrings.EnumsDescriptorPart297(),
            protectedStrings.EnumsDescriptorPart298(),
            protectedStrings.EnumsDescriptorPart299(),
            protectedStrings.EnumsDescriptorPart300(),
            protectedStrings.EnumsDescriptorPart301(),
            protectedStrings.EnumsDescriptorPart302(),
            protectedStrings.EnumsDescriptorPart303(),
            protectedStrings.EnumsDescriptorPart304(),
            protectedStrings.EnumsDescriptorPart305(),
            protectedStrings.EnumsDescriptorPart306(),
            protectedStrings.EnumsDescriptorPart307(),
            protectedStrings.EnumsDescriptorPart308(),
            protectedStrings.EnumsDescriptorPart309(),
            protectedStrings.EnumsDescriptorPart310(),
            protectedStrings.EnumsDescriptorPart311(),
            protectedStrings.EnumsDescriptorPart312(),
            protectedStrings.EnumsDescriptorPart313(),
            protectedStrings.EnumsDescriptorPart314(),
            protectedStrings.EnumsDescriptorPart315(),
            protectedStrings.EnumsDescriptorPart316(),
            protectedStrings.EnumsDescriptorPart317(),
            protectedStrings.EnumsDescriptorPart318(),
            protectedStrings.EnumsDescriptorPart319(),
            protectedStrings.EnumsDescriptorPart320(),
            protectedStrings.EnumsDescriptorPart321(),
            protectedStrings.EnumsDescriptorPart322(),
            protectedStrings.EnumsDescriptorPart323(),
            protectedStrings.EnumsDescriptorPart324(),
            protectedStrings.EnumsDescriptorPart325(),
            protectedStrings.EnumsDescriptorPart326(),
            protectedStrings.EnumsDescriptorPart327(),
            protectedStrings.EnumsDescriptorPart328(),
            protectedStrings.EnumsDescriptorPart329(),
            protectedStrings.EnumsDescriptorPart330(),
            protectedStrings.EnumsDescriptorPart331(),
            protectedStrings.EnumsDescriptorPart332(),
            protectedStrings.EnumsDescriptorPart333(),
            protectedStrings.EnumsDescriptorPart334(),
            protectedStrings.EnumsDescriptorPart335(),
            protectedStrings.EnumsDescriptorPart336(),
            protectedStrings.EnumsDescriptorPart337(),
            protectedStrings.EnumsDescriptorPart338(),
            protectedStrings.EnumsDescriptorPart339(),
            protectedStrings.EnumsDescriptorPart340(),
            protectedStrings.EnumsDescriptorPart341(),
            protectedStrings.EnumsDescriptorPart342(),
            protectedStrings.EnumsDescriptorPart343(),
            protectedStrings.EnumsDescriptorPart344(),
            protectedStrings.EnumsDescriptorPart345(),
            protectedStrings.EnumsDescriptorPart346(),
            protectedStrings.EnumsDescriptorPart347(),
            protectedStrings.EnumsDescriptorPart348(),
            protectedStrings.EnumsDescriptorPart349(),
            protectedStrings.EnumsDescriptorPart350(),
            protectedStrings.EnumsDescriptorPart351(),
            protectedStrings.EnumsDescriptorPart352(),
            protectedStrings.EnumsDescriptorPart353(),
            protectedStrings.EnumsDescriptorPart354(),
            protectedStrings.EnumsDescriptorPart355(),
            protectedStrings.EnumsDescriptorPart356(),
            protectedStrings.EnumsDescriptorPart357(),
            protectedStrings.EnumsDescriptorPart358(),
            protectedStrings.EnumsDescriptorPart359(),
            protectedStrings.EnumsDescriptorPart360(),
            protectedStrings.EnumsDescriptorPart361(),
            protectedStrings.EnumsDescriptorPart362(),
            protectedStrings.EnumsDescriptorPart363(),
            protectedStrings.EnumsDescriptorPart364(),
            protectedStrings.EnumsDescriptorPart365(),
            protectedStrings.EnumsDescriptorPart366(),
            protectedStrings.EnumsDescriptorPart367(),
            protectedStrings.EnumsDescriptorPart368(),
            protectedStrings.EnumsDescriptorPart369(),
            protectedStrings.EnumsDescriptorPart370(),
            protectedStrings.EnumsDescriptorPart371(),
            protectedStrings.EnumsDescriptorPart372(),
            protectedStrings.EnumsDescriptorPart373(),
            protectedStrings.EnumsDescriptorPart374(),
            protectedStrings.EnumsDescriptorPart375(),
            protectedStrings.EnumsDescriptorPart376(),
            protectedStrings.EnumsDescriptorPart377(),
            protectedStrings.EnumsDescriptorPart378(),
            protectedStrings.EnumsDescriptorPart379(),
            protectedStrings.EnumsDescriptorPart380(),
            protectedStrings.EnumsDescriptorPart381(),
            protectedStrings.EnumsDescriptorPart382(),
            protectedStrings.EnumsDescriptorPart383(),
            protectedStrings.EnumsDescriptorPart384(),
            protectedStrings.EnumsDescriptorPart385(),
            protectedStrings.EnumsDescriptorPart386()));
      // The empty array means the descriptor imports no other descriptors. GeneratedClrTypeInfo
      // pairs the 39 CLR enum types, listed in the order they are declared, with the enum
      // definitions in the decoded bytes. The two nulls supply no extensions and no message types.
      // Adding or reordering an enum needs matching changes in both the descriptor bytes and this
      // list.
      descriptor = pbr::FileDescriptor.FromGeneratedCode(descriptorData,
          new pbr::FileDescriptor[] { },
          new pbr::GeneratedClrTypeInfo(new[] {typeof(global::T4Proto.V1.Common.LoginResult), typeof(global::T4Proto.V1.Common.PriceFormat), typeof(global::T4Proto.V1.Common.AccountMode), typeof(global::T4Proto.V1.Common.MarketMode), typeof(global::T4Proto.V1.Common.DepthBuffer), typeof(global::T4Proto.V1.Common.DepthLevels), typeof(global::T4Proto.V1.Common.BidOffer), typeof(global::T4Proto.V1.Common.MarketFlags2), typeof(global::T4Proto.V1.Common.ContractType), typeof(global::T4Proto.V1.Common.MarketDataType), typeof(global::T4Proto.V1.Common.StrategyType), typeof(global::T4Proto.V1.Common.ContractRiskStatus), typeof(global::T4Proto.V1.Common.AccountStatus), typeof(global::T4Proto.V1.Common.AccountEnabled), typeof(global::T4Proto.V1.Common.AccountMarginType), typeof(global::T4Proto.V1.Common.OrderChange), typeof(global::T4Proto.V1.Common.OrderStatus), typeof(global::T4Proto.V1.Common.ResponsePending), typeof(global::T4Proto.V1.Common.ActivationType), typeof(global::T4Proto.V1.Common.PriceType), typeof(global::T4Proto.V1.Common.TimeType), typeof(global::T4Proto.V1.Common.ApplicationType), typeof(global::T4Proto.V1.Common.BuySell), typeof(global::T4Proto.V1.Common.CTI), typeof(global::T4Proto.V1.Common.Origin), typeof(global::T4Proto.V1.Common.AccountCode), typeof(global::T4Proto.V1.Common.OpenClose), typeof(global::T4Proto.V1.Common.CustOrderHandlingInstType), typeof(global::T4Proto.V1.Common.AvgPriceIndicatorType), typeof(global::T4Proto.V1.Common.ClearingTradePriceType), typeof(global::T4Proto.V1.Common.BillingFee), typeof(global::T4Proto.V1.Common.OrderLink), typeof(global::T4Proto.V1.Common.PrimaryUserType), typeof(global::T4Proto.V1.Common.MasterType), typeof(global::T4Proto.V1.Common.OrderSource), typeof(global::T4Proto.V1.Common.OrderSourceMethod), typeof(global::T4Proto.V1.Common.AccountSubscribeType), typeof(global::T4Proto.V1.Common.UPLMode), typeof(global::T4Proto.V1.Common.UDSStatus), }, null, null));
    }
    #endregion

  }

}

#endregion Designer generated code
