Imports System.Xml.Serialization

''' <summary>
''' Every member except None is a distinct power of two (1, 2, 4, 8, 16, 32), so categories can be
''' combined with Or and tested with And. A new category has to take the next unused bit, 64, or
''' combined values become ambiguous. There is no Flags attribute, so ToString on a combination such
''' as Order Or Depth (value 5) returns "5" instead of member names.
''' </summary>
Public Enum MessageCategory
    ''' <summary>
    ''' Zero is what an unassigned MessageCategory field holds. Testing any value with And None
    ''' always gives zero, so None can only be checked by equality, never as a bit.
    ''' </summary>
    [None] = 0
    [Order] = 1
    [Account] = 2
    [Depth] = 4
    [Misc] = 8
    [Automation] = 16
    [RTD] = 32
End Enum

''' <summary>
''' Every member has an explicit value, so the numbers, not the declaration order, identify each
''' message type, and moving a line changes nothing. Visual Basic accepts two members with the same
''' value without complaint. The two names then become one value and ToString may return either, so
''' a new member needs a number not used anywhere in this enum. Casting an Integer to MessageType is
''' not checked against this list: an undeclared number gives a value whose ToString is just the
''' digits and for which Enum.IsDefined is False. Heartbeat is 0, so an unassigned MessageType field
''' reads as Heartbeat.
''' </summary>
Public Enum MessageType
    '*****************************
    '* Internal Connection Stuff
    '*****************************
    [Heartbeat] = 0
    [HeartbeatResponse] = 1
    [Disconnecting] = 2
    [RawData] = 3
    [Connecting] = 4
    [XMLData] = 5

    '*****************************
    '* Order Execution API
    '*****************************
    [Login] = 10
    [TwoFactorAuthentication] = 11
    [UserAccounts] = 12
    ''' <summary>
    ''' 13 is skipped here and no member of this enum uses it.
    ''' </summary>
    [UserSettings] = 14
    [ConnectionSettings] = 15
    [LicenseCheck] = 16
    [ChangePassword] = 17
    [ChangePasswordResponse] = 18
    [LoginResponse2] = 19
    [Notification] = 20
    [BanIP] = 21
    [MissingResource] = 22
    [ChangeSSI] = 30
    [ChangeSSIResponse] = 31
    [SSIChallenge] = 32
    [IdentityStatusUpdate] = 40


    '*****************************
    '* Feed API
    '*****************************
    [MessageArray] = 50
    [Compressed] = 51
    [TraceSubscribe] = 70
    [TraceMessage] = 71
    [TracePerformance] = 72
    [TracePerformanceMulti] = 73
    [TracePortStatus] = 74

    '*****************************
    ' Account data messages
    '*****************************
    [AccountDetails] = 101
    [AccountSubscribe] = 102
    [AccountExchangeSubscribe] = 103
    [AccountDayChange] = 105
    [AccountName] = 106
    [AccountBalance] = 107
    [AccountNotify] = 108
    [AccountInstruction] = 109
    [AccountDetailsMulti] = 110
    [AccountUpdateMulti] = 111
    [AccountPositionMulti] = 112
    [AccountExecutingGroup] = 113
    [AccountExecutingGroupList] = 114
    [AccountDelete] = 115
    [AccountMulti] = 117
    [AccountLoadedList] = 118
    [AccountLoad] = 121
    ''' <summary>
    ''' Obsolete without the error argument only raises a compiler warning where the member is
    ''' referenced. The member and its number stay valid, Enum.IsDefined still reports it, and code
    ''' that compares against it keeps compiling. While the member stays, 122 also stays visibly
    ''' taken when a new number is picked.
    ''' </summary>
    <Obsolete("Not needed when all servers are running 4.7.15")>
    [AccountComplete] = 122
    [AccountOrderUpdate] = 123
    [AccountCurrency] = 124
    [AccountContract] = 125
    <Obsolete("Not needed when all servers are running 4.7.15")>
    [AccountBOPosition] = 126
    [AccountDetails2] = 127
    [AccountUpdate2] = 128
    [AccountPosition2] = 129
    [AccountSnapshot] = 130
    [AccountImport] = 132
    [AccountBOPositionD] = 133

    '****************************
    ' Firm Messages
    '****************************
    [FirmDetails] = 150
    [FirmContract] = 151
    [FirmUpdate] = 152
    [FirmBalance] = 153
    [FirmClearingExchange] = 154


    '*****************************
    '* News Alert Messages
    '*****************************
    [NewsCategoryList] = 170
    [NewsStory] = 171
    [NewsIndicator] = 172
    [NewsSubscribe] = 173
    [NewsComplete] = 174
    [NewsIndicatorList] = 175

    '*****************************
    '* Firm Contract Data Messages
    '*****************************
    [FirmContractDataRequest] = 180
    [FirmContractData] = 181

    '*****************************
    '* User Contract Data Messages
    '*****************************
    [UserContractDataRequest] = 182
    [UserContractData] = 183

    '*****************************
    '* Firm Contract Data History Messages
    '*****************************
    [FirmContractDataHistoryRequest] = 184
    [FirmContractDataHistory] = 185

    '*****************************
    '* User Contract Data History Messages
    '*****************************
    [UserContractDataHistoryRequest] = 186
    [UserContractDataHistory] = 187

    ''' <summary>
    ''' The D members share the 200–239 range with the non-D members they sit beside, and their
    ''' numbers are not a fixed offset from them. For example, ExOrderUpdateSent is 224 but
    ''' ExOrderUpdateSentD is 202, while ExOrderUpdateTrade is 225 and ExOrderUpdateTradeD is 237.
    ''' Any pairing has to go by name, not arithmetic.
    ''' </summary>
    [ExOrderUpdateSentD] = 202
    [ExOrderUpdateStatusTextD] = 203
    ''' <summary>
    ''' Unused numbers in this block are 205, 209, 216 and 246–249.
    ''' </summary>
    [OrderStatusRequest] = 204
    [OrderTag] = 206
    [OrderAddPitTrade] = 207
    [OrderPerformance3] = 208
    <Obsolete("Not needed when all clients are running 4.7.14")>
    [OrderUpdateMulti] = 210
    <Obsolete("Not needed when all clients are running 4.7.14")>
    [OrderUpdate] = 211
    <Obsolete("Not needed when all clients are running 4.7.14")>
    [OrderUpdateFailed] = 212
    <Obsolete("Not needed when all clients are running 4.7.14")>
    [OrderUpdateStatus] = 213
    <Obsolete("Not needed when all clients are running 4.7.14")>
    [OrderUpdateTrade] = 214
    [OrderHistoryRequest] = 215
    <Obsolete("Not needed when all clients are running 4.7.14")>
    [OrderUpdateTradeLeg] = 217
    [ExOrderUpdateSubmissionD] = 218
    [ExOrderUpdateMultiD] = 219
    <Obsolete("Not needed when all servers are running 4.7.15")>
    [ExOrderUpdateMulti] = 220
    <Obsolete("Not needed when all servers are running 4.7.15")>
    [ExOrderUpdateSubmission] = 221
    <Obsolete("Not needed when all servers are running 4.7.15")>
    [ExOrderUpdateRevision] = 222
    <Obsolete("Not needed when all servers are running 4.7.15")>
    [ExOrderUpdatePull] = 223
    <Obsolete("Not needed when all servers are running 4.7.15")>
    [ExOrderUpdateSent] = 224
    <Obsolete("Not needed when all servers are running 4.7.15")>
    [ExOrderUpdateTrade] = 225
    <Obsolete("Not needed when all servers are running 4.7.15")>
    [ExOrderUpdateSubmission2] = 226
    <Obsolete("Not needed when all servers are running 4.7.15")>
    [ExOrderUpdateTradeLeg] = 227
    <Obsolete("Not needed when all servers are running 4.7.15")>
    [ExOrderUpdateHandover] = 228
    <Obsolete("Not needed when all servers are running 4.7.15")>
    [ExOrderUpdateStatus] = 229
    <Obsolete("Not needed when all servers are running 4.7.15")>
    [ExOrderUpdateStatusText] = 230
    <Obsolete("Not needed when all servers are running 4.7.15")>
    [ExOrderUpdateImport] = 231
    [ExOrderUpdateHandoverD] = 232
    [ExOrderUpdateImportD] = 233
    [ExOrderUpdateRevisionD] = 234
    [ExOrderUpdateStatusD] = 235
    [ExOrderUpdateSubmission2D] = 236
    [ExOrderUpdateTradeD] = 237
    [ExOrderUpdateTradeLegD] = 238
    [ExOrderUpdatePullD] = 239

    <Obsolete("Not needed when all clients are running 4.7.14")>
    [OrderUpdateMulti2] = 240
    <Obsolete("Not needed when all clients are running 4.7.14")>
    [OrderUpdate2] = 241
    <Obsolete("Not needed when all clients are running 4.7.14")>
    [OrderUpdateFailed2] = 242
    <Obsolete("Not needed when all clients are running 4.7.14")>
    [OrderUpdateStatus2] = 243
    <Obsolete("Not needed when all clients are running 4.7.14")>
    [OrderUpdateTrade2] = 244
    <Obsolete("Not needed when all clients are running 4.7.14")>
    [OrderUpdateTradeLeg2] = 245
    [OrderSubmission2] = 250
    [OrderRevision2] = 251
    [OrderPull2] = 252
    [OrderHistory2] = 253
    [OrderHistoryItem2] = 254
    [OrderTradeHistoryRequest] = 255
    [OrderTradeHistoryResponse] = 256

    '*****************************
    ' Deal Version of Order Update messages
    '*****************************
    [OrderUpdateD] = 261
    [OrderUpdateMultiD] = 262
    [OrderUpdateFailedD] = 263
    [OrderUpdateStatusD] = 264
    [OrderUpdateTradeD] = 265
    [OrderUpdateTradeLegD] = 266


    '*****************************
    '* Contract Related Data
    '*****************************
    [ExchangeRequest] = 300
    [ContractRequest] = 303
    [ContractDetailsMulti] = 305
    [ExchangeDetails2] = 311
    [ContractDetails2] = 312

    [ContractSnapshotRequest] = 315
    <Obsolete("Not needed when all clients are running 4.7.14")>
    [ContractSnapshotResponse] = 316
    [ContractTradeSubscribe] = 317
    <Obsolete("Not needed when all clients are running 4.7.14")>
    [ContractTrade] = 318
    [SubscriptionCount] = 319
    [ContractQuoteSubscribe] = 320
    <Obsolete("Not needed when all clients are running 4.7.14")>
    [ContractQuote] = 321
    ''' <summary>
    ''' ContractTradeD2 (325) is a separate value from ContractTradeD (323), and only 323 carries
    ''' the Obsolete attribute.
    ''' </summary>
    [ContractSnapshotResponseD] = 322
    <Obsolete("Not needed when all clients are on 4.7.24")>
    [ContractTradeD] = 323
    [ContractQuoteD] = 324
    [ContractTradeD2] = 325
    [ContractDetailsD] = 326
    [ContractDetailsMultiD] = 327

    '*****************************
    '* Market Related Data
    '*****************************
    [ContractSkewSubscribe] = 350
    [ContractSkew] = 351
    [MarketDetails] = 400
    [MarketDetailsMulti] = 401

    [MarketDepthSubscribe] = 402
    [MarketDepthSubscribeReject] = 403
    <Obsolete("Not needed when all clients are running 4.7.14")>
    [MarketDepthTrade] = 405
    [MarketDepthRequest] = 406
    <Obsolete("Not needed when all clients are running 4.7.14")>
    [MarketSettlement] = 407
    <Obsolete("Not needed when all clients are running 4.7.14")>
    [MarketHighLow] = 408

    [MarketCreationRequest] = 410
    [MarketFilterRequest] = 411
    <Obsolete("Not needed when all clients are running 4.7.14")>
    [MarketTradeVolume] = 412
    <Obsolete("Not needed when all clients are running 4.7.14")>
    [MarketTradeHistory] = 414
    <Obsolete("Not needed when all clients are running 4.7.14")>
    [MarketDepth2] = 415
    [MarketIdent] = 416
    <Obsolete("Not needed when all clients are running 4.7.14")>
    [MarketSettlement2] = 417
    <Obsolete("Not needed when all clients are running 4.7.14")>
    [MarketHighLow2] = 418
    <Obsolete("Not needed when all clients are running 4.7.14")>
    [MarketPriceLimits] = 419
    <Obsolete("Not needed when all clients are running 4.7.14")>
    [MarketDepthTrade2] = 420
    <Obsolete("Not needed when all clients are running 4.7.14")>
    [MarketSnapshot] = 422
    [MarketRFQ] = 423
    [CreateUDS] = 424
    [CreateUDSResponse] = 425
    [MarketDetailsAndDependencies] = 426

    '*****************************
    '* Deal Version of Market Data
    '*****************************

    [MarketDepthD] = 427
    [MarketDepthTradeD] = 428
    [MarketSettlementD] = 429
    [MarketHighLowD] = 430
    [MarketTradeVolumeD] = 431
    [MarketTradeHistoryD] = 432
    [MarketPriceLimitsD] = 433
    [MarketSnapshotD] = 434
    [MarketDetailsD] = 435
    [MarketDetailsAndDependenciesD] = 436
    [MarketDetailsMultiD] = 437

    '*****************************
    '* Constant Market Depth Control
    '*****************************
    [MarketByOrderSubscribe] = 440
    [MarketByOrderReject] = 441
    [MarketByOrderSnapshot] = 442
    [MarketByOrderUpdate] = 443

    '*****************************
    '* Chart
    '*****************************
    <Obsolete("This value not needed when T4API.40.dll is not needed.")>
    [ChartData] = 451
    [ChartContractDataRequest] = 452
    [ChartContractData] = 453
    [ChartDataBatchRequest] = 457
    [ChartDataBatch] = 458
    [ChartConsolidatedDataRequest] = 459
    [ChartConsolidatedData] = 460
    [ChartCacheGenerationRequest] = 461
    [ChartCacheGeneration] = 462
    [ChartAggregatedDataRequest] = 463
    [ChartAggregatedData] = 464
    '*****************************
    '* Exchange Data
    '*****************************
    [ExchangeLoginList] = 500
    [ExchangeQuotePull] = 501
    [ExchangeControl] = 502
    [ExchangeContractList] = 503
    [ExchangeCreateStrategyMarket] = 504
    [ExchangeSnapshotComplete] = 505
    [ExchangeInstrumentComplete] = 506

    '*****************************
    '*UserDrive Related Data
    '*****************************
    [RDGetFile] = 600
    [RDFile] = 601
    [RDSaveFile] = 602
    [RDSQLRequest] = 603
    [RDSQLXMLResult] = 605

    'Status subscribe message (Sent when a client connects to Server status manager, informing the web server to open a connection to the
    'client status update message (from the web server on accpt, disconnect and routing watch dog posts.
    [StatusSubscribe] = 703
    [UserHandlerStatus] = 704

    '*****************************
    '* Automation Data
    '*****************************
    [AutomationUserLoad] = 801
    [AutomationUserLoadedList] = 802
    [AutomationUserDetails] = 803

    [AutomationSubmission] = 804
    [AutomationRevision] = 805
    [AutomationControl] = 806
    [AutomationUpdate] = 807
    [AutomationUserSubscribe] = 808
    [AutomationUserSnapshot] = 809

    '*****************************
    'Notification/Messaging API
    '*****************************

    'Firebase
    [UserMessagingToken] = 875
    [UpdateMessagingTokens] = 876

    '****************************
    '* FIX Data
    '****************************
    [FIXFreeText] = 1000
    ''' <summary>
    ''' This block runs from 1000 to 1084. Unused numbers inside it are 1045, 1046, 1051–1055 and
    ''' 1057–1063.
    ''' </summary>
    [FIXLogin] = 1001
    [FIXHeartbeat] = 1002
    [FIXTestRequest] = 1003
    [FIXResendRequest] = 1004
    [FIXRejectSession] = 1005
    [FIXSequenceReset] = 1006
    [FIXLogout] = 1007
    [FIXNewOrder] = 1008
    [FIXCancel] = 1009
    [FIXCancelReplace] = 1010
    [FIXStatusRequest] = 1011
    [FIXCancelReject] = 1012
    [FIXExecutionReport] = 1013
    [FIXBusinessReject] = 1014
    [FIXSecurityDefinitionRequest] = 1015
    [FIXSecurityDefinition] = 1016
    [FIXMarketDataRequest] = 1017
    [FIXMarketDataSnapshot] = 1018
    [FIXMarketDataIncremental] = 1019
    [FIXMarketDataReject] = 1020
    [FIXSecurityStatus] = 1021
    [FIXNews] = 1022
    [FIXTraderLogin] = 1023
    [FIXTraderLogout] = 1024
    [FIXTraderLoginResponse] = 1025
    [FIXTraderLogoutResponse] = 1026
    [FIXQuoteRequest] = 1027
    [FIXGeneric] = 1028
    [FIXSecurityListRequest] = 1029
    [FIXSecurityList] = 1030
    [FIXSecurityStatusRequest] = 1031
    [FIXTradingSessionStatusRequest] = 1032
    [FIXTradingSessionStatus] = 1033
    [FIXEmail] = 1034
    [FixUserNotification] = 1035
    [FixContractAvailability] = 1036
    [FIXQuoteAcknowledgment] = 1037
    [FIXCollateralInquiry] = 1038
    [FIXCollateralInquiryAck] = 1039
    [FIXCollateralReport] = 1040
    [FIXMarketDataReport] = 1041
    [FIXSecurityMassStateChange] = 1042
    [FIXMarketDataCrossRequest] = 1043
    [FIXSecurityDefinitionUpdateReport] = 1044
    [FIXUserRequest] = 1047
    [FIXUserResponse] = 1048
    [FIXNewOrderMultiLeg] = 1049
    [FIXMultilegOrderCancelReplace] = 1050
    [FIXMarketDefinition] = 1056
    [FIXNewOrderList] = 1064
    [FIXListCancelRequest] = 1065
    [FIXUserDefinedStrategy] = 1066
    [FIXNewOrderCross] = 1067
    ''' <summary>
    ''' Visual Basic identifiers ignore case, so the FIX and Fix spellings share one name space.
    ''' Adding FIXAllocation beside FixAllocation would be a duplicate-name error. Enum.Parse is
    ''' case-sensitive unless the ignoreCase overload is used, so parsed text must match the
    ''' spelling here exactly.
    ''' </summary>
    [FixAllocation] = 1068
    [FixMassQuote] = 1069
    [FixQuoteCancel] = 1070
    [FixAllocationAck] = 1071
    [FIXOrderMassStatusRequest] = 1072
    [FIXConfirmationAck] = 1073
    [FIXOrderMassCancelRequest] = 1074
    [FIXOrderMassCancelReport] = 1075
    [FIXTradeCancel] = 1076
    [FIXDontKnowTrade] = 1077
    [FIXEuronextInstrumentSynchronizationList] = 1078
    [FIXEuronextSynchronizationTime] = 1079
    [FIXAccountRequest] = 1080
    [FIXAccountReport] = 1081
    [FIXRequestForPositions] = 1082
    [FIXRequestForPositionsAck] = 1083
    [FIXPositionReport] = 1084
    
    '****************************
    '* Dummy Exchange Handler
    '****************************
    [DUMMYExchangeData] = 2000      'Information about a Dummy Exchange and the Contract this exchange accepts transactions for.
    ''' <summary>
    ''' Each of these members has its own number in 2000–2017, and a DUMMYMulti value is a distinct
    ''' type from the types it contains.
    ''' </summary>
    [DUMMYContractData] = 2001      'Information about a Dummy Contract (the ISIN specific information)
    [DUMMYContractMonthData] = 2002 'Information about a Dummy Contract's Contract Periods (what products this ISIN has available in the market)
    [DUMMYMarketData] = 2003        'A one time push of information about the overall status of a Dummy Contract's Contract Period (information about a Market)
    [DUMMYMarketDepth] = 2004       'A one time push of the market depth for market on the exchange that is not yet completely connected to the exchange.
    [DUMMYMarketOrder] = 2005       'A one time push of orders for market on the exchange that is not yet completely connected to the exchange.
    [DUMMYMarketUpdate] = 2006      'The constantly changing data for the market (best bid, best offer, traded volumes)
    [DUMMYMarketSettlement] = 2007  'One time push of the simulated settlment price for any dummy contract periods trading in it.
    [DUMMYControlMode] = 2008       'Should be sent buy the Dummy Exchange when an order has changed modes.  This would control testing for the Revision_API.CB Control Mode
    [DUMMYControlStatus] = 2009     'Should be sent by the Dummy Exchange when a new user is added to the system, or when Simulation Types have been changed (You can't use UDPs on markets that are using this simulator.)
    [DUMMYOrderSubmit] = 2010       'Should be sent by the Dummy Exchange when a new order is entered on the market.
    [DUMMYOrderRevise] = 2011       'Should be sent by the Dummy Exchange when an order is revised.
    [DUMMYOrderPull] = 2012         'Should be sent by the Dummy Exchange when an order is pulled (Cancelled).
    [DUMMYOrderStatus] = 2013       'Reserved.
    [DUMMYOrderFill] = 2014         'Should be sent by the Dummy Exchange when a fill is created.
    [DUMMYMulti] = 2015             'Used for containing multiple other DUMMY Messages in a single piece of UDP data
    [DUMMYConnectionData] = 2016    'Used to send connection information to the DUMMY Exchange
    [DUMMYOrderPullAll] = 2017      'Used to pull all orders on the dummy exchange at the same time.

    '********************************
    '* ICE Impact Messages
    '********************************
    [ICEImpactLogin] = 3000
    [ICEImpactProductDefintion] = 3001
    [ICEImpactMarketDataByMarketType] = 3002
    [ICEImpactMarketDataByMarketID] = 3003
    [ICEImpactDebug] = 3004

    [ICEImpactLogoutRequest] = 3005
    [ICEImpactLoginResponse] = 3006
    [ICEImpactProductDefinitionResponse] = 3007
    [ICEImpactMarketSnapshot] = 3008
    [ICEImpactMarketSnapshotOrder] = 3009
    [ICEImpactAddModifyOrder] = 3010
    [ICEImpactDeleteOrder] = 3011
    [ICEImpactTrade] = 3012
    [ICEImpactInvestigatedTrade] = 3013
    [ICEImpactCancelledTrade] = 3014
    [ICEImpactMarketStatistics] = 3015
    [ICEImpactMarketStateChange] = 3016
    [ICEImpactSystemText] = 3017
    [ICEImpactOpenInterest] = 3018
    [ICEImpactOpenPrice] = 3019
    [ICEImpactSettlementPrice] = 3020
    [ICEImpactMarketSnapshotOptionOrder] = 3021
    [ICEImpactAddModifyOptionOrder] = 3022
    [ICEImpactOptionTrade] = 3023
    [ICEImpactInvestigatedOptionTrade] = 3024
    [ICEImpactCancelledOptionTrade] = 3025
    [ICEImpactOptionMarketStatistics] = 3026
    [ICEImpactDebugResponse] = 3027
    [ICEImpactHeartbeat] = 3028
    [ICEImpactErrorResponse] = 3029
    [ICEImpactMessageBundleMarker] = 3030
    [ICEImpactOptionsProductDefinitionResponse] = 3031
    [ICEImpactHistoricalReplay] = 3032
    [ICEImpactHistoricalReplayResponse] = 3033
    [ICEImpactMarketEvent] = 3034
    [ICEImpactStripInfo] = 3035
    [ICEImpactMarkerIndexPrices] = 3036
    [ICEImpactEndOfDayMarketSummary] = 3037
    [ICEImpactPreOpenPriceIndicator] = 3038
    [ICEImpactOptionOpenInterest] = 3039
    [ICEImpactOptionSettlementPrice] = 3040
    [ICEImpactSnapshotPriceLevel] = 3041
    [ICEImpactAddPriceLevel] = 3042
    [ICEImpactChangePriceLevel] = 3043
    [ICEImpactDeletePriceLevel] = 3044
    [ICEImpactNewOptionMarketDefinition] = 3045
    [ICEImpactOptionStrategyDefinition] = 3046
    [ICEImpactIntervalPriceLimits] = 3047
    [ICEImpactFuturesStrategyDefinition] = 3048
    [ICEImpactNewOptionStrategyDefinition] = 3049
    [ICEImpactNewFuturesStrategyDefinition] = 3050
    [ICEImpactRFQ] = 3051
    [ICEImpactSpotMarketTrade] = 3052
    [ICEImpactSpecialFieldMessage] = 3053
    [ICEImpactClosePrice] = 3054
    [ICEImpactFixingTransition] = 3055
    [ICEImpactFixingLockdown] = 3056
    [ICEImpactFixingIndicativePrice] = 3057
    [ICEImpactIndicativeQuote] = 3058
    [ICEImpactTransactionEndMarkerForEmptyLastBundleMessage] = 3059
    [ICEImpactMulticastChannelGroups] = 3060
    [ICEImpactFragmentWrapperMessage] = 3061

    '********************************
    '* NorthTech Gateway for Eurex Exchange
    '********************************
    [NtKNLogin] = 4050
    [NtKNStatus] = 4051
    [NtKNHeartbeat] = 4052
    [NtKNUpdate] = 4053
    [NtKNDelete] = 4054
    [NtKNRequest] = 4055

    '********************************
    '* WebTrader Messages
    '********************************
    [WebTraderMessage] = 5000
    [WTHeartbeat] = 5001

    [WTAccountDetails] = 5010
    [WTAccountPosition] = 5011
    [WTPositionUpdate] = 5012
    [WTPositionPLOnly] = 5013
    [WTLookupCollection] = 5020
    [WTLookupEntry] = 5021

    [WTActiveMarketDetail] = 5030
    [WTActiveMarketUpdate] = 5031
    [WTMarketDepthUpdate] = 5032

    [WTOrderBookFinished] = 5040
    [WTOrderBookItem] = 5041
    [WTOrderBookRemove] = 5042
    [WTOrderBookUpdate] = 5043
    [WTUpdateCollection] = 5050

    [WTTradeHistory] = 5060
    [WTOrderHistory] = 5070

    [WTHistoryFailed] = 5081
    [WTHistoryReady] = 5082
    [WTOrderHistoryReport] = 5083
    [WTOrderFillReport] = 5084
    [WTOrderLegReport] = 5085
    [WTPositionHistoryReport] = 5086
    [WTReportFailed] = 5090
    [WTReportReady] = 5091
    [WTBadReportDate] = 5092

    ' Account notifications
    [WTAccountNotify] = 5100
    [WTDayChangeNotify] = 5101

    '***********************************************************
    '* LiffeXDP Gateway for Euronext Exchange Protocol
    '***********************************************************
    [LiffeXDPHeartbeat] = 6000
    [LiffeXDPHeartbeatResponse] = 6001
    [LiffeXDPRefreshRequest] = 6002
    [LiffeXDPRefreshResponse] = 6003
    [LiffeXDPRetransmissionRequest] = 6004
    [LiffeXDPRetransmissionResponse] = 6005
    [LiffeXDPGenericDerivativesMessage] = 6006
    [LiffeXDPExchangeMessage] = 6100
    [LiffeXDPMarketStatus] = 6101
    [LiffeXDPMarketUpdate] = 6102
    [LiffeXDPOpenInterest] = 6103
    [LiffeXDPOptionValuation] = 6104
    [LiffeXDPOutrightStandingData] = 6105
    [LiffeXDPProductAvailability] = 6106
    [LiffeXDPSettlementPrices] = 6107
    [LiffeXDPStrategyStandingData] = 6108
    [LiffeXDPValueAddedParameters] = 6109

    '***********************************************************
    '* CBOEDirect ECSM Messaging
    '***********************************************************
    [CBOECSMHeartbeat] = 6200
    [CBOECSMSecurityDefinition] = 6201
    [CBOECSMMarketRefresh] = 6202
    [CBOECSMMarketUpdate] = 6203
    [CBOECSMTicker] = 6204
    [CBOECSMEOP] = 6205
    [CBOECSMIncrementalRefresh] = 6206 'SBE
    [CBOECSMSnapshotFullRefresh] = 6207 'SBE
    [CBOECSMSecurityStatus] = 6208 'SBE
    [CBOECSMMarketDataRefresh] = 6209 'SBE
    [CBOECSMRecapUpdate] = 6210 'SBE
    [CBOECSMIndexValue] = 6211
    [CBOECSMSettlement] = 6212 'SBE
    [CBOECSMSummary] = 6213 'SBE
    [CBOECSMMarketDataControl] = 6214

    '********************************
    '* Eurex ETI Messages
    '********************************
    [EurexETIConnectionGatewayRequest] = 6300
    [EurexETIConnectionGatewayResponse] = 6301
    [EurexETISessionLogon] = 6302
    [EurexETISessionLogonResponse] = 6303
    [EurexETISessionLogout] = 6304
    [EurexETISessionLogoutResponse] = 6305
    [EurexETISessionLogoutNotification] = 6306
    [EurexETIHeartbeat] = 6307
    [EurexETIHeartbeatNotification] = 6308
    'Manual User Logon API allows exchange participants to perform a manual user logon.
    [EurexETIUserLogon] = 6309 'Equivalent to Login Message within FIX
    [EurexETIUserLogonResponse] = 6310 'Equivalent to LoginResponse Message within FIX
    [EurexETIUserLogout] = 6311 'Equivalent to Logout Message within FIX
    [EurexETIUserLogoutResponse] = 6312 'Equivalent to LogoutResponse Message within FIX
    [EurexETIThrottleUpdateNotification] = 6313
    'Market Data subscriptions
    [EurexETISubscribe] = 6314
    [EurexETISubscribeResponse] = 6315
    [EurexETIUnsubscribe] = 6316
    [EurexETIUnsubscribeResponse] = 6317
    'The retransmission handling in ETI allows a client to recover incoming ETI messages.
    [EurexETIRetransmit] = 6318
    [EurexETIRetransmitResponse] = 6319
    [EurexETIRetransmitOrderQuote] = 6320
    [EurexETIRetransmitOrderQuoteResponse] = 6321
    [EurexETIReject] = 6322
    'Adding an instrument
    [EurexETICreateStrategy] = 6323
    [EurexETICreateStrategyResponse] = 6324
    'Order Management API
    [EurexETINewOrderSingle] = 6325
    ''' <summary>
    ''' Numbers skipped in this block (6326, 6329, 6333, 6336, 6340, 6342–6344 and 6349–6363) belong
    ''' to no member of this enum.
    ''' </summary>
    [EurexETINewOrderMultiLeg] = 6327
    [EurexETINewOrderResponse] = 6328
    [EurexETIImmediateExecutionResponse] = 6330
    [EurexETIBookOrderExecution] = 6331
    [EurexETIReplaceOrderSingle] = 6332
    [EurexETIReplaceOrderMultiLeg] = 6334
    [EurexETIReplaceOrderResponse] = 6335
    [EurexETICancelOrderSingle] = 6337
    [EurexETICancelOrderMultiLeg] = 6338
    [EurexETICancelOrderResponse] = 6339
    [EurexETICancelOrderNotification] = 6341
    [EurexETIOrderMassCancellationNotification] = 6345
    [EurexETIExtendedOrderInformation] = 6346
    'Requesting quotes
    [EurexETIQuoteRequest] = 6347
    [EurexETIQuoteRequestResponse] = 6348
    'Trade notifications
    [EurexETITradeNotification] = 6364
    [EurexETITradeNotificationStatus] = 6365
    'Exchange status management
    [EurexETIServiceAvailability] = 6366
    [EurexETINews] = 6367
    [EurexETITradingSessionEvent] = 6368
    'Entitlement updates
    [EurexETIEntitlementNotification] = 6369
    'Risk management
    [EurexETIRiskNotification] = 6370
    [EurexETIMassCancellationEvent] = 6371
    'Recovery
    [EurexETIGapFill] = 6372
    'Dynamically send legal contractual issues
    [EurexETILegalNotification] = 6373
    'Logout Notification
    [EurexETIUserLogoutNotification] = 6374

    '********************************
    '* CME Growth and Transition Platform Messages
    '********************************
    'FIX Incremental message type
    [FIXMarketDataIncremental_CMEMDP3] = 6500

    'FIX Status messages
    [FIXSecurityStatus_CMEMDP3] = 6501
    ''' <summary>
    ''' The _CMEMDP3 members are separate values from the similarly named members in the 1000 block.
    ''' For example, FIXHeartbeat is 1002 but FIXHeartbeat_CMEMDP3 is 6503, so a Select Case branch
    ''' on one never matches the other.
    ''' </summary>
    [FIXQuoteRequest_CMEMDP3] = 6502

    'FIX Market Data Messages
    [FIXHeartbeat_CMEMDP3] = 6503
    [FIXMarketDataSnapshot_CMEMDP3] = 6504

    'FIX Startup and Definitions Messages
    [FIXSecurityDefinition_CMEMDP3] = 6505
    [FIXTradingSessionList_CMEMDP3] = 6506
    [FIXEndOfSecurityDefinition_CMEMDP3] = 6507
    [FIXEndOfSnapshot_CMEMDP3] = 6508


    '********************************
    '* Nasdaq Optique Market Data Gateway Messages
    '********************************

    'MDG Administrative Messages
    [OptiqMDGStartOfDay] = 6600
    [OptiqMDGEndOfDay] = 6601
    [OptiqMDGHealthStatus] = 6602

    'MDG Market Status Messages
    [OptiqMDGMarketStatusChange] = 6603

    'MDG Product & Trade Messages
    [OptiqMDGMarketUpdate] = 6604
    [OptiqMDGOrderUpdate] = 6605
    [OptiqMDGPriceUpdate] = 6606

    'MDG Static Data Messages
    [OptiqMDGOutRightStandingData] = 6607
    [OptiqMDGStrategyStandingData] = 6608
    [OptiqMDGContractStandingData] = 6609
    [OptiqMDGStandingData] = 6610
    [OptiqMDGExchange] = 6611

    'MDG Statistics Messages
    [OptiqMDGStatistics] = 6612

    'MDG Trade Retransmission Messages
    [OptiqMDGTradeRetransmissionStart] = 6613
    [OptiqMDGTradeRetransmissionEnd] = 6614
    [OptiqMDGFullTradeInformation] = 6615

    'MDG Snapshot Messages
    [OptiqMDGStartOfSnapshot] = 6616
    [OptiqMDGEndOfSnapshot] = 6617

    'MDG Further Optique MDG Messages
    [OptiqMDGRealTimeIndex] = 6619
    [OptiqMDGIndexSummary] = 6620
    [OptiqMDGTimetable] = 6621
    [OptiqMDGTechnicalNotification] = 6622

    '********************************
    '* CFE Pitch Messages
    '********************************
    [CFEPITCHOutgoingMessageWrapper] = 7000
    [CFEPITCHLogin] = 7001
    'If the same user ID is used to log in again then automatically a logout will be performed without sending a Logout packet,
    'first and then the new login request will be processed. During the period of 5 seconds during which the user is logged out,
    'if the previous user ID tries to login it would be considered a valid request and would be processed with the highest priority.
    [CFEPitchLoginResponse] = 7002
    [CFEPITCHGapRequest] = 7003
    [CFEPITCHGapResponse] = 7004
    [CFEPITCHSpinImageAvailable] = 7005
    [CFEPITCHSpinRequest] = 7006
    [CFEPITCHSpinResponse] = 7007
    [CFEPITCHSpinFinished] = 7008
    [CFEPITCHTime] = 7020
    [CFEPITCHAddOrderLong] = 7021
    [CFEPITCHAddOrderShort] = 7022
    'product will be made available on PITCH market data feed.It is expected that, in most cases,it will be similar to either AddOrder - long, or Add Order - Short, however,it will also be possible to allow for cases where the 2nd block is not present.Order Executed With Price/Size(21) Message Block
    [CFEPITCHOrderExecuted] = 7023
    [CFEPITCHOrderExecutedAtPriceSize] = 7024
    [CFEPITCHReduceSizeLong] = 7025
    [CFEPITCHReduceSizeShort] = 7026
    [CFEPITCHModifyOrderLong] = 7027
    [CFEPITCHModifyOrderShort] = 7028
    [CFEPITCHDeleteOrder] = 7029
    'A Trade message will be sent when an outright execution occurs on CFE, other than implied executions against the outright product that occur on other products that have the outright listed within the leg. Trade messages will also be sent when an outright is involved in un - leveraged spread crosses(these messages will always arrive after the other Order Executed messages in the cross). It is expected that, in most cases, they will be followed by 30 message block defined.The Trade message block will always be sent at the trade price; i.e. the inside quote for the outright.
    [CFEPITCHTradeLong] = 7030
    [CFEPITCHTradeShort] = 7031
    [CFEPITCHTradeBreak] = 7032
    [CFEPITCHEndOfSession] = 7033
    [CFEPITCHTradingStatus] = 7034
    [CFEPITCHUnitClear] = 7035
    [CFEPITCHTimeReference] = 7036
    [CFEPITCHSettlement] = 7037
    [CFEPITCHEndOfDaySummary] = 7038
    [CFEPITCHFuturesInstrumentDefinition] = 7039
    [CFEPITCHTransactionBegin] = 7040
    [CFEPITCHTransactionEnd] = 7041
    [CFEPITCHPriceLimits] = 7042

    '********************************
    '* Real Time Data (RTD) Messages
    '********************************

    [RTDConnection] = 8000
    [RTDAccountNotify] = 8001
    [RTDNotification] = 8002
    [RTDMarketDetailsRequest] = 8003
    [RTDMarketDetailsResponse] = 8004
    [RTDMarketDetails] = 8005
    [RTDMarketSubscription] = 8006
    [RTDMarketDepth] = 8007
    [RTDMarketRemove] = 8008
    [RTDAccountDetailsRequest] = 8009
    [RTDAccountDetailsResponse] = 8010
    [RTDAccountDetails] = 8011
    [RTDAccountSubscription] = 8012
    [RTDAccountUpdate] = 8013
    [RTDAccountRemove] = 8014
    [RTDPositionUpdate] = 8015
    [RTDMarketIdent] = 8016
    [RTDMarketHighLow] = 8017
    [RTDMarketSettlement] = 8018

    '********************************
    '* London Metal Exchange (LME) Messages
    '********************************

    'LMESourceRetransmissionMessageWrapper
    [LMESourceRetransmissionMessageWrapper] = 9000
    'LMESourceSequenceReset
    [LMESourceSequenceReset] = 9100
    'LMESourceLogonRequest
    [LMESourceLogon] = 9101
    'LMESourceLogonResponse
    [LMESourceLogonResponse] = 9102
    'LMESourceDisasterRecoverySignal
    [LMESourceDisasterRecoverySignal] = 9105
    'LMESourceRetransmissionRequest
    [LMESourceRetransmissionRequest] = 9201
    'LMESourceRetransmissionResponse
    [LMESourceRetransmissionResponse] = 9202
    'LMESourceRefreshComplete
    [LMESourceRefreshComplete] = 9203
    'LMESourceInstrumentDefinition
    [LMESourceInstrumentDefinition] = 9300
    'LMESourceSecurityDefinition
    [LMESourceSecurityDefinition] = 9301
    'LMESourceComboLegDefinition
    [LMESourceComboLegDefinition] = 9302
    'LMESourceStrikePriceTableDefinition
    [LMESourceStrikePriceTableDefinition] = 9303
    'LMESourceSecurityStatus
    [LMESourceSecurityStatus] = 9310
    'LMESourceAggregateOrderBookUpdate
    [LMESourceAggregateOrderBookUpdate] = 9353
    'LMESourceTopOfBook
    [LMESourceTopOfBook] = 9355
    ''' <summary>
    ''' These three are declared after 9353 and 9355 but carry lower numbers. Declaration order has
    ''' no effect because each value is explicit, and Enum.GetValues returns members sorted by
    ''' value, so 9350–9352 come before 9353 there.
    ''' </summary>
    [LMESourceTrade] = 9350
    [LMESourceEODTradeStatistic] = 9351
    [LMESourceTradeStatistic] = 9352
    'LMESourceNews
    [LMESourceNews] = 9360
    'LMESourceAsianReference
    [LMESourceAsianReference] = 9361
    'LMESourceHeartbeat
    [LMESourceHeartbeat] = 9362

    '********************************
    '* Authentication messages
    '********************************
    [AuthenticationTokenRequest] = 10000
    [AuthenticationTokenResponse] = 10001

    '********************************
    '* Identity Verification
    '********************************
    [SumSubAccessTokenRequest] = 15000
    [SumSubAccessTokenResponse] = 15001

End Enum
