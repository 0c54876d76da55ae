' Routes incoming RTD market messages and topic requests to per-market objects, creating a market
' the first time its exchange, contract and market ID appear. Markets are keyed by all three IDs.
' Markets named by details or ident messages are also indexed by market ID alone and by numeric
' ident, and depth, settlement and high/low messages use those indexes to find their target.
' Topics are recorded by topic ID so they can later be removed from the market holding them. Each
' market's TopicUpdate is hooked when the market is added, unhooked when it is removed, and
' re-raised from this class.
Imports System.Collections.Concurrent
Imports T4.Messages

Class MarketData
       Public Event TopicUpdate(ByVal sender As Object, ByVal e As TopicUpdateEventArgs)
	Private WithEvents moRTDServer As RTD

       ''' <summary>
       ''' Topic ID to topic. AddTopic overwrites an entry with the same ID, and TryRemoveTopic
       ''' drops the entry before it looks up the market.
       ''' </summary>
       Private moTopicsByID As New Dictionary(Of Int32, TopicMarket)
       ''' <summary>
       ''' Tuple is ExchangeID, ContractID,  MarketID
       ''' </summary>
       ''' <remarks></remarks>
       Private moMarkets As _
           New ConcurrentDictionary(Of Tuple(Of String, String, String), Market)

       ''' <summary>
       ''' Numeric ident to market. It is filled only for idents greater than zero, from ident and
       ''' details messages.
       ''' </summary>
       Private moT4DefinedMarketsByIdent As _
           New ConcurrentDictionary(Of Int32, Market)

       ''' <summary>
       ''' Market ID alone to market. The latest details or ident message for a market ID wins, so
       ''' this can point at a different exchange/contract instance than an earlier message did.
       ''' </summary>
       Private moT4DefinedMarketsByID As _
           New ConcurrentDictionary(Of String, Market)

       ''' <summary>
       ''' Looks only in the market-ID index, so a market is found here only after a details or
       ''' ident message has registered it.
       ''' </summary>
       Friend Function TryGetT4Market(marketid As String,
                                      ByRef market As Market) As Boolean

           TryGetT4Market = moT4DefinedMarketsByID.TryGetValue(marketid, market)

       End Function

       Friend Function TryGetMarket(ByVal exchangeid As String, _
                                    ByVal contractid As String, _
                                    ByVal marketid As String, _
                                    ByRef market As Market) As Boolean

           ' Tuple equality compares all three strings, so the same market ID under another
           ' exchange or contract is a separate key.
           Dim lsKey As New Tuple(Of String, String, String)(exchangeid, contractid, marketid)

           TryGetMarket = moMarkets.TryGetValue(lsKey, market)

       End Function

       Private Function TryAddMarket(ByVal exchangeid As String, _
                                     ByVal contractid As String, _
                                     ByVal marketid As String, _
                                     ByRef market As Market) As Boolean

           Dim lbResult = False

           ' A blank or Nothing part rejects the add and leaves market unchanged, so callers using
           ' OrElse skip their work for such messages.
           If Not String.IsNullOrWhiteSpace(exchangeid) AndAlso _
              Not String.IsNullOrWhiteSpace(contractid) AndAlso _
              Not String.IsNullOrWhiteSpace(marketid) Then

               Dim lsKey As New Tuple(Of String, String, String)(exchangeid, contractid, marketid)

               ' Detaches and drops any market already under this key, so the new instance
               ' replaces it and the old one stops forwarding TopicUpdate.
               TryRemoveMarket(lsKey, Nothing)            ' This removes any old market

               market = New Market(moRTDServer, exchangeid, contractid, marketid)

               AddHandler market.TopicUpdate, AddressOf OnTopicUpdate

               moMarkets(lsKey) = market

               lbResult = True

           End If

           TryAddMarket = lbResult

       End Function

       Private Function TryRemoveMarket(ByVal tuple As Tuple(Of String, String, String), ByRef market As Market) As Boolean

           ' The handler is removed only when the key was present. Nothing or a missing key
           ' returns False.
           If tuple IsNot Nothing AndAlso moMarkets.TryRemove(tuple, market) Then

               RemoveHandler market.TopicUpdate, AddressOf OnTopicUpdate

               TryRemoveMarket = True

           Else

               TryRemoveMarket = False

           End If

       End Function

       Private Function TryRemoveMarket(ByVal exchangeid As String, _
                                        ByVal contractid As String, _
                                        ByVal marketid As String, _
                                        ByRef market As Market) As Boolean

           Dim lsKey As New Tuple(Of String, String, String)(exchangeid, contractid, marketid)

           TryRemoveMarket = TryRemoveMarket(lsKey, market)

       End Function

       Public ReadOnly Property RTDServer() As RTD
		Get
			RTDServer = moRTDServer
		End Get
	End Property

	Friend Sub New(ByVal rtdserver As RTD)
		moRTDServer = rtdserver
	End Sub

	''' <summary>
	''' Only market topics are accepted; other Topic types return False and are not recorded. The
	''' topic is stored by ID before the market lookup, so it stays recorded even when its IDs are
	''' blank and no market is created.
	''' </summary>
	Private Function AddTopic(ByVal oTopic As Topic, _
							  ByRef oUpdate As UpdateData) As Boolean
		Dim lbResult As Boolean = False

           Dim oMarketTopic As TopicMarket

           oMarketTopic = TryCast(oTopic, TopicMarket)

           If oMarketTopic IsNot Nothing Then

               moTopicsByID.Item(oTopic.TopicID) = oMarketTopic  'Allow for a overwrite

               With oMarketTopic

                   Dim MarketFound As Market = Nothing

                   If TryGetMarket(.ExchangeID, .ContractID, .MarketID, MarketFound) OrElse _
                       TryAddMarket(.ExchangeID, .ContractID, .MarketID, MarketFound) Then

                       ' True only when the market accepts the topic. oUpdate is whatever the
                       ' market's TryAddTopic set.
                       If MarketFound.TryAddTopic(oMarketTopic, oUpdate) Then

                           lbResult = True

                       End If

                   End If

               End With

           End If

           AddTopic = lbResult

       End Function

	Friend Function TryRemoveTopic(ByVal topicid As Integer) As Boolean
		Dim lbResult As Boolean = False

           Dim oMarketTopic As TopicMarket = Nothing
		' The topic entry is removed even when its market is no longer found, and in that case the
		' call returns False.
		If moTopicsByID.TryGetValue(topicid, oMarketTopic) Then
			moTopicsByID.Remove(topicid)


               With oMarketTopic

                   Dim MarketFound As Market = Nothing

                   If TryGetMarket(.ExchangeID, .ContractID, .MarketID, MarketFound) Then

                       MarketFound.RemoveTopic(oMarketTopic.TopicID)

                       lbResult = True

                   End If

               End With
		End If
           TryRemoveTopic = lbResult
       End Function

       ''' <summary>
       ''' Dispatches on message type. An exception from any handler is traced here and is not
       ''' rethrown to the caller.
       ''' </summary>
       Friend Sub Message(ByVal poMessage As Message)
           Try
               Select Case poMessage.MessageType
                   Case MessageType.TYPE_T4_RTD_MARKET_DETAILS
                       ProcessMarketDetails(poMessage)
                   Case MessageType.TYPE_T4_RTD_MARKET_DETAILS_RESPONSE
                       ProcessMarketDetailsResponse(poMessage)
                   Case MessageType.TYPE_T4_RTD_MARKET_DEPTH
                       ProcessMarketDepth(poMessage)
                   Case MessageType.TYPE_T4_RTD_MARKET_IDENT
                       ProcessMarketIdent(poMessage)
                   Case MessageType.TYPE_T4_RTD_MARKET_SETTLEMENT
                       ProcessMarketSettlement(poMessage)
                   Case MessageType.TYPE_T4_RTD_MARKET_HIGHLOW
                       ProcessMarketHighLow(poMessage)
                   Case Else
                       Tracing.ErrorTrace("MarketData::Message Unexpected MessageType: " & CInt(poMessage.MessageType))
               End Select
           Catch ex As Exception
               Tracing.ErrorTrace(String.Format("MarketData::Message Error: " & ex.ToString()))
           End Try
       End Sub


       Private Sub ProcessMarketDetailsResponse(ByVal poMessage As Message)
           Dim loMsg As MsgRTDMarketDetailsResponse = TryCast(poMessage, MsgRTDMarketDetailsResponse)
           If loMsg IsNot Nothing Then
               With loMsg

                   Dim oMarketFound As Market = Nothing

                   ' Uses the same get-or-create as AddTopic, so a details response can create a
                   ' market before any topic asks for it.
                   If TryGetMarket(.ExchangeID, .ContractID, .MarketID, oMarketFound) OrElse _
                       TryAddMarket(.ExchangeID, .ContractID, .MarketID, oMarketFound) Then

                       oMarketFound.Message(poMessage)

                   End If

               End With

               Tracing.ErrorTrace("MarketData::MsgRTDMarketDetailsResponse: " & poMessage.ToXML)

           End If
       End Sub

       Private Sub ProcessMarketDetails(ByVal poMessage As Message)


           Dim loMsg As MsgRTDMarketDetails = TryCast(poMessage, MsgRTDMarketDetails)
           If loMsg IsNot Nothing Then
               With loMsg

                   Dim oMarketFound As Market = Nothing

                   If TryGetMarket(loMsg.ExchangeID, loMsg.ContractID, loMsg.MarketID, oMarketFound) OrElse _
                       TryAddMarket(.ExchangeID, .ContractID, .MarketID, oMarketFound) Then

                       ''  See if the Market already exists in another Exchange or Contract
                       Dim oMarketDifferentExchangeContract As Market = Nothing

                       ' A market already listed under this market ID may be an instance for
                       ' another exchange or contract. Its ident is unmapped first, and then the
                       ' found market's own ident is mapped. If both share an ident, the new
                       ' mapping survives because it is written after the removal.
                       If moT4DefinedMarketsByID.TryGetValue(oMarketFound.MarketID, oMarketDifferentExchangeContract) Then

                           moT4DefinedMarketsByIdent.TryRemove(oMarketDifferentExchangeContract.Ident, Nothing)    ' get rid of ident if Exchange/Contract has changed

                       End If

                       If oMarketFound.Ident > 0 Then
                           moT4DefinedMarketsByIdent(oMarketFound.Ident) = oMarketFound ' Ensure ident mapped correctly 
                       End If
                       moT4DefinedMarketsByID(oMarketFound.MarketID) = oMarketFound

                       oMarketFound.Message(poMessage)

                   End If

               End With
           End If
       End Sub

       Private Sub ProcessMarketSettlement(poMessage As Message)

           Dim loMsg As MsgRTDMarketSettlement = TryCast(poMessage, MsgRTDMarketSettlement)
           If loMsg IsNot Nothing Then
               Dim loMarket As Market = Nothing

               ' The ident index is tried first. The ID index is tried only if that fails and the
               ' message carries a market ID, and a message matching neither is dropped. Ident 0
               ' is never mapped, so a message with ident 0 is found only through its market ID.
               If moT4DefinedMarketsByIdent.TryGetValue(loMsg.MarketIdent, loMarket) OrElse _
                  loMsg.MarketID IsNot Nothing AndAlso moT4DefinedMarketsByID.TryGetValue(loMsg.MarketID, loMarket) Then

                   loMarket.Message(loMsg)

               End If
           End If
       End Sub

       ''' <summary>
       ''' Has its own Try, so errors are traced under this method's name and do not reach the
       ''' handler in Message.
       ''' </summary>
       Private Sub ProcessMarketHighLow(poMessage As Message)
           Try
               Dim loMsg As MsgRTDMarketHighLow = TryCast(poMessage, MsgRTDMarketHighLow)
               If loMsg IsNot Nothing Then
                   Dim loMarket As Market = Nothing

                   If moT4DefinedMarketsByIdent.TryGetValue(loMsg.MarketIdent, loMarket) OrElse _
                      loMsg.MarketID IsNot Nothing AndAlso moT4DefinedMarketsByID.TryGetValue(loMsg.MarketID, loMarket) Then

                       loMarket.Message(loMsg)

                   End If
               End If
           Catch ex As Exception
               Tracing.ErrorTrace(String.Format("MarketData::ProcessMarketHighLow Error: " & ex.ToString()))
           End Try
       End Sub

       Private Sub ProcessMarketIdent(poMessage As Message)

           Dim loMsg As MsgRTDMarketIdent = TryCast(poMessage, MsgRTDMarketIdent)
           If loMsg IsNot Nothing Then
               Dim loMarket As Market = Nothing
               With loMsg

                   If TryGetMarket(.ExchangeID, .ContractID, .MarketID, loMarket) OrElse _
                       TryAddMarket(.ExchangeID, .ContractID, .MarketID, loMarket) Then

                       ' The ident is set on the market and indexed only when it is positive. The
                       ' market ID is mapped in every case.
                       If loMsg.MarketIdent > 0 Then
                           loMarket.SetIdent(loMsg.MarketIdent)
                           moT4DefinedMarketsByIdent(loMsg.MarketIdent) = loMarket

                       End If
                       moT4DefinedMarketsByID(loMsg.MarketID) = loMarket

                   End If

               End With

           End If

       End Sub

       Private Sub ProcessMarketDepth(poMessage As Message)

           Dim loMsg As MsgRTDMarketDepth = TryCast(poMessage, MsgRTDMarketDepth)
           If loMsg IsNot Nothing Then
               Dim loMarket As Market = Nothing

               ' Depth for a market that no details or ident message has registered is dropped
               ' silently.
               If moT4DefinedMarketsByIdent.TryGetValue(loMsg.MarketIdent, loMarket) OrElse _
                  loMsg.MarketID IsNot Nothing AndAlso moT4DefinedMarketsByID.TryGetValue(loMsg.MarketID, loMarket) Then

                   loMarket.Message(loMsg)

               End If

           End If
       End Sub


       ''' <summary>
       ''' Nothing or empty strings return False and leave topic and update untouched, and a parse
       ''' failure sets topic to Nothing. Once parsing succeeds the result is True whether or not
       ''' AddTopic attached the topic to a market, and update holds whatever AddTopic set.
       ''' </summary>
       Public Function TryAddTopic(ByVal topicid As Integer, _
                                   ByVal strings As Array,
                                   ByRef topic As Topic,
                                   ByRef update As UpdateData
                                   ) As Boolean
           Dim lbResult As Boolean = False

           If strings IsNot Nothing AndAlso strings.Length > 0 Then
               Dim loTopic As Topic = Nothing
               Dim oUpdate As UpdateData = Nothing

               If TopicMarket.TryCreateTopic(topicid, strings, loTopic) Then
                   AddTopic(loTopic, oUpdate)
                   topic = loTopic
                   update = oUpdate
                   lbResult = True
               Else
                   topic = Nothing

               End If


           End If

           TryAddTopic = lbResult

       End Function

       ''' <summary>
       ''' Forwards a market's event with its original sender and arguments.
       ''' </summary>
       Private Sub OnTopicUpdate(sender As Object, e As TopicUpdateEventArgs)
		RaiseEvent TopicUpdate(sender, e)
	End Sub
End Class
