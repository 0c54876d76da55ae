' Holds one market's reference details and its latest depth, trade, settlement and high/low
' snapshots, and passes each change on to the topics registered on it. Incoming messages reach
' Message, which sends each type to a Process method. That method replaces the matching snapshot,
' asks every topic for an update and raises TopicUpdate once with all the updates keyed by topic
' ID. TryAddTopic and RemoveTopic keep one combined depth subscription at the server in step with
' what the topics ask for. The ConnectionVerified and Disconnected handlers reset and resend the
' details request and the subscription, so a reconnect restores both.
Option Explicit On
Option Infer Off
Imports T4.Messages

Friend Class Market
    Implements Price.IMarketConversion

    ''' <summary>
    ''' Raised at most once per processed message, and only with the topics that produced an update;
    ''' it is not raised when none did.
    ''' </summary>
    Event TopicUpdate(ByVal sender As Object, ByVal e As TopicUpdateEventArgs)

    ''' <summary>
    ''' Declared WithEvents so the ConnectionVerified and Disconnected handlers near the end of the
    ''' class receive this server's events.
    ''' </summary>
    Private WithEvents moRTDServer As RTD
    Public ReadOnly Property RTDServer As RTD
        Get
            Return moRTDServer
        End Get
    End Property


    Private miIdent As Integer
    Public ReadOnly Property Ident As Integer
        Get
            Return miIdent
        End Get
    End Property

    Public Sub SetIdent(ident As Integer)
        miIdent = ident
    End Sub

    ''' <summary>
    ''' Registered topics keyed by TopicID. Adding a topic whose ID is already present replaces the
    ''' old entry, and every update pass walks all the values.
    ''' </summary>
    Private moTopicList As New Dictionary(Of Integer, TopicMarket)

    ''' <summary>
    ''' Set when a details request goes out and cleared on disconnect, so at most one request is
    ''' sent per connection.
    ''' </summary>
    Private mblnDetailsRequested As Boolean = False

    ''' <summary>
    ''' Becomes True once a details message has been applied, and nothing in the class sets it back
    ''' to False.
    ''' </summary>
    Private mblnProcessedDetails As Boolean
    Public ReadOnly Property ProcessedDetails As Boolean
        Get
            Return mblnProcessedDetails
        End Get
    End Property

    Private mblnProcessedIdent As Boolean

    ''' <summary>
    ''' These four accessors return the current snapshot objects. The Process methods replace these
    ''' objects instead of changing them, so a reference taken earlier keeps showing the older data.
    ''' </summary>
    Public Function Depth() As MarketDepth
        Return moDepth
    End Function

    Public Function Trade() As MarketTrade
        Return moTrade
    End Function

    Public Function HighLow() As HighLow
        Return moHighLow
    End Function

    Public Function Settlement() As Settlement
        Return moSettlement
    End Function

    ''' <summary>
    ''' Starts at SmartTrade. Depth, settlement and high/low messages are applied only while this is
    ''' not NoDepth.
    ''' </summary>
    Protected menDepthBuffer As DepthBuffer = DepthBuffer.SmartTrade
    Public ReadOnly Property DepthBuffer As DepthBuffer
        Get
            Return menDepthBuffer
        End Get
    End Property
    Protected mbTradeFeed As Boolean = False

    ''' <summary>
    ''' Read by callers through DepthLevels; the levels actually subscribed at the server are
    ''' tracked separately in meDepthLevels.
    ''' </summary>
    Protected menDepthLevels As DepthLevels = DepthLevels.OneLevel
    Public ReadOnly Property DepthLevels As DepthLevels
        Get
            Return menDepthLevels
        End Get
    End Property

    Private mstrExchangeID As String
    Public ReadOnly Property ExchangeID As String
        Get
            Return mstrExchangeID
        End Get
    End Property

    Private mstrContractID As String
    Public ReadOnly Property ContractID As String
        Get
            Return mstrContractID
        End Get
    End Property

    Private mstrMarketID As String
    Public ReadOnly Property MarketID As String Implements Price.IMarketConversion.MarketID
        Get
            Return mstrMarketID
        End Get
    End Property

    Private msExchangeDescription As String
    Public ReadOnly Property ExchangeDescription As String
        Get
            Return msExchangeDescription
        End Get
    End Property

    Private msContractDescription As String
    Public ReadOnly Property ContractDescription As String
        Get
            Return msContractDescription
        End Get
    End Property

    Private msMarketDescription As String
    Public ReadOnly Property MarketDescription As String
        Get
            Return msMarketDescription
        End Get
    End Property

    Private msMarketShortDescription As String
    Public ReadOnly Property MarketShortDescription As String
        Get
            Return msMarketShortDescription
        End Get
    End Property

    Private msCurrency As String
    Public ReadOnly Property Currency As String
        Get
            Return msCurrency
        End Get
    End Property

    Private msExchangeID As String

    Private msContractID As String

    Private miExpiryDate As Integer
    Public ReadOnly Property ExpiryDate As Integer
        Get
            Return miExpiryDate
        End Get
    End Property

    Private mdLastTradingDate As DateTime
    Public ReadOnly Property LastTradingDate As DateTime
        Get
            Return mdLastTradingDate
        End Get
    End Property

    Private msPriceCode As String
    Public ReadOnly Property PriceCode As String Implements Price.IMarketConversion.PriceCode
        Get
            Return msPriceCode
        End Get
    End Property

    Private miDecimals As Integer
    Public ReadOnly Property Decimals As Integer Implements Price.IMarketConversion.Decimals
        Get
            Return miDecimals
        End Get
    End Property

    Private moMinPriceIncrement As Price
    Public ReadOnly Property MinPriceIncrement As Price Implements Price.IMarketConversion.MinPriceIncrement
        Get
            Return moMinPriceIncrement
        End Get
    End Property

    Private miOrderTypes As Integer
    Public ReadOnly Property OrderTypes As Integer
        Get
            Return miOrderTypes
        End Get
    End Property

    ''' <summary>
    ''' Bitwise test: every bit of the requested type must be set in OrderTypes. With OrderTypes 5
    ''' (bits 1 and 4), a type of value 4 gives 5 And 4 = 4 and passes, while a type of value 2
    ''' gives 0 and fails.
    ''' </summary>
    Public Function IsOrderTypeSupported(penOrderType As OrderType) As Boolean
        Return (OrderTypes And penOrderType) = penOrderType
    End Function

    Private menContractType As ContractType
    Public ReadOnly Property ContractType As ContractType
        Get
            Return menContractType
        End Get
    End Property

    Private menStrategyType As StrategyType
    Public ReadOnly Property StrategyType As StrategyType
        Get
            Return menStrategyType
        End Get
    End Property

    ''' <summary>
    ''' Needs an eight-digit ExpiryDate. Before any details message arrives it is 0, whose text is
    ''' too short for Substring, so this throws.
    ''' </summary>
    Public Function GetExpiryDate() As DateTime
        ' Date format 20181219 i.e. YYYYMMDD
        Dim lsDate As String = CStr(ExpiryDate)
        Dim liYear As Integer = Convert.ToInt32(lsDate.Substring(0, 4))
        Dim liMonth As Integer = Convert.ToInt32(lsDate.Substring(4, 2))
        ' The day is raised to at least 1, so a month-only expiry such as 20181200 becomes 1 Dec
        ' 2018 instead of an invalid day 0.
        Dim liDay As Integer = Math.Max(1, Convert.ToInt32(lsDate.Substring(6, 2)))

        Return New DateTime(liYear, liMonth, liDay)
    End Function

    Private miRealDecimals As Integer
    Public ReadOnly Property RealDecimals As Integer Implements Price.IMarketConversion.RealDecimals
        Get
            Return miRealDecimals
        End Get
    End Property

    Private miDisplayDecimals As Integer
    Public ReadOnly Property DisplayDecimals As Integer
        Get
            Return miDisplayDecimals
        End Get
    End Property

    Private miClearingDecimals As Integer
    Public ReadOnly Property ClearingDecimals As Integer Implements Price.IMarketConversion.ClearingDecimals
        Get
            Return miClearingDecimals
        End Get
    End Property

    Private mbEnabled As Boolean
    Public ReadOnly Property Enabled As Boolean
        Get
            Return mbEnabled
        End Get
    End Property
    Private msVTT As String

    Public ReadOnly Property VPT As VPT Implements Price.IMarketConversion.VPT
        Get
            Return moVPT
        End Get
    End Property

    Private moMinCabPrice As Price?
    Public ReadOnly Property MinCabPrice As Price? Implements Price.IMarketConversion.MinCabPrice
        Get
            Return moMinCabPrice
        End Get
    End Property

    ''' <summary>
    ''' Call, Put, CFDOption and CallFuture count as options; every other contract type does not.
    ''' </summary>
    Friend ReadOnly Property IsOption As Boolean
        Get
            Select Case menContractType
                Case ContractType.Call, ContractType.Put, ContractType.CFDOption, ContractType.CallFuture
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

    Private moStrikePrice As Price?
    Public ReadOnly Property StrikePrice As Price?
        Get
            Return moStrikePrice
        End Get
    End Property

    ''' <summary>
    ''' True unless the last two digits of ExpiryDate are 00: 20181219 is daily and 20181200 is not.
    ''' Before details arrive ExpiryDate is 0, whose text "0" does not end in 00, so this reports
    ''' True.
    ''' </summary>
    Public ReadOnly Property IsDaily As Boolean
        Get
            Return Not CStr(ExpiryDate).EndsWith("00")
        End Get
    End Property

    ''' <summary>
    ''' Yield terms are copied from the details message and exposed through the conversion
    ''' interface; this class only stores them.
    ''' </summary>
    Private miYieldYears As Integer
    Private mdblYieldParValue As Double
    Private mdblYieldRate As Double
    Private miYieldValueDenominator As Integer
    Private mdblYieldRedemption As Double
    Private mdblYieldPaymentsPerYear As Double
    Private miYieldBasis As Integer

    Public ReadOnly Property YieldBasis As Integer Implements Price.IMarketConversion.YieldBasis
        Get
            Return miYieldBasis
        End Get
    End Property

    Public ReadOnly Property YieldParValue As Double Implements Price.IMarketConversion.YieldParValue
        Get
            Return mdblYieldParValue
        End Get
    End Property

    Public ReadOnly Property YieldPaymentsPerYear As Double Implements Price.IMarketConversion.YieldPaymentsPerYear
        Get
            Return mdblYieldPaymentsPerYear
        End Get
    End Property

    Public ReadOnly Property YieldRate As Double Implements Price.IMarketConversion.YieldRate
        Get
            Return mdblYieldRate
        End Get
    End Property

    Public ReadOnly Property YieldRedemption As Double Implements Price.IMarketConversion.YieldRedemption
        Get
            Return mdblYieldRedemption
        End Get
    End Property

    Public ReadOnly Property YieldValueDenominator As Integer Implements Price.IMarketConversion.YieldValueDenominator
        Get
            Return miYieldValueDenominator
        End Get
    End Property

    Public ReadOnly Property YieldYears As Integer Implements Price.IMarketConversion.YieldYears
        Get
            Return miYieldYears
        End Get
    End Property

    ''' <summary>
    ''' Copied from the details message and zero until then.
    ''' </summary>
    Private mdecPointValue As Decimal
    Public ReadOnly Property PointValue As Decimal Implements Price.IMarketConversion.PointValue
        Get
            Return mdecPointValue
        End Get
    End Property

    ''' <summary>
    ''' Builds empty depth, trade, high/low and settlement snapshots so the accessors have objects
    ''' before any market data arrives. If one of these constructors throws, the error is traced and
    ''' swallowed, and that field and any after it stay Nothing.
    ''' </summary>
    Public Sub New(rtdserver As RTD, exchangeid As String, contractid As String, marketid As String)
        moRTDServer = rtdserver
        Try
            mstrExchangeID = exchangeid
            mstrContractID = contractid
            mstrMarketID = marketid
            moDepth = New MarketDepth(RTDServer, Me)
            moTrade = New MarketTrade(RTDServer, Me)
            moHighLow = New HighLow(RTDServer, Me)
            moSettlement = New Settlement(RTDServer, Me)
        Catch ex As Exception
            Tracing.ErrorTrace("Market::New Error: " & ex.ToString)
        End Try

    End Sub
#Region "Update Methods"
    ''' <summary>
    ''' Message types not listed here are ignored.
    ''' </summary>
    Friend Sub Message(poMessage As Messages.Message)
        Select Case poMessage.MessageType
            Case MessageType.Msg_RTDMarketDetails
                ProcessDetails(poMessage)
            Case MessageType.Msg_RTDMarketDetailsResponse
                ProcessMarketDetailsResponse(poMessage)
            Case MessageType.Msg_RTDMarketDepth
                ProcessDepth(poMessage)
            Case MessageType.Msg_RTD_Market_Settlement
                ProcessSettlement(poMessage)
            Case MessageType.Msg_RTD_Market_HighLow
                ProcessHighLow(poMessage)
            Case MessageType.Msg_MarketSnapshotD
                ' A snapshot message bundles several market messages. Each one is fed back through
                ' Message, so it is handled exactly as if it had arrived alone.
                For Each msgMarket As Messages.MsgMarketBase In CType(poMessage, Messages.MsgMarketSnapshotD)
                    Message(msgMarket)
                Next

        End Select
    End Sub


    Private moDepth As MarketDepth
    Private moTrade As MarketTrade
    Private moSettlement As Settlement
    Private moHighLow As HighLow
    Private moVPT As VPT = Nothing
    ''' <summary>
    ''' One depth message carries both the order book and the trade data, so both snapshots are
    ''' rebuilt from it.
    ''' </summary>
    Protected Sub ProcessDepth(poMessage As Message)
        Dim depthBufferOn As Boolean = menDepthBuffer <> DepthBuffer.NoDepth
        If depthBufferOn = True Then
            Dim oDepth As MsgRTDMarketDepth = CType(poMessage, MsgRTDMarketDepth)
            ' Captured before moDepth is replaced, because the new object no longer holds the
            ' previous mode.
            Dim liMode As MarketMode = moDepth.Mode

            moDepth = New MarketDepth(RTDServer, Me, oDepth)
            moTrade = New MarketTrade(RTDServer, Me, oDepth)
            Dim loUpdatedTopics As New Dictionary(Of Integer, UpdateData)
            For Each topic As TopicMarket In moTopicList.Values
                Dim update As UpdateData = Nothing
                ' Depth is tried first and trade only when depth gives nothing, so a topic gets at
                ' most one update per message. Keying by TopicID makes a repeated ID overwrite the
                ' earlier entry instead of throwing.
                If topic.TryGetTopicUpdate(moDepth, update) Then
                    loUpdatedTopics(update.TopicID) = update
                ElseIf topic.TryGetTopicUpdate(moTrade, update) Then
                    loUpdatedTopics(update.TopicID) = update
                End If
            Next
            If loUpdatedTopics.Count > 0 Then
                RaiseEvent TopicUpdate(Me, New TopicUpdateEventArgs(loUpdatedTopics))
            End If
            If liMode <> moDepth.Mode Then
                Tracing.InfoTrace("Market::ProcessDepth [{0}] Mode changed from [{1}] to [{2}]", MarketID, liMode.ToString, moDepth.Mode.ToString)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Works like ProcessDepth but rebuilds only the settlement snapshot and offers it to each
    ''' topic.
    ''' </summary>
    Protected Sub ProcessSettlement(poMessage As Message)
        Dim depthBufferOn As Boolean = menDepthBuffer <> DepthBuffer.NoDepth
        If depthBufferOn = True Then
            Dim oSettlement As Messages.MsgRTDMarketSettlement = CType(poMessage, MsgRTDMarketSettlement)
            moSettlement = New Settlement(RTDServer, Me, oSettlement)
            Dim loUpdatedTopics As New Dictionary(Of Integer, UpdateData)
            For Each topic As TopicMarket In moTopicList.Values
                Dim update As UpdateData = Nothing
                If topic.TryGetTopicUpdate(moSettlement, update) Then
                    loUpdatedTopics(update.TopicID) = update

                End If
            Next
            If loUpdatedTopics.Count > 0 Then
                RaiseEvent TopicUpdate(Me, New TopicUpdateEventArgs(loUpdatedTopics))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Works like ProcessDepth but rebuilds only the high/low snapshot and offers it to each topic.
    ''' </summary>
    Protected Sub ProcessHighLow(poMessage As Message)
        Dim depthBufferOn As Boolean = menDepthBuffer <> DepthBuffer.NoDepth
        If depthBufferOn = True Then
            Dim oHighLow As Messages.MsgRTDMarketHighLow = CType(poMessage, MsgRTDMarketHighLow)
            moHighLow = New HighLow(RTDServer, Me, oHighLow)
            Dim loUpdatedTopics As New Dictionary(Of Integer, UpdateData)
            For Each topic As TopicMarket In moTopicList.Values
                Dim update As UpdateData = Nothing
                If topic.TryGetTopicUpdate(moHighLow, update) Then
                    loUpdatedTopics(update.TopicID) = update

                End If
            Next
            If loUpdatedTopics.Count > 0 Then
                RaiseEvent TopicUpdate(Me, New TopicUpdateEventArgs(loUpdatedTopics))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Every registered topic gets the same text line with the exchange, contract and market IDs
    ''' and the response text, whatever field the topic shows. A message of any other type is
    ''' ignored.
    ''' </summary>
    Private Sub ProcessMarketDetailsResponse(poMessage As Message)
        Dim oMsgRTDMarketDetailsResponse As MsgRTDMarketDetailsResponse = TryCast(poMessage, MsgRTDMarketDetailsResponse)
        If oMsgRTDMarketDetailsResponse IsNot Nothing Then
            Dim loUpdatedTopics As New Dictionary(Of Integer, UpdateData)
            For Each topic As TopicMarket In moTopicList.Values
                loUpdatedTopics(topic.TopicID) = New UpdateData(topic.TopicID, $"Exchange={oMsgRTDMarketDetailsResponse.ExchangeID} Contract={oMsgRTDMarketDetailsResponse.ContractID} Market={oMsgRTDMarketDetailsResponse.MarketID} {oMsgRTDMarketDetailsResponse.Text}")
            Next
            If loUpdatedTopics.Count > 0 Then
                RaiseEvent TopicUpdate(Me, New TopicUpdateEventArgs(loUpdatedTopics))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies every detail field from the message, marks details as processed, then asks each topic
    ''' for an update using the market itself as the source.
    ''' </summary>
    Private Sub ProcessDetails(poMessage As Message)
        Try
            Dim oMsgRTDMarketDetails As MsgRTDMarketDetails = TryCast(poMessage, MsgRTDMarketDetails)
            If oMsgRTDMarketDetails IsNot Nothing Then
                ' A VPT is built when the message has a VTT string or a MinCabPrice; only when
                ' both are absent does VPT become Nothing.
                If String.IsNullOrEmpty(oMsgRTDMarketDetails.VTT) AndAlso oMsgRTDMarketDetails.MinCabPrice Is Nothing Then
                    moVPT = Nothing
                Else
                    moVPT = New VPT(oMsgRTDMarketDetails.VTT, oMsgRTDMarketDetails.MarketID, oMsgRTDMarketDetails.MinCabPrice, oMsgRTDMarketDetails.MinPriceIncrement)
                End If
                Me.msExchangeDescription = oMsgRTDMarketDetails.ExchangeDescription
                Me.msContractDescription = oMsgRTDMarketDetails.ContractDescription
                Me.msMarketDescription = oMsgRTDMarketDetails.MarketDescription
                Me.msMarketShortDescription = oMsgRTDMarketDetails.MarketShortDescription
                Me.msCurrency = oMsgRTDMarketDetails.Currency
                Me.miExpiryDate = oMsgRTDMarketDetails.ExpiryDate
                Me.mdLastTradingDate = oMsgRTDMarketDetails.LastTradingDate
                Me.msPriceCode = oMsgRTDMarketDetails.PriceCode
                Me.miDecimals = oMsgRTDMarketDetails.Decimals
                Me.moMinPriceIncrement = oMsgRTDMarketDetails.MinPriceIncrement
                Me.miOrderTypes = oMsgRTDMarketDetails.OrderTypes
                Me.menContractType = oMsgRTDMarketDetails.ContractType
                Me.menStrategyType = oMsgRTDMarketDetails.StrategyType
                Me.miRealDecimals = oMsgRTDMarketDetails.RealDecimals
                Me.miDisplayDecimals = oMsgRTDMarketDetails.DisplayDecimals
                Me.miClearingDecimals = oMsgRTDMarketDetails.ClearingDecimals
                Me.mbEnabled = oMsgRTDMarketDetails.Enabled
                Me.msVTT = oMsgRTDMarketDetails.VTT
                Me.moMinCabPrice = oMsgRTDMarketDetails.MinCabPrice
                Me.moStrikePrice = oMsgRTDMarketDetails.StrikePrice
                Me.miYieldYears = oMsgRTDMarketDetails.YieldYears
                Me.mdblYieldParValue = oMsgRTDMarketDetails.YieldParValue
                Me.mdblYieldRate = oMsgRTDMarketDetails.YieldRate
                Me.miYieldValueDenominator = oMsgRTDMarketDetails.YieldValueDenominator
                Me.mdblYieldRedemption = oMsgRTDMarketDetails.YieldRedemption
                Me.mdblYieldPaymentsPerYear = oMsgRTDMarketDetails.YieldPaymentsPerYear
                Me.miYieldBasis = oMsgRTDMarketDetails.YieldBasis
                Me.mdecPointValue = oMsgRTDMarketDetails.PointValue

                mblnProcessedDetails = True
                Tracing.InfoTrace("Market::ProcessDetails Market: " & oMsgRTDMarketDetails.MarketDescription & ", [" & oMsgRTDMarketDetails.MarketID & "]")
                Dim loUpdatedTopics As New Dictionary(Of Integer, UpdateData)
                For Each topic As TopicMarket In moTopicList.Values
                    Dim update As UpdateData = Nothing
                    ' Topics that show detail fields such as descriptions or decimals pick up
                    ' their values here, now that the fields above are filled.
                    If topic.TryGetTopicUpdate(Me, update) Then
                        loUpdatedTopics(topic.TopicID) = update
                    End If

                Next
                If loUpdatedTopics.Count > 0 Then
                    RaiseEvent TopicUpdate(Me, New TopicUpdateEventArgs(loUpdatedTopics))
                End If
            End If

        Catch ex As Exception
            ' The error is traced and swallowed. Fields copied before the failure keep their new
            ' values, and the processed flag and the event may not be reached.
            Tracing.ErrorTrace("Market::ProcessDetails [{0}] Error: {1}", MarketID, ex.ToString)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Returns Nothing until a details message has supplied the description.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return msMarketDescription
    End Function

    ''' <summary>
    ''' Two markets are equal when their MarketIDs match, whatever their other fields or topics
    ''' hold.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim p As Market = TryCast(obj, Market)
        Return p IsNot Nothing AndAlso p.MarketID = MarketID
    End Function

    ''' <summary>
    ''' Hashes MarketID, so markets that Equals treats as equal always share a hash code.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return MarketID.GetHashCode
    End Function

#Region "TopicList"
    ''' <summary>
    ''' Returns False and leaves oUpdate unchanged only when oTopic is Nothing; otherwise it
    ''' registers the topic and always fills oUpdate with something the topic can show at once.
    ''' </summary>
    Public Function TryAddTopic(oTopic As TopicMarket, ByRef oUpdate As UpdateData) As Boolean
        Dim result As Boolean = False

        If oTopic IsNot Nothing Then
            moTopicList(oTopic.TopicID) = oTopic
            ' While disconnected nothing is sent; the ConnectionVerified handler later sends both
            ' the details request and a forced subscription.
            If moRTDServer.IsConnected = True Then
                Me.RequestMarketDetails()
                UpdateSubscription()
            End If
            ' Sources are tried in order: market details, depth, trade, settlement, then high/low,
            ' and the first one that yields an update wins. AndAlso stops at that first success.
            If oTopic.TryGetTopicUpdate(Me, oUpdate) = False _
                    AndAlso oTopic.TryGetTopicUpdate(Me.Depth, oUpdate) = False _
                    AndAlso oTopic.TryGetTopicUpdate(Me.Trade, oUpdate) = False _
                    AndAlso oTopic.TryGetTopicUpdate(Me.Settlement, oUpdate) = False _
                    AndAlso oTopic.TryGetTopicUpdate(Me.HighLow, oUpdate) = False Then
                ' Used when no source has data yet, so the topic shows a placeholder naming the
                ' market it is waiting for.
                oUpdate = New UpdateData(oTopic.TopicID, $"Awaiting Data Exchange={ExchangeID} Contract={ContractID} Market={MarketID}")
            End If ' If its not available get something

            result = True
        End If

        Return result
    End Function

    ''' <summary>
    ''' Returns True only when it actually sent a request. Later calls on the same connection return
    ''' False without sending.
    ''' </summary>
    Private Function RequestMarketDetails() As Boolean
        Dim success As Boolean = False

        If mblnDetailsRequested = False Then
            mblnDetailsRequested = True
            Dim oMsg As New Messages.MsgRTDMarketDetailsRequest(ExchangeID, ContractID, MarketID)
            moRTDServer.SendMessage(oMsg)
            success = True
        End If

        Return success
    End Function

    ''' <summary>
    ''' The buffer and levels last sent to the server, which UpdateSubscription compares against to
    ''' skip unchanged sends. They are separate from menDepthBuffer and menDepthLevels, which the
    ''' Process methods read.
    ''' </summary>
    Private meDepthBuffer As DepthBuffer = DepthBuffer.NoDepth
    Private meDepthLevels As DepthLevels = DepthLevels.OneLevel
    ''' <summary>
    ''' False until a subscription is sent, and again once the market is removed at the server.
    ''' NoDepth is the same value as Trades, so the values above cannot tell that nothing is
    ''' subscribed.
    ''' </summary>
    Private mblnSubscriptionSent As Boolean = False
    ''' <summary>
    ''' The combined subscription is TenLevel if any topic wants ten levels, otherwise OneLevel.
    ''' The buffer is that of the last topic, in enumeration order, whose buffer is not NoDepth.
    ''' A message goes out only when either value differs from what was last sent, when none was
    ''' sent since the market was created or removed, or when forced.
    ''' </summary>
    Private Sub UpdateSubscription(Optional force As Boolean = False)
        ' Example: topic A wants OneLevel with SmartTrade and topic B wants TenLevel with NoDepth.
        ' The loop gives TenLevel, because B asks for it, and SmartTrade, because B's NoDepth is
        ' skipped.
        Dim ou As DepthLevels = DepthLevels.OneLevel
        Dim ob As DepthBuffer = DepthBuffer.NoDepth
        For Each topic As TopicMarket In moTopicList.Values
            If topic.DepthLevels = DepthLevels.TenLevel Then
                ou = DepthLevels.TenLevel
            End If
            If topic.DepthBuffer <> DepthBuffer.NoDepth Then
                ob = topic.DepthBuffer
            End If
        Next
        If force OrElse Not mblnSubscriptionSent OrElse _
                meDepthBuffer <> ob OrElse meDepthLevels <> ou Then
            mblnSubscriptionSent = True
            meDepthBuffer = ob
            meDepthLevels = ou
            moRTDServer.SendMessage(New Messages.MsgRTDMarketDepthSubscribe(ExchangeID, ContractID, MarketID, meDepthBuffer, meDepthLevels))
        End If
    End Sub

    ''' <summary>
    ''' Returns False and sends nothing when no topic has this ID.
    ''' </summary>
    Public Function RemoveTopic(topicid As Integer) As Boolean
        Dim result As Boolean = False

        Dim oTopic As TopicMarket = Nothing
        If moTopicList.TryGetValue(topicid, oTopic) Then
            moTopicList.Remove(topicid)
            ' When the last topic goes, the market is removed at the server instead of being
            ' resubscribed, and the next topic added subscribes it again.
            If moTopicList.Count > 0 Then
                UpdateSubscription()
            Else
                moRTDServer.SendMessage(New Messages.MsgRTDMarketRemove(ExchangeID, ContractID, MarketID))
                mblnSubscriptionSent = False
            End If
            result = True
        End If

        Return result
    End Function

    ''' <summary>
    ''' Details are requested again if a disconnect cleared the flag, and the subscription is forced
    ''' out even when it matches what was sent before the connection was lost.
    ''' </summary>
    Private Sub moRTDServer_ConnectionVerified() Handles moRTDServer.ConnectionVerified
        Me.RequestMarketDetails()
        UpdateSubscription(True)
    End Sub

    ''' <summary>
    ''' Clearing the flag is what lets the next ConnectionVerified send a fresh details request.
    ''' </summary>
    Private Sub moRTDServer_Disconnected(reason As String) Handles moRTDServer.Disconnected
        mblnDetailsRequested = False
    End Sub

    ''' <summary>
    ''' With no topics left, UpdateSubscription works out OneLevel with NoDepth and sends that only
    ''' if it differs from the last subscription. Unlike RemoveTopic, no market-remove message is
    ''' sent.
    ''' </summary>
    Public Sub ClearTopics()
        moTopicList.Clear()
        UpdateSubscription()
    End Sub
#End Region
End Class
