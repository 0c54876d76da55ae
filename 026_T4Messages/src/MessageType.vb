''' <summary>
''' Assigns a fixed integer code to each kind of message the program sends or receives, so a
''' message's type can travel as a number and be read back as a named value. Values are grouped in
''' numbered blocks: connection control near zero, then account, order, market and chart messages in
''' the hundreds, then per-feed blocks from 1000 upward. Source order does not always follow the
''' numbers. Some members carry an Api.ApiName string or an Obsolete warning, and the tail adds
''' alias names that reuse existing values plus new names from 20000 up that share no value with any
''' earlier member.
''' </summary>
Public Enum MessageType
    ''' <summary>
    ''' Heartbeat is 0, which is the default of any MessageType field or variable, so an unset type
    ''' reads as Heartbeat. The later aliases MsgHeartbeat, TimerHeartbeat and None also equal 0,
    ''' which makes four names for this one value.
    ''' </summary>
    <Api.ApiName("heartbeat")>
    Heartbeat = 0
    ''' <summary>
    ''' HeartbeatResponse (1) and Disconnecting (2) each get a second name further down,
    ''' MsgHeartbeatResponse and MsgDisconnectNotice, and Disconnecting also gets Disconnected. Enum
    ''' comparison is by value, so each alias tests equal to the member it names.
    ''' </summary>
    HeartbeatResponse = 1
    Disconnecting = 2

    ' --- Raw data ---
    RawData = 3

    ' --- Allowed to connect with no login ---
    Connecting = 4

    ' -- data from server to client...
    XMLData = 5
    ''' <summary>
    ''' TextData is 8 while the next member in the source is 6, and no member has the value 7. Every
    ''' member here takes its explicit number rather than its position, so moving lines changes
    ''' nothing. A member added without "= n" would take the value of the member written above it
    ''' plus one, and that value could already be in use.
    ''' </summary>
    TextData = 8

    ' -- Public and broadcast messages...
    PrivilegedLoginAnnouncement = 6

    ' --- Login and user management routines...
    Login = 10          ' User login message
    ''' <summary>
    ''' TwoFactorAuthentication (11) can also be written as Msg2FACode further down, and both names
    ''' send 11.
    ''' </summary>
    TwoFactorAuthentication = 11
    UserAccounts = 12   ' Exchange user account management stuff (for changing your account nickname)
    ''' <summary>
    ''' 13 is not assigned, so the login group runs 10 to 12 and then 14 to 22.
    ''' </summary>
    UserSettings = 14
    ''' <summary>
    ''' ConnectionSettings (15) is also MsgConnectionSettings in the alias section.
    ''' </summary>
    ConnectionSettings = 15
    LicenseCheck = 16   ' Exchange license checking routine.
    ChangePassword = 17
    ChangePasswordResponse = 18
    ''' <summary>
    ''' The alias LoginResponse near the end equals this member, so code written against either
    ''' LoginResponse or LoginResponse2 sends and matches 19. No member has a separate value for
    ''' LoginResponse.
    ''' </summary>
    LoginResponse2 = 19
    <Api.ApiName("notification")>
    Notification = 20
    BanIP = 21
    MissingResource = 22

    ''' <summary>
    ''' The 20s run stops at 22 and resumes at 30, leaving 23 to 29 unassigned. ChangeSSI,
    ''' ChangeSSIResponse and SSIChallenge then take 30 to 32; the blank lines between them have no
    ''' effect on the values.
    ''' </summary>
    ChangeSSI = 30

    ChangeSSIResponse = 31

    SSIChallenge = 32

    IdentityStatusUpdate = 40
    UserClearingExchange = 41
    ''' <summary>
    ''' MessageArray, Compressed and Partitioned sit together at 50 to 52. Compressed is also
    ''' reachable as MsgCompressed.
    ''' </summary>
    MessageArray = 50
    Compressed = 51
    Partitioned = 52
    ConnectionLogMessageWrapper = 53
    ''' <summary>
    ''' The Trace members form a contiguous run from 70 to 74.
    ''' </summary>
    TraceSubscribe = 70
    TraceMessage = 71
    TracePerformance = 72
    TracePerformanceMulti = 73
    TracePortStatus = 74
    ''' <summary>
    ''' The account block starts at 101 and runs to 144. It leaves 104, 116, 119, 120 and 131
    ''' unassigned.
    ''' </summary>
    <Api.ApiName("accountDetails")>
    AccountDetails = 101
    AccountSubscribe = 102
    AccountExchangeSubscribe = 103
    AccountDayChange = 105
    AccountName = 106
    AccountBalance = 107
    AccountNotify = 108
    AccountInstruction = 109
    AccountDetailsMulti = 110
    AccountUpdateMulti = 111
    AccountPositionMulti = 112
    AccountExecutingGroup = 113
    AccountExecutingGroupList = 114
    AccountDelete = 115
    AccountMulti = 117
    AccountLoadedList = 118
    AccountLoad = 121
    ''' <summary>
    ''' Obsolete with False as its second argument makes each reference to AccountComplete a
    ''' compiler warning that shows this text, not an error, so existing callers still build. The
    ''' same applies to every other Obsolete member in this enum.
    ''' </summary>
    <Obsolete("Not needed when all servers are running 4.7.15", False)>
    AccountComplete = 122
    AccountOrderUpdate = 123
    <Api.ApiName("accountCurrency")>
    AccountCurrency = 124
    AccountContract = 125
    <Obsolete("Not needed when all servers are running 4.7.15", False)>
    AccountBOPosition = 126
    ''' <summary>
    ''' AccountDetails2 (127) has no ApiName attribute, while the 128 to 130 members after it each
    ''' have one.
    ''' </summary>
    AccountDetails2 = 127
    ''' <summary>
    ''' AccountUpdate2 (128) carries the name string "accountUpdate", and so does AccountUpdate3
    ''' (141). The string alone therefore does not tell 128 and 141 apart. The alias AccountSummary
    ''' equals 128, not 141.
    ''' </summary>
    <Api.ApiName("accountUpdate")>
    AccountUpdate2 = 128
    ''' <summary>
    ''' AccountPosition2 (129) is what the later alias AccountPosition resolves to, so both names
    ''' send 129.
    ''' </summary>
    <Api.ApiName("position")>
    AccountPosition2 = 129
    ''' <summary>
    ''' AccountSnapshot (130) also has the names Account and MsgAccountSnapshot further down: three
    ''' names for one value.
    ''' </summary>
    <Api.ApiName("accountSnapshot")>
    AccountSnapshot = 130
    AccountImport = 132
    AccountBOPositionD = 133
    AccountBOBalanceDetails = 134
    AccountBalanceChange = 135
    AccountGroupUpdate = 136
    AccountGroupSnapshot = 137
    AccountProfitSubscribe = 138
    <Api.ApiName("positionProfit")>
    AccountPositionProfit = 139
    <Api.ApiName("accountProfit")>
    AccountProfit = 140
    <Api.ApiName("accountUpdate")>
    AccountUpdate3 = 141
    ''' <summary>
    ''' AccountUpdateKafka, AccountSnapshotRequest and AccountServerMaintenanceMode close the
    ''' account block at 142 to 144, directly after the attributed 139 to 141 members.
    ''' </summary>
    AccountUpdateKafka = 142
    AccountSnapshotRequest = 143
    AccountServerMaintenanceMode = 144
    ''' <summary>
    ''' The firm members fill 150 to 156 with no gaps.
    ''' </summary>
    FirmDetails = 150
    FirmContract = 151
    FirmUpdate = 152
    FirmBalance = 153
    FirmClearingExchange = 154
    FirmSnapshot = 155
    FirmSubscribe = 156
    ''' <summary>
    ''' The news members fill 170 to 175. NewsIndicatorList at 175 comes after NewsComplete at 174
    ''' rather than beside NewsIndicator at 172.
    ''' </summary>
    NewsCategoryList = 170
    NewsStory = 171
    NewsIndicator = 172
    NewsSubscribe = 173
    NewsComplete = 174
    NewsIndicatorList = 175
    ''' <summary>
    ''' The contract data members pair each request with its reply at the next number. For example,
    ''' FirmContractDataRequest is 180 and FirmContractData is 181, and likewise 182/183, 184/185
    ''' and 186/187.
    ''' </summary>
    FirmContractDataRequest = 180
    FirmContractData = 181
    UserContractDataRequest = 182
    UserContractData = 183
    FirmContractDataHistoryRequest = 184
    FirmContractDataHistory = 185
    UserContractDataHistoryRequest = 186
    UserContractDataHistory = 187
    ''' <summary>
    ''' The order block mixes three families: unsuffixed Ex and Order members, most marked Obsolete,
    ''' and D-suffixed members such as this one (202) and OrderUpdateD (261) that carry no Obsolete
    ''' attribute.
    ''' </summary>
    ExOrderUpdateSentD = 202
    ExOrderUpdateStatusTextD = 203
    OrderStatusRequest = 204
    OrderTag = 206
    OrderAddPitTrade = 207
    OrderPerformance3 = 208
    ''' <summary>
    ''' 210 to 214 and 217 warn in terms of clients, and 216 is unassigned. The ExOrderUpdate
    ''' members from 220 warn in terms of servers instead. The text only changes the warning shown.
    ''' </summary>
    <Obsolete("Not needed when all clients are running 4.7.14", False)>
    OrderUpdateMulti = 210
    <Obsolete("Not needed when all clients are running 4.7.14", False)>
    OrderUpdate = 211
    <Obsolete("Not needed when all clients are running 4.7.14", False)>
    OrderUpdateFailed = 212
    <Obsolete("Not needed when all clients are running 4.7.14", False)>
    OrderUpdateStatus = 213
    <Obsolete("Not needed when all clients are running 4.7.14", False)>
    OrderUpdateTrade = 214
    ''' <summary>
    ''' OrderHistoryRequest (215) has no attribute. Its D form, OrderHistoryRequestD, is 267 and is
    ''' written near the end of the enum.
    ''' </summary>
    OrderHistoryRequest = 215
    <Obsolete("Not needed when all clients are running 4.7.14", False)>
    OrderUpdateTradeLeg = 217
    ''' <summary>
    ''' The D members 218 and 219 come before the obsolete unsuffixed 220 to 231, and the remaining
    ''' D forms continue from 232 to 239.
    ''' </summary>
    ExOrderUpdateSubmissionD = 218
    ExOrderUpdateMultiD = 219
    <Obsolete("Not needed when all servers are running 4.7.15", False)>
    ExOrderUpdateMulti = 220
    <Obsolete("Not needed when all servers are running 4.7.15", False)>
    ExOrderUpdateSubmission = 221
    <Obsolete("Not needed when all servers are running 4.7.15", False)>
    ExOrderUpdateRevision = 222
    <Obsolete("Not needed when all servers are running 4.7.15", False)>
    ExOrderUpdatePull = 223
    <Obsolete("Not needed when all servers are running 4.7.15", False)>
    ExOrderUpdateSent = 224
    <Obsolete("Not needed when all servers are running 4.7.15", False)>
    ExOrderUpdateTrade = 225
    <Obsolete("Not needed when all servers are running 4.7.15", False)>
    ExOrderUpdateSubmission2 = 226
    <Obsolete("Not needed when all servers are running 4.7.15", False)>
    ExOrderUpdateTradeLeg = 227
    <Obsolete("Not needed when all servers are running 4.7.15", False)>
    ExOrderUpdateHandover = 228
    <Obsolete("Not needed when all servers are running 4.7.15", False)>
    ExOrderUpdateStatus = 229
    <Obsolete("Not needed when all servers are running 4.7.15", False)>
    ExOrderUpdateStatusText = 230
    <Obsolete("Not needed when all servers are running 4.7.15", False)>
    ExOrderUpdateImport = 231
    ExOrderUpdateHandoverD = 232
    ExOrderUpdateImportD = 233
    ExOrderUpdateRevisionD = 234
    ExOrderUpdateStatusD = 235
    ExOrderUpdateSubmission2D = 236
    ExOrderUpdateTradeD = 237
    ExOrderUpdateTradeLegD = 238
    ExOrderUpdatePullD = 239
    ''' <summary>
    ''' The second-generation OrderUpdate members at 240 to 245 are all marked obsolete, as the
    ''' first generation at 210 to 217 is.
    ''' </summary>
    <Obsolete("Not needed when all clients are running 4.7.14", False)>
    OrderUpdateMulti2 = 240
    <Obsolete("Not needed when all clients are running 4.7.14", False)>
    OrderUpdate2 = 241
    <Obsolete("Not needed when all clients are running 4.7.14", False)>
    OrderUpdateFailed2 = 242
    <Obsolete("Not needed when all clients are running 4.7.14", False)>
    OrderUpdateStatus2 = 243
    <Obsolete("Not needed when all clients are running 4.7.14", False)>
    OrderUpdateTrade2 = 244
    <Obsolete("Not needed when all clients are running 4.7.14", False)>
    OrderUpdateTradeLeg2 = 245
    ''' <summary>
    ''' OrderSubmission2 to OrderTradeHistoryResponse take 250 to 256 with no attributes. The last
    ''' two are a request and its response at consecutive numbers.
    ''' </summary>
    OrderSubmission2 = 250
    OrderRevision2 = 251
    OrderPull2 = 252
    OrderHistory2 = 253
    OrderHistoryItem2 = 254
    OrderTradeHistoryRequest = 255
    OrderTradeHistoryResponse = 256
    ''' <summary>
    ''' OrderUpdateD to OrderUpdateTradeLegD fill 261 to 266. The aliases OrderConfirmation,
    ''' OrderFailed, OrderStatus, OrderTrade and OrderTradeLeg resolve to 262 to 266 in that order.
    ''' No alias resolves to 261.
    ''' </summary>
    <Api.ApiName("orderUpdate")>
    OrderUpdateD = 261
    ''' <summary>
    ''' OrderUpdateMultiD (262) has no ApiName attribute, while the 261 and 263 to 266 members
    ''' around it do.
    ''' </summary>
    OrderUpdateMultiD = 262
    <Api.ApiName("orderFailed")>
    OrderUpdateFailedD = 263
    <Api.ApiName("ordertatus")>
    OrderUpdateStatusD = 264
    <Api.ApiName("orderTrade")>
    OrderUpdateTradeD = 265
    <Api.ApiName("orderTradeLeg")>
    OrderUpdateTradeLegD = 266
    ''' <summary>
    ''' ExchangeRequest is 300 and ContractRequest is 303, so 301 and 302 are unassigned.
    ''' </summary>
    ExchangeRequest = 300
    ContractRequest = 303
    ''' <summary>
    ''' The aliases InstrumentDetailsMulti and MsgContractDetailsMulti resolve to this value, 305,
    ''' not to ContractDetailsMultiD at 327.
    ''' </summary>
    ContractDetailsMulti = 305
    ''' <summary>
    ''' ExchangeDetails2 (311) is also MsgExchangeDetails2.
    ''' </summary>
    <Api.ApiName("exchangeDetails")>
    ExchangeDetails2 = 311
    ''' <summary>
    ''' ContractDetails2 (312) is also named InstrumentDetails and MsgContractDetails2. The D form
    ''' ContractDetailsD (326) has no alias and no attribute.
    ''' </summary>
    <Api.ApiName("contractDetails")>
    ContractDetails2 = 312
    ContractSnapshotRequest = 315
    ''' <summary>
    ''' ContractSnapshotResponse (316) is obsolete. ContractSnapshotResponseD at 322 carries the
    ''' "contractSnapshotResponse" name string.
    ''' </summary>
    <Obsolete("Not needed when all clients are running 4.7.14", False)>
    ContractSnapshotResponse = 316
    ContractTradeSubscribe = 317
    <Obsolete("Not needed when all clients are running 4.7.14", False)>
    ContractTrade = 318
    ''' <summary>
    ''' SubscriptionCount takes 319 between the trade and quote subscription members.
    ''' </summary>
    SubscriptionCount = 319
    ContractQuoteSubscribe = 320
    <Obsolete("Not needed when all clients are running 4.7.14", False)>
    ContractQuote = 321
    <Api.ApiName("contractSnapshotResponse")>
    ContractSnapshotResponseD = 322
    ''' <summary>
    ''' ContractTradeD (323) has its own obsolete text, different from the client text above, and
    ''' ContractTradeD2 (325) carries the "contractTrade" name string.
    ''' </summary>
    <Obsolete("Not needed when all clients are on 4.7.24", False)>
    ContractTradeD = 323
    ''' <summary>
    ''' ContractQuoteD (324) and ContractQuoteD2 (328) both carry "contractQuote", so that string
    ''' matches two values.
    ''' </summary>
    <Api.ApiName("contractQuote")>
    ContractQuoteD = 324
    <Api.ApiName("contractTrade")>
    ContractTradeD2 = 325
    ContractDetailsD = 326
    ContractDetailsMultiD = 327
    <Api.ApiName("contractQuote")>
    ContractQuoteD2 = 328
    ''' <summary>
    ''' The skew members are 350 to 352, and both ContractSkew and ContractSkew2 follow the single
    ''' subscribe member.
    ''' </summary>
    ContractSkewSubscribe = 350
    ContractSkew = 351
    ContractSkew2 = 352
    ''' <summary>
    ''' "marketDetails" is on both MarketDetails (400) and MarketDetailsD (435). The alias Details
    ''' resolves to 400.
    ''' </summary>
    <Api.ApiName("marketDetails")>
    MarketDetails = 400
    ''' <summary>
    ''' "marketDetailsMulti" is on both 401 and MarketDetailsMultiD (437). The alias DetailsMulti
    ''' resolves to 401.
    ''' </summary>
    <Api.ApiName("marketDetailsMulti")>
    MarketDetailsMulti = 401
    <Api.ApiName("marketDepthSubscribe")>
    MarketDepthSubscribe = 402
    <Api.ApiName("marketDepthSubscribeReject")>
    MarketDepthSubscribeReject = 403
    ''' <summary>
    ''' The obsolete market members at 405, 407, 408, 412, 414, 415 and 417 to 420 and 422 have
    ''' D-suffixed counterparts with matching names at 427 to 434. For example, MarketDepthTrade is
    ''' 405 and MarketDepthTradeD is 428.
    ''' </summary>
    <Obsolete("Not needed when all clients are running 4.7.14", False)>
    MarketDepthTrade = 405
    <Api.ApiName("marketDepthRequest")>
    MarketDepthRequest = 406
    <Obsolete("Not needed when all clients are running 4.7.14", False)>
    MarketSettlement = 407
    <Obsolete("Not needed when all clients are running 4.7.14", False)>
    MarketHighLow = 408
    ''' <summary>
    ''' MarketCreationRequest (410) and MarketFilterRequest (411) take the values between
    ''' MarketHighLow (408) and MarketTradeVolume (412). Nothing is assigned to 409.
    ''' </summary>
    <Api.ApiName("marketCreationRequest")>
    MarketCreationRequest = 410
    <Api.ApiName("marketFilterRequest")>
    MarketFilterRequest = 411
    <Obsolete("Not needed when all clients are running 4.7.14", False)>
    MarketTradeVolume = 412
    <Obsolete("Not needed when all clients are running 4.7.14", False)>
    MarketTradeHistory = 414
    ''' <summary>
    ''' MarketDepth2 (415) is obsolete. The alias names MarketDepth and Depth both resolve to
    ''' MarketDepthD (427), not to 415.
    ''' </summary>
    <Obsolete("Not needed when all clients are running 4.7.14", False)>
    MarketDepth2 = 415
    ''' <summary>
    ''' MarketIdent (416) is also Ident in the alias section.
    ''' </summary>
    <Api.ApiName("marketIdent")>
    MarketIdent = 416
    <Obsolete("Not needed when all clients are running 4.7.14", False)>
    MarketSettlement2 = 417
    ''' <summary>
    ''' The alias HighLow2 resolves to this obsolete 418, while HighLow resolves to MarketHighLowD
    ''' (430). The two aliases differ in value even though their names suggest one family.
    ''' </summary>
    <Obsolete("Not needed when all clients are running 4.7.14", False)>
    MarketHighLow2 = 418
    <Obsolete("Not needed when all clients are running 4.7.14", False)>
    MarketPriceLimits = 419
    <Obsolete("Not needed when all clients are running 4.7.14", False)>
    MarketDepthTrade2 = 420
    <Obsolete("Not needed when all clients are running 4.7.14", False)>
    MarketSnapshot = 422
    ''' <summary>
    ''' MarketRFQ (423) is also reachable as RFQ.
    ''' </summary>
    <Api.ApiName("marketRFQ")>
    MarketRFQ = 423
    ''' <summary>
    ''' CreateUDS and CreateUDSResponse are a request and reply at 424 and 425. CreateMarket and
    ''' CreateMarketResponse follow the same pattern at 438 and 439.
    ''' </summary>
    <Api.ApiName("createUDS")>
    CreateUDS = 424
    <Api.ApiName("createUDSResponse")>
    CreateUDSResponse = 425
    ''' <summary>
    ''' "marketDetailsAndDependencies" is on both 426 and MarketDetailsAndDependenciesD (436).
    ''' </summary>
    <Api.ApiName("marketDetailsAndDependencies")>
    MarketDetailsAndDependencies = 426
    <Api.ApiName("marketDepth")>
    MarketDepthD = 427
    <Api.ApiName("marketDepthTrade")>
    MarketDepthTradeD = 428
    <Api.ApiName("marketSettlement")>
    MarketSettlementD = 429
    <Api.ApiName("marketHighLow")>
    MarketHighLowD = 430
    <Api.ApiName("marketTradeVolume")>
    MarketTradeVolumeD = 431
    <Api.ApiName("marketTradeHistory")>
    MarketTradeHistoryD = 432
    <Api.ApiName("marketPriceLimits")>
    MarketPriceLimitsD = 433
    ''' <summary>
    ''' MarketSnapshotD (434) has two more names, Snapshot and Msg_MarketSnapshotD.
    ''' </summary>
    <Api.ApiName("marketSnapshot")>
    MarketSnapshotD = 434
    <Api.ApiName("marketDetails")>
    MarketDetailsD = 435
    <Api.ApiName("marketDetailsAndDependencies")>
    MarketDetailsAndDependenciesD = 436
    <Api.ApiName("marketDetailsMulti")>
    MarketDetailsMultiD = 437
    <Api.ApiName("createMarket")>
    CreateMarket = 438
    <Api.ApiName("createMarketResponse")>
    CreateMarketResponse = 439
    ''' <summary>
    ''' The market-by-order members fill 440 to 443, subscribe first and then reject, snapshot and
    ''' update.
    ''' </summary>
    <Api.ApiName("marketByOrderSubscribe")>
    MarketByOrderSubscribe = 440
    <Api.ApiName("marketByOrderReject")>
    MarketByOrderReject = 441
    <Api.ApiName("marketByOrderSnapshot")>
    MarketByOrderSnapshot = 442
    <Api.ApiName("marketByOrderUpdate")>
    MarketByOrderUpdate = 443
    ''' <summary>
    ''' ChartData (451) has its own obsolete text. The later alias ChartDataResponse equals 451 but
    ''' has no Obsolete attribute of its own.
    ''' </summary>
    <Obsolete("This value not needed when T4API.40.dll is not needed.", False)>
    ChartData = 451
    ''' <summary>
    ''' Each chart request is followed by its reply at the next number: 452/453, 457/458, 459/460,
    ''' 461/462 and 463/464. The aliases ChartData2Response and ChartData3Response resolve to 458
    ''' and 460.
    ''' </summary>
    ChartContractDataRequest = 452
    ChartContractData = 453
    ChartDataBatchRequest = 457
    ChartDataBatch = 458
    ChartConsolidatedDataRequest = 459
    ChartConsolidatedData = 460
    ChartCacheGenerationRequest = 461
    ChartCacheGeneration = 462
    ChartAggregatedDataRequest = 463
    ChartAggregatedData = 464
    ''' <summary>
    ''' The exchange members fill 500 to 506 with no gaps.
    ''' </summary>
    ExchangeLoginList = 500
    ExchangeQuotePull = 501
    ExchangeControl = 502
    ExchangeContractList = 503
    ExchangeCreateStrategyMarket = 504
    ExchangeSnapshotComplete = 505
    ExchangeInstrumentComplete = 506
    ''' <summary>
    ''' The RD members are 600 to 603 and then 605, leaving 604 unassigned.
    ''' </summary>
    RDGetFile = 600
    RDFile = 601
    RDSaveFile = 602
    RDSQLRequest = 603
    RDSQLXMLResult = 605

    ''' <summary>
    ''' StatusSubscribe and UserHandlerStatus take 703 and 704. No member uses 700 to 702.
    ''' </summary>
    StatusSubscribe = 703
    UserHandlerStatus = 704

    ''' <summary>
    ''' The automation members fill 801 to 809 with no gaps.
    ''' </summary>
    AutomationUserLoad = 801
    AutomationUserLoadedList = 802
    AutomationUserDetails = 803
    AutomationSubmission = 804
    AutomationRevision = 805
    AutomationControl = 806
    AutomationUpdate = 807
    AutomationUserSubscribe = 808
    AutomationUserSnapshot = 809

    UserMessagingToken = 875
    UpdateMessagingTokens = 876

    BannerRefresh = 900

    ' --- FIX API messages ---
    FIXFreeText = 1000                'FIX Broadcast
    ''' <summary>
    ''' The FIX-named members fill 1000 to 1034 with no gaps, and each has the same trailing note.
    ''' </summary>
    FIXLogin = 1001                   'FIX Broadcast
    FIXHeartbeat = 1002               'FIX Broadcast
    FIXTestRequest = 1003             'FIX Broadcast
    FIXResendRequest = 1004           'FIX Broadcast
    FIXRejectSession = 1005           'FIX Broadcast
    FIXSequenceReset = 1006           'FIX Broadcast
    FIXLogout = 1007                  'FIX Broadcast
    FIXNewOrder = 1008                'FIX Broadcast
    FIXCancel = 1009                  'FIX Broadcast
    FIXCancelReplace = 1010           'FIX Broadcast
    FIXStatusRequest = 1011           'FIX Broadcast
    FIXCancelReject = 1012            'FIX Broadcast
    FIXExecutionReport = 1013         'FIX Broadcast
    FIXBusinessReject = 1014          'FIX Broadcast
    FIXSecurityDefinitionRequest = 1015  'FIX Broadcast
    FIXSecurityDefinition = 1016      'FIX Broadcast
    FIXMarketDataRequest = 1017       'FIX Broadcast
    FIXMarketDataSnapshot = 1018      'FIX Broadcast
    FIXMarketDataIncremental = 1019   'FIX Broadcast
    FIXMarketDataReject = 1020        'FIX Broadcast
    FIXSecurityStatus = 1021          'FIX Broadcast
    FIXNews = 1022                    'FIX Broadcast
    FIXTraderLogin = 1023             'FIX Broadcast
    FIXTraderLogout = 1024            'FIX Broadcast
    FIXTraderLoginResponse = 1025     'FIX Broadcast
    FIXTraderLogoutResponse = 1026    'FIX Broadcast
    FIXQuoteRequest = 1027            'FIX Broadcast
    FIXGeneric = 1028                 'FIX Broadcast
    FIXSecurityListRequest = 1029     'FIX Broadcast
    FIXSecurityList = 1030            'FIX Broadcast
    FIXSecurityStatusRequest = 1031   'FIX Broadcast
    FIXTradingSessionStatusRequest = 1032 'FIX Broadcast
    FIXTradingSessionStatus = 1033    'FIX Broadcast
    FIXEmail = 1034                   'FIX Broadcast

    ' --- Internal no-FIX messages
    FixUserNotification = 1035
    ''' <summary>
    ''' 1035 and 1036 fall inside the FIX-named numbering under their own heading. The value alone
    ''' does not put a message in either group; only the heading separates them.
    ''' </summary>
    FixContractAvailability = 1036

    ' --- FIX API messages ---
    FIXQuoteAcknowledgment = 1037     'FIX Broadcast
    ''' <summary>
    ''' After 1044 the numbering skips 1045 and 1046 and resumes at 1047.
    ''' </summary>
    FIXCollateralInquiry = 1038       'FIX Broadcast
    FIXCollateralInquiryAck = 1039    'FIX Broadcast
    FIXCollateralReport = 1040      '(fixTypeFIXASCollateralReport) 	 FIX Broadcast
    FIXMarketDataReport = 1041      '(fixTypeFIXASMarketDataReport)    FIX Broadcast
    FIXSecurityMassStateChange = 1042   '    (Was named FIXASMarketDataReport wrongly in spec)
    FIXMarketDataCrossRequest = 1043    '43 	MarketDataCrossRequest
    FIXSecurityDefinitionUpdateReport = 1044  '(fixTypeFIXASUDSDefinition) 	FIX Broadcast
    ''' <summary>
    ''' FIXUserRequest and FIXUserResponse are a request and reply at 1047 and 1048.
    ''' </summary>
    FIXUserRequest = 1047             '(fixTypeFIXUserRequest)           FIX Broadcast
    FIXUserResponse = 1048            '(fixTypeFIXUserResponse)          FIX Broadcast
    FIXNewOrderMultiLeg = 1049        '(fixTypeFIXNewOrderMultiLeg)   	 FIX Broadcast
    FIXMultilegOrderCancelReplace = 1050 '50 	MultilegOrderCancelReplace	NOT SUPPORTED AS YET. REQUIRED FOR US-ELECTRONIC
    ''' <summary>
    ''' FIXMarketDefinition jumps to 1056 and FIXNewOrderList to 1064, leaving 1051 to 1055 and 1057
    ''' to 1063 unassigned.
    ''' </summary>
    FIXMarketDefinition = 1056        'FIX Broadcast
    FIXNewOrderList = 1064            'FIX Broadcast
    FIXListCancelRequest = 1065       'FIX Broadcast
    FIXUserDefinedStrategy = 1066     'FIX Broadcast Whereas a list is a basket of instruments traded on a particular exchange, a user defined strategy is a strategy  definition where the individual legs of the strategy can be traded on different exchanges. Normally they will trade on the same market, but will trade on different markets in the case of a strategy with one leg representing an option on a future and the other leg representing an underlying future.
    FIXNewOrderCross = 1067           '67 	New Order Cross 	Support required for Euronext but not for ICE/DV
    ''' <summary>
    ''' FixAllocation to FixQuoteCancel fill 1068 to 1070, and FixAllocationAck takes 1071 under the
    ''' internal heading.
    ''' </summary>
    FixAllocation = 1068
    FixMassQuote = 1069
    FixQuoteCancel = 1070

    ' --- Internal no-FIX messages
    FixAllocationAck = 1071

    ''' <summary>
    ''' 1072 to 1079 continue the FIX-named numbering directly after 1071.
    ''' </summary>
    FIXOrderMassStatusRequest = 1072  'FIX Broadcast
    FIXConfirmationAck = 1073         'FIX Broadcast
    FIXOrderMassCancelRequest = 1074  'FIX Broadcast
    FIXOrderMassCancelReport = 1075   'FIX Broadcast
    FIXTradeCancel = 1076             'FIX Broadcast
    FIXDontKnowTrade = 1077           'FIX Broadcast
    FIXEuronextInstrumentSynchronizationList = 1078   'In progress (not yet implemented in spec)
    FIXEuronextSynchronizationTime = 1079             'In progress (not yet implemented in spec)
    ' -- New v5 ---
    FIXAccountRequest = 1080
    ''' <summary>
    ''' The members under the "New v5" heading fill 1080 to 1084.
    ''' </summary>
    FIXAccountReport = 1081
    FIXRequestForPositions = 1082
    FIXRequestForPositionsAck = 1083
    FIXPositionReport = 1084


    ' -- DUMMY inner exchange API ---
    DUMMYExchangeData = 2000     '(messageTypeDummyExchangeData)
    ''' <summary>
    ''' The DUMMY members fill 2000 to 2017 with no gaps, 18 values in all.
    ''' </summary>
    DUMMYContractData = 2001     '(messageTypeDummyContractData)
    DUMMYContractMonthData = 2002    '(messageTypeDummyContractMonthData)
    DUMMYMarketData = 2003       '(messageTypeDummyMarketData)
    DUMMYMarketDepth = 2004      '(messageTypeDummyMarketDepth)
    DUMMYMarketOrder = 2005      '(messageTypeDummyMarketOrder)
    DUMMYMarketUpdate = 2006     '(messageTypeDummyMarketUpdate)
    DUMMYMarketSettlement = 2007 '(messageTypeDummyMarketSettlement)
    DUMMYControlMode = 2008      '(messageTypeDummyControlMode)
    DUMMYControlStatus = 2009        '(messageTypeDummyControlStatus)
    DUMMYOrderSubmit = 2010      '(messageTypeDummyOrderSubmit)
    DUMMYOrderRevise = 2011      '(messageTypeDummyOrderRevise)
    DUMMYOrderPull = 2012        '(messageTypeDummyOrderPull)
    DUMMYOrderStatus = 2013      '(messageTypeDummyOrderStatus)
    DUMMYOrderFill = 2014            '(messageTypeDummyOrderFill)
    DUMMYMulti = 2015            'For testing of large messages in an attempt to trap buffer overflows.
    DUMMYConnectionData = 2016   '(messageTypeDummyConnectionData)
    DUMMYOrderPullAll = 2017     'Pull all messagma from this x Owner/group. Used to pull all orders when self-cross guard appplies.

    ' -- ICE Impact exchange API
    ICEImpactLogin = 3000         '(messageTypeICEImpactLogin)
    ''' <summary>
    ''' The ICEImpact members run without a gap from 3000 to 3061, 62 values, across all of their
    ''' sub-headings.
    ''' </summary>
    ICEImpactProductDefintion = 3001     '(messageTypeICEImpactProductDefintion)
    ICEImpactMarketDataByMarketType = 3002   'MarketType message for MCX
    ICEImpactMarketDataByMarketID = 3003     'ICEImpact marketId message
    ICEImpactDebug = 3004         '(messageTypeICEImpactDebug)
    ICEImpactLogoutRequest = 3005     'No longer in code. 8Apr2014
    ICEImpactLoginResponse = 3006     'LoginResponseMessage
    ICEImpactProductDefinitionResponse = 3007     'ProductDefinitionResponseMessage
    ICEImpactMarketSnapshot = 3008    '(messageTypeICEImpactMarketSnapshot)
    ICEImpactMarketSnapshotOrder = 3009   'SnapshotOrderMessage
    ICEImpactAddModifyOrder = 3010    'AddModifyOrderMessage
    ICEImpactDeleteOrder = 3011       ' DeleteOrderMessage
    ICEImpactTrade = 3012             ' TradeMessage
    ICEImpactInvestigatedTrade = 3013     ' InvestigatedTradeMessage
    ICEImpactCancelledTrade = 3014        ' CancelledTradeMessage
    ICEImpactMarketStatistics = 3015      ' MarketStatisticsMessage (settlement and volume)
    ICEImpactMarketStateChange = 3016     ' MarketStateChangeMessage
    ICEImpactSystemText = 3017        ' SystemTextMessage
    ICEImpactOpenInterest = 3018          ' OpenInterestMessage
    ICEImpactOpenPrice = 3019             ' OpenPriceMessage
    ICEImpactSettlementPrice = 3020       ' SettlementPriceMessage
    ICEImpactMarketSnapshotOptionOrder = 3021     ' SnapshotOptionOrderMessage
    ICEImpactAddModifyOptionOrder = 3022  ' AddModifyOptionOrderMessage
    ICEImpactOptionTrade = 3023           ' OptionTradeMessage
    ICEImpactInvestigatedOptionTrade = 3024	'	InvestigatedOptionTradeMessage
    ICEImpactCancelledOptionTrade = 3025      '	CancelledOptionTradeMessage
    ICEImpactOptionMarketStatistics = 3026    '	OptionMarketStatisticsMessage
    ICEImpactDebugResponse = 3027     'DebugResponseMessage
    ICEImpactHeartbeat = 3028             'HeartbeatMessage
    ICEImpactErrorResponse = 3029     'Error Resposne message (new 4.5.16 19Nov2017)
    ICEImpactMessageBundleMarker = 3030
    ICEImpactOptionsProductDefinitionResponse = 3031

    ' --- NEW messages relating to Impact historical replay
    ICEImpactHistoricalReplay = 3032           'HistoricalReplayMessage
    ICEImpactHistoricalReplayResponse = 3033   'HistoricalReplayResponseMessage
    ICEImpactMarketEvent = 3034                'MarketEventMessage(lowcase "l")

    ICEImpactStripInfo = 3035	              	' Delta1 Strip Info Message
    ICEImpactMarkerIndexPrices = 3036	      	' Marker Index Prices
    ICEImpactEndOfDayMarketSummary = 3037     	' End of day market summary
    ICEImpactPreOpenPriceIndicator = 3038   	' Pre-Open Price Indicator Message
    ICEImpactOptionOpenInterest = 3039	      	' Option Open Interest
    ICEImpactOptionSettlementPrice = 3040   	' Option Settlement Price

    ICEImpactSnapshotPriceLevel = 3041
    ICEImpactAddPriceLevel = 3042
    ICEImpactChangePriceLevel = 3043
    ICEImpactDeletePriceLevel = 3044

    ' --- ICE Impact markets
    ICEImpactNewOptionMarketDefinition = 3045
    ICEImpactOptionStrategyDefinition = 3046
    ICEImpactIntervalPriceLimits = 3047
    ICEImpactFuturesStrategyDefinition = 3048

    ' --- FixCommon ICE Libor markets
    ICEImpactNewOptionStrategyDefinition = 3049
    ICEImpactNewFuturesStrategyDefinition = 3050
    ICEImpactRFQ = 3051
    ICEImpactSpotMarketTrade = 3052

    ICEImpactSpecialFieldMessage = 3053

    ICEImpactClosePrice = 3054                '(Added 18Jun2020.)
    ICEImpactFixingTransition = 3055          '(Added 18Jun2020.)
    ICEImpactFixingLockdown = 3056            '(Added 22Sep2020 for DV)
    ICEImpactFixingIndicativePrice = 3057
    ICEImpactIndicativeQuote = 3058

    ' --- New Impact Gateway messaging ---
    ICEImpactTransactionEndMarkerForEmptyLastBundleMessage = 3059
    ICEImpactMulticastChannelGroups = 3060
    ICEImpactFragmentWrapperMessage = 3061

    ''' <summary>
    ''' The NtKN members take 4050 to 4055.
    ''' </summary>
    NtKNLogin = 4050
    NtKNStatus = 4051
    NtKNHeartbeat = 4052
    NtKNUpdate = 4053
    NtKNDelete = 4054
    NtKNRequest = 4055

    ' --- WebTrader API
    WebTraderMessage = 5000       ' Generic container for sending a message as XML and JSON attributes (for web developers)
    ''' <summary>
    ''' The WT members group by tens: 5010 to 5013, 5020 to 5021, 5030 to 5032, 5040 to 5043, then
    ''' 5050, 5060 and 5070, then 5081 to 5086, 5090 to 5092 and 5100 to 5101.
    ''' </summary>
    WTHeartbeat = 5001            ' Simplified heartbeat for webtrader
    WTAccountDetails = 5010
    WTAccountPosition = 5011
    WTPositionUpdate = 5012
    WTPositionPLOnly = 5013
    WTLookupCollection = 5020
    WTLookupEntry = 5021
    WTActiveMarketDetail = 5030
    WTActiveMarketUpdate = 5031
    WTMarketDepthUpdate = 5032
    WTOrderBookFinished = 5040
    WTOrderBookItem = 5041
    WTOrderBookRemove = 5042
    WTOrderBookUpdate = 5043
    WTUpdateCollection = 5050
    WTTradeHistory = 5060
    WTOrderHistory = 5070
    WTHistoryFailed = 5081
    WTHistoryReady = 5082
    WTOrderHistoryReport = 5083
    WTOrderFillReport = 5084
    WTOrderLegReport = 5085
    WTPositionHistoryReport = 5086        ' Each leg of each position
    WTReportFailed = 5090
    WTReportReady = 5091
    WTBadReportDate = 5092
    WTAccountNotify = 5100
    WTDayChangeNotify = 5101

    ''' <summary>
    ''' The LiffeXDP session members are 6000 to 6006, and the data members restart at 6100 and run
    ''' to 6109.
    ''' </summary>
    LiffeXDPHeartbeat = 6000
    LiffeXDPHeartbeatResponse = 6001
    LiffeXDPRefreshRequest = 6002
    LiffeXDPRefreshResponse = 6003
    LiffeXDPRetransmissionRequest = 6004
    LiffeXDPRetransmissionResponse = 6005
    LiffeXDPGenericDerivativesMessage = 6006

    LiffeXDPExchangeMessage = 6100
    LiffeXDPMarketStatus = 6101
    LiffeXDPMarketUpdate = 6102
    LiffeXDPOpenInterest = 6103
    LiffeXDPOptionValuation = 6104
    LiffeXDPOutrightStandingData = 6105
    LiffeXDPProductAvailability = 6106
    LiffeXDPSettlementPrices = 6107
    LiffeXDPStrategyStandingData = 6108
    LiffeXDPValueAddedParameters = 6109

    ' --- CBOE Europe CSM.
    CBOECSMHeartbeat = 6200
    ''' <summary>
    ''' The members under this heading fill 6200 to 6214 with no gaps.
    ''' </summary>
    CBOECSMSecurityDefinition = 6201
    CBOECSMMarketRefresh = 6202
    CBOECSMMarketUpdate = 6203
    CBOECSMTicker = 6204
    CBOECSMEOP = 6205
    CBOECSMIncrementalRefresh = 6206
    CBOECSMSnapshotFullRefresh = 6207
    CBOECSMSecurityStatus = 6208
    CBOECSMMarketDataRefresh = 6209
    CBOECSMRecapUpdate = 6210
    CBOECSMIndexValue = 6211
    CBOECSMSettlement = 6212
    CBOECSMSummary = 6213
    CBOECSMMarketDataControl = 6214

    ' --- Eurex ETI.
    EurexETIConnectionGatewayRequest = 6300
    ''' <summary>
    ''' This block is not contiguous. 6326, 6329, 6333, 6336, 6340, 6342 to 6344 and 6349 to 6363
    ''' have no member.
    ''' </summary>
    EurexETIConnectionGatewayResponse = 6301
    EurexETISessionLogon = 6302
    EurexETISessionLogonResponse = 6303
    EurexETISessionLogout = 6304
    EurexETISessionLogoutResponse = 6305
    EurexETISessionLogoutNotification = 6306
    EurexETIHeartbeat = 6307
    EurexETIHeartbeatNotification = 6308

    EurexETIUserLogon = 6309
    EurexETIUserLogonResponse = 6310
    EurexETIUserLogout = 6311
    EurexETIUserLogoutResponse = 6312
    EurexETIThrottleUpdateNotification = 6313
    EurexETISubscribe = 6314
    EurexETISubscribeResponse = 6315
    EurexETIUnsubscribe = 6316
    EurexETIUnsubscribeResponse = 6317
    EurexETIRetransmit = 6318
    EurexETIRetransmitResponse = 6319
    EurexETIRetransmitOrderQuote = 6320
    EurexETIRetransmitOrderQuoteResponse = 6321
    EurexETIReject = 6322
    EurexETICreateStrategy = 6323
    EurexETICreateStrategyResponse = 6324

    ''' <summary>
    ''' The single and multi-leg new-order members are 6325 and 6327. The combined
    ''' single-or-multi-leg forms come last, at 6375 to 6377.
    ''' </summary>
    EurexETINewOrderSingle = 6325
    EurexETINewOrderMultiLeg = 6327
    EurexETINewOrderResponse = 6328
    EurexETIImmediateExecutionResponse = 6330
    EurexETIBookOrderExecution = 6331

    EurexETIReplaceOrderSingle = 6332
    EurexETIReplaceOrderMultiLeg = 6334
    EurexETIReplaceOrderResponse = 6335

    EurexETICancelOrderSingle = 6337
    EurexETICancelOrderMultiLeg = 6338
    EurexETICancelOrderResponse = 6339
    EurexETICancelOrderNotification = 6341
    EurexETIOrderMassCancellationNotification = 6345     ' OrderMassCancellationNotification

    EurexETIExtendedOrderInformation = 6346
    EurexETIQuoteRequest = 6347
    EurexETIQuoteRequestResponse = 6348

    EurexETITradeNotification = 6364
    EurexETITradeNotificationStatus = 6365
    EurexETIServiceAvailability = 6366
    EurexETINews = 6367
    EurexETITradingSessionEvent = 6368
    EurexETIEntitlementNotification = 6369
    EurexETIRiskNotification = 6370
    EurexETIMassCancellationEvent = 6371
    EurexETIGapFill = 6372
    EurexETILegalNotification = 6373
    EurexETIUserLogoutNotification = 6374
    EurexETINewOrderSingleorMultiLeg = 6375
    EurexETIReplaceOrderSingleorMultiLeg = 6376
    EurexETICancelOrderSingleorMultiLeg = 6377

    ' --- CME MDP3 ---
    FIXMarketDataIncremental_CMEMDP3 = 6500
    ''' <summary>
    ''' The _CMEMDP3-suffixed members fill 6500 to 6508. They reuse FIX-style names with a suffix,
    ''' so they never collide with the unsuffixed FIX members in the 1000s.
    ''' </summary>
    FIXSecurityStatus_CMEMDP3 = 6501
    FIXQuoteRequest_CMEMDP3 = 6502
    FIXHeartbeat_CMEMDP3 = 6503
    FIXMarketDataSnapshot_CMEMDP3 = 6504
    FIXSecurityDefinition_CMEMDP3 = 6505
    FIXTradingSessionList_CMEMDP3 = 6506
    FIXEndOfSecurityDefinition_CMEMDP3 = 6507
    FIXEndOfSnapshot_CMEMDP3 = 6508

    ' --- Optiq MDG ---
    OptiqMDGStartOfDay = 6600
    ''' <summary>
    ''' The OptiqMDG members run from 6600 to 6622 but skip 6618.
    ''' </summary>
    OptiqMDGEndOfDay = 6601
    OptiqMDGHealthStatus = 6602
    OptiqMDGMarketStatusChange = 6603
    OptiqMDGMarketUpdate = 6604
    OptiqMDGOrderUpdate = 6605
    OptiqMDGPriceUpdate = 6606
    OptiqMDGOutRightStandingData = 6607
    OptiqMDGStrategyStandingData = 6608
    OptiqMDGContractStandingData = 6609
    OptiqMDGStandingData = 6610
    OptiqMDGExchange = 6611
    OptiqMDGStatistics = 6612
    OptiqMDGTradeRetransmissionStart = 6613
    OptiqMDGTradeRetransmissionEnd = 6614
    OptiqMDGFullTradeInformation = 6615
    OptiqMDGStartOfSnapshot = 6616
    OptiqMDGEndOfSnapshot = 6617
    OptiqMDGRealTimeIndex = 6619
    OptiqMDGIndexSummary = 6620
    OptiqMDGTimetable = 6621
    OptiqMDGTechnicalNotification = 6622

    ' --- Do not touch ---
    CFEPITCHOutgoingMessageWrapper = 7000
    ''' <summary>
    ''' The members here take 7000 to 7008 and then 7020 to 7044, leaving 7009 to 7019 unassigned.
    ''' </summary>
    CFEPITCHLogin = 7001
    CFEPitchLoginResponse = 7002
    CFEPITCHGapRequest = 7003
    CFEPITCHGapResponse = 7004
    CFEPITCHSpinImageAvailable = 7005
    CFEPITCHSpinRequest = 7006
    CFEPITCHSpinResponse = 7007
    CFEPITCHSpinFinished = 7008
    CFEPITCHTime = 7020
    CFEPITCHAddOrderLong = 7021
    CFEPITCHAddOrderShort = 7022
    CFEPITCHOrderExecuted = 7023
    CFEPITCHOrderExecutedAtPriceSize = 7024
    CFEPITCHReduceSizeLong = 7025
    CFEPITCHReduceSizeShort = 7026
    CFEPITCHModifyOrderLong = 7027
    CFEPITCHModifyOrderShort = 7028
    CFEPITCHDeleteOrder = 7029
    CFEPITCHTradeLong = 7030
    CFEPITCHTradeShort = 7031
    CFEPITCHTradeBreak = 7032
    CFEPITCHEndOfSession = 7033
    CFEPITCHTradingStatus = 7034
    CFEPITCHUnitClear = 7035
    CFEPITCHTimeReference = 7036
    CFEPITCHSettlement = 7037
    CFEPITCHEndOfDaySummary = 7038
    CFEPITCHFuturesInstrumentDefinition = 7039
    CFEPITCHTransactionBegin = 7040
    CFEPITCHTransactionEnd = 7041
    CFEPITCHPriceLimits = 7042
    CFEPITCHFuturesVarianceSymbolMapping = 7043
    CFEPITCHOpenInterest = 7044

    ' --- MIAX OnyxSbemL2 Protocol ---
    MIAXOnyxSimpleInstrumentDefinition = 7100
    ''' <summary>
    ''' The MIAXOnyx members fill 7100 to 7113 and then 7150 to 7152. The MIAXSesM session members
    ''' fill 7200 to 7208.
    ''' </summary>
    MIAXOnyxComplexInstrumentDefinition = 7101
    MIAXOnyxSystemState = 7102
    MIAXOnyxInstrumentTradingStatusNotification = 7103
    MIAXOnyxAnticipatedOpeningPrice = 7104
    MIAXOnyxSettlementPriceUpdate = 7105
    MIAXOnyxOpenInterestUpdate = 7106
    MIAXOnyxTotalVolumeUpdate = 7107
    MIAXOnyxInstrumentClear = 7108
    MIAXOnyxAddOrder = 7109
    MIAXOnyxModifyOrder = 7110
    MIAXOnyxDeleteOrder = 7111
    MIAXOnyxOrderExecution = 7112
    MIAXOnyxTradeCancel = 7113

    MIAXOnyxRefreshRequest = 7150
    MIAXOnyxRefreshResponse = 7151
    MIAXOnyxEndOfRefresh = 7152

    MIAXSesMLoginRequest = 7200
    MIAXSesMLoginResponse = 7201
    MIAXSesMSynchronizationComplete = 7202
    MIAXSesMRetransmissionRequest = 7203
    MIAXSesMLogoutRequest = 7204
    MIAXSesMGoodBye = 7205
    MIAXSesMEndOfSession = 7206
    MIAXSesMServerHeartbeat = 7207
    MIAXSesMClientHeartbeat = 7208

    ' --- RTD API (celpers) ---
    RTDConnection = 8000          'Notification connected/disconnected Was named RTDConnected()
    ''' <summary>
    ''' The RTD members fill 8000 to 8025 without a gap. Their later aliases, Msg_RTD and
    ''' TYPE_T4_RTD, resolve to 8004, 8005, 8007 and 8016 to 8018.
    ''' </summary>
    RTDAccountNotify = 8001           'Was named AccountNotify
    RTDNotification = 8002            'Client notification Was named ClientNotification
    RTDMarketDetailsRequest = 8003            'Was named RTDMarketDetails
    RTDMarketDetailsResponse = 8004
    RTDMarketDetails = 8005            'Was named MarketDetails()
    RTDMarketSubscription = 8006            'Was named RTDMarketSubscribe
    RTDMarketDepth = 8007
    RTDMarketRemove = 8008            'Was named RTDMarketUnsubscribe
    RTDAccountDetailsRequest = 8009             'Was named RTDAccountDetails
    RTDAccountDetailsResponse = 8010
    RTDAccountDetails = 8011            'Was named AccountDetails
    RTDAccountSubscription = 8012            'Was named RTDAccountSubscribe
    RTDAccountUpdate = 8013
    RTDAccountRemove = 8014            'Was named RTDAccountUnsubscribe
    RTDPositionUpdate = 8015             'Was named AccountPosition
    RTDMarketIdent = 8016
    RTDMarketHighLow = 8017
    RTDMarketSettlement = 8018
    RTDExchangeList = 8019
    RTDExchangeListRequest = 8020            'Empty request
    RTDContractList = 8021             'Uses lookup but will likely send ContractID and ExchangeID
    RTDContractListRequest = 8022
    RTDMarketList = 8023
    RTDMarketListRequest = 8024
    RTDMarketDetails2 = 8025

    ''' <summary>
    ''' The LMESource members are spread over 9000, 9100 to 9105, 9201 to 9203, 9300 to 9303, 9310
    ''' and 9350 to 9362.
    ''' </summary>
    LMESourceRetransmissionMessageWrapper = 9000
    LMESourceSequenceReset = 9100
    LMESourceLogon = 9101
    LMESourceLogonResponse = 9102
    LMESourceDisasterRecoverySignal = 9105
    LMESourceRetransmissionRequest = 9201
    LMESourceRetransmissionResponse = 9202
    LMESourceRefreshComplete = 9203
    LMESourceInstrumentDefinition = 9300
    LMESourceSecurityDefinition = 9301
    LMESourceComboLegDefinition = 9302
    LMESourceStrikePriceTableDefinition = 9303
    LMESourceSecurityStatus = 9310
    LMESourceAggregateOrderBookUpdate = 9353
    LMESourceTopOfBook = 9355
    ''' <summary>
    ''' LMESourceTrade is written after 9355 but has the value 9350. Its position has no effect
    ''' because the value is explicit.
    ''' </summary>
    LMESourceTrade = 9350
    LMESourceEODTradeStatistic = 9351
    LMESourceTradeStatistic = 9352
    LMESourceNews = 9360
    LMESourceAsianReference = 9361
    ''' <summary>
    ''' LMESourceHeartbeat (9362) is also ConnectionHeartbeat. That alias does not equal the plain
    ''' Heartbeat value 0.
    ''' </summary>
    LMESourceHeartbeat = 9362

    ' --- Authentication messaging (this may become... the new login).
    AuthenticationTokenRequest = 10000
    ''' <summary>
    ''' The authentication token request and response take 10000 and 10001.
    ''' </summary>
    AuthenticationTokenResponse = 10001

    ' --- Signal R connection stuff
    SignalRConnection = 11000
    ''' <summary>
    ''' The SignalR members are 11000 to 11002.
    ''' </summary>
    SignalRDisconnection = 11001
    SignalRHeartbeat = 11002

    CMEiLink3Message = 12000

    ' --- Capture for monitor application
    NetworkMonitorBeacon = 12100
    ''' <summary>
    ''' NetworkMonitorBeacon and NetworkMonitorTimingResponse take 12100 and 12101.
    ''' </summary>
    NetworkMonitorTimingResponse = 12101

    ' -- REST API: messages not normally sent over the wire....
    SystemChange = 12200
    ''' <summary>
    ''' OrderHistoryRequestD is written after 12200, but numerically it follows OrderUpdateTradeLegD
    ''' (266) and is the only member at 267.
    ''' </summary>
    OrderHistoryRequestD = 267
    ''' <summary>
    ''' From here, most members reuse a value defined above. Enum.GetName and ToString on a shared
    ''' value may return any of its names, so a formatted name does not reliably show which alias
    ''' the code used.
    ''' </summary>
    MsgHeartbeat = Heartbeat
    MsgHeartbeatResponse = HeartbeatResponse
    MsgDisconnectNotice = Disconnecting
    MsgConnectionSettings = ConnectionSettings
    MsgCompressed = Compressed
    ' The heartbeats LMESourceSocketConnection sends in its heartbeat envelope: the connection
    ' timer's MsgHeartbeat and the feed's own MsgLMESourceHeartbeat (which it also receives).
    TimerHeartbeat = Heartbeat
    ''' <summary>
    ''' TimerHeartbeat is 0 and ConnectionHeartbeat is 9362, so the two never compare equal even
    ''' though both stand for heartbeats.
    ''' </summary>
    ConnectionHeartbeat = LMESourceHeartbeat
    ' 072's names: each joins the message 026 carries for it (the D forms where 072 casts to them);
    ' the values from 20000 are names no 026 message answers.
    Account = AccountSnapshot
    ''' <summary>
    ''' The value 129 has the names AccountPosition and AccountPosition2. Code that looks up
    ''' attributes reads them per member, so only AccountPosition2 carries the "position" ApiName.
    ''' </summary>
    AccountPosition = AccountPosition2
    AccountSummary = AccountUpdate2
    ''' <summary>
    ''' Book (20002) and BookDepth (20003) are new values with no earlier member. 20000 and 20001
    ''' are left unassigned.
    ''' </summary>
    Book = 20002
    BookDepth = 20003
    ChartData2Response = ChartDataBatch
    ChartData3Response = ChartConsolidatedData
    ChartDataResponse = ChartData
    ''' <summary>
    ''' Depth and MarketDepth both equal MarketDepthD (427), so that value has three names.
    ''' </summary>
    Depth = MarketDepthD
    DepthTrade = MarketDepthTradeD
    Details = MarketDetails
    DetailsMulti = MarketDetailsMulti
    Disconnected = Disconnecting
    ExchangeDeleteConfirmRequest = 20008
    ExchangeStatus = 20009
    ''' <summary>
    ''' Greeks (20010) and the other values from 20000 do not collide with each other or with any
    ''' earlier member, whose highest explicit value is SystemChange at 12200.
    ''' </summary>
    Greeks = 20010
    HighLow = MarketHighLowD
    HighLow2 = MarketHighLow2
    Ident = MarketIdent
    ''' <summary>
    ''' InstrumentDetails resolves to ContractDetails2 (312), not to ContractDetailsD (326).
    ''' </summary>
    InstrumentDetails = ContractDetails2
    InstrumentDetailsMulti = ContractDetailsMulti
    LoginResponse = LoginResponse2
    MarketByPrice = 20014
    MarketDepth = MarketDepthD
    MarketDepthReject = MarketDepthSubscribeReject
    Msg2FACode = TwoFactorAuthentication
    MsgAccountSnapshot = AccountSnapshot
    MsgContractDetails2 = ContractDetails2
    MsgContractDetailsMulti = ContractDetailsMulti
    MsgExchangeDetails2 = ExchangeDetails2
    ''' <summary>
    ''' MsgInstrumentRequest equals Login (10). In a Select Case that lists both names, a type of 10
    ''' matches whichever Case comes first.
    ''' </summary>
    MsgInstrumentRequest = Login
    ''' <summary>
    ''' None equals Heartbeat (0). An unset MessageType therefore equals None and Heartbeat alike,
    ''' and a test against None cannot tell a missing type from a heartbeat.
    ''' </summary>
    None = Heartbeat
    OptionsAccount = 20017
    OptionsOptionAccount = 20018
    OptionsQuoteCall = 20019
    OptionsQuoteCallInterval = 20020
    OptionsStrategy = 20021
    OptionsStrategyAccount = 20022
    ''' <summary>
    ''' OrderConfirmation resolves to OrderUpdateMultiD (262), and the four names after it map
    ''' one-to-one onto 263 to 266.
    ''' </summary>
    OrderConfirmation = OrderUpdateMultiD
    OrderExternalData = 20024
    OrderFailed = OrderUpdateFailedD
    OrderStatus = OrderUpdateStatusD
    OrderTrade = OrderUpdateTradeD
    OrderTradeLeg = OrderUpdateTradeLegD
    PerfMonCommand = 20025
    PerfMonLog = 20026
    PerfTick = 20027
    PriceField = 20028
    ''' <summary>
    ''' PriceLimits, Settlement, Snapshot, TradeHistory and TradeVolume resolve to the D-suffixed
    ''' market members 433, 429, 434, 432 and 431, not to their obsolete unsuffixed forms.
    ''' </summary>
    PriceLimits = MarketPriceLimitsD
    Quote = 20029
    QuoteCall = 20030
    RFQ = MarketRFQ
    Settlement = MarketSettlementD
    Snapshot = MarketSnapshotD
    Summary = 20033
    SystemCommand = 20034
    SystemCommand2 = 20035
    SystemRequest = 20036
    TickSize = 20037
    TradeConfirmation = 20038
    TradeHistory = MarketTradeHistoryD
    TradeVolume = MarketTradeVolumeD
    ''' <summary>
    ''' The Msg_ and TYPE_T4_ names are further aliases of the RTD market members. RTDMarketDetails
    ''' (8005) and RTDMarketDepth (8007) each end up with four names, counting the two below.
    ''' </summary>
    Msg_RTDMarketDetails = RTDMarketDetails
    Msg_RTDMarketDetailsResponse = RTDMarketDetailsResponse
    Msg_RTDMarketDepth = RTDMarketDepth
    Msg_RTD_Market_Settlement = RTDMarketSettlement
    Msg_RTD_Market_HighLow = RTDMarketHighLow
    Msg_MarketSnapshotD = MarketSnapshotD
    TYPE_T4_RTD_MARKET_DETAILS = RTDMarketDetails
    TYPE_T4_RTD_MARKET_DETAILS_RESPONSE = RTDMarketDetailsResponse
    TYPE_T4_RTD_MARKET_DEPTH = RTDMarketDepth
    TYPE_T4_RTD_MARKET_IDENT = RTDMarketIdent
    TYPE_T4_RTD_MARKET_SETTLEMENT = RTDMarketSettlement
    TYPE_T4_RTD_MARKET_HIGHLOW = RTDMarketHighLow
    ' 017's names: a market's definition and price levels join 026's RTD market details and depth.
    RTDMarketData = 20100
    RTDMarketOrders = 20101
    ''' <summary>
    ''' MarketPriceLevelUpdate resolves to RTDMarketDepth (8007) and SecurityDefinition to
    ''' RTDMarketDetails (8005).
    ''' </summary>
    MarketPriceLevelUpdate = RTDMarketDepth
    SecurityDefinition = RTDMarketDetails
    SecurityMMOrders = 20104
    RTDMMMarketOrders = 20105
    RTDAccount = 20106
    AccountData = 20107
    AccountAllocation = 20108
    SecurityLimits = 20109
    AccountOrders = 20110
    MessageRequests = 20111
    ''' <summary>
    ''' SystemName (20112) is the highest value in the enum. A new 20100-block name without an
    ''' explicit value would take 20113.
    ''' </summary>
    SystemName = 20112
End Enum
