' Holds account and position state for real-time data topics and sends changed topic values out
' through TopicUpdate events. AccountData takes each topic request and parses it as an account or
' a position topic. It creates the Account for that account number on first use and routes
' incoming account and position messages to it. Position copies one market's figures from each
' position update message, asks each topic it holds to produce a value from them, and raises one
' batched TopicUpdate. AccountData re-raises every Account's TopicUpdate, so one subscriber sees
' updates for all accounts. PriceVolume pairs a price, volume and order count with a market and
' provides cash and display helpers.
Imports System.Collections.Generic
Imports System.Collections.Concurrent
Imports System.Runtime.CompilerServices

''' <summary>
''' Figures for one account's position in one market, plus the topics that read them. The market is
''' not known at construction; the first position update message resolves it, and until then every
''' position figure keeps its default value.
''' </summary>
Friend Class Position

    Public Event TopicUpdate(ByVal sender As Object, ByVal e As TopicUpdateEventArgs)

    ''' <summary>
    ''' Stays Nothing until ProcessPositionUpdate resolves the market from a message's MarketID.
    ''' After that the cached market is reused for every later message, so the MarketID of later
    ''' messages is not looked up again.
    ''' </summary>
    Private WithEvents moMarket As Market
    Private WithEvents moRTDServer As RTD
    Private moAccount As Account
    ''' <summary>
    ''' Keyed by topic ID, so adding a topic whose ID is already present replaces the earlier topic
    ''' rather than adding a second entry.
    ''' </summary>
    Private moTopicList As New Dictionary(Of Integer, TopicPosition)
    ''' <summary>
    ''' Becomes True after the first message whose market could be resolved, and never goes back to
    ''' False. TryAddTopic reads it to decide whether a new topic can be given a real value straight
    ''' away.
    ''' </summary>
    Private mblnProcessedDetails As Boolean = False
    ''' <summary>
    ''' True while at least one stored topic has Subscribe set. TryAddTopic can only set it, and
    ''' RemoveTopic recomputes it from the topics that remain.
    ''' </summary>
    Private mblnSubscribed As Boolean = False

    Public ReadOnly Property ProcessedDetails() As Boolean
        Get
            Return mblnProcessedDetails
        End Get
    End Property
    Public ReadOnly Property Subscribe() As Boolean
        Get
            Return mblnSubscribed
        End Get
    End Property

    Friend Sub New(ByVal rtdserver As RTD, ByVal account As Account)
        moRTDServer = rtdserver
        moAccount = account
    End Sub
    ''' <summary>
    ''' Returns False only when oTopic is Nothing. In every other case the topic is stored and
    ''' update is filled, either with a real value or with the awaiting placeholder.
    ''' </summary>
    Public Function TryAddTopic(ByVal oTopic As TopicPosition, ByRef update As UpdateData) As Boolean
        Dim blnResult As Boolean = False

        If oTopic IsNot Nothing Then
            ' A topic without Subscribe leaves the flag as it is, so one subscribing topic keeps
            ' the position marked as subscribed.
            If oTopic.Subscribe Then
                mblnSubscribed = True
            End If

            moTopicList.Item(oTopic.TopicID) = oTopic

            ' The topic stays stored even when no value is ready. The first processed position
            ' update replaces this placeholder through TopicUpdate. Until then, the cell shows
            ' the awaiting text, and the topic is not read, so that update sends its value even
            ' when it equals the figure held now.
            If ProcessedDetails = False OrElse oTopic.TryGetTopicUpdate(Me, update) = False Then
                update = New UpdateData(oTopic.TopicID, String.Format("Awaiting Position Data: Account ({0}) Market {1}) Field ({2})", _
                                                                      oTopic.AccountNumber, _
                                                                      oTopic.MarketID, _
                                                                      oTopic.Field))
            End If

            blnResult = True
        End If

        Return blnResult
    End Function
    ''' <summary>
    ''' An unknown ID returns False and leaves both the topic list and the subscribed flag
    ''' untouched.
    ''' </summary>
    Public Function RemoveTopic(ByVal topicid As Integer) As Boolean
        Dim blnResult As Boolean = False

        Dim oTopic As TopicPosition = Nothing
        If moTopicList.TryGetValue(topicid, oTopic) Then
            moTopicList.Remove(topicid)
            ' The flag is rebuilt from scratch because the removed topic may have been the only
            ' one that had Subscribe set. For example, with topics 1 (Subscribe) and 2 (no
            ' Subscribe), removing 1 leaves the flag False, while removing 2 leaves it True.
            mblnSubscribed = False
            For Each oTopicListItem As TopicPosition In moTopicList.Values
                If oTopicListItem.Subscribe Then
                    mblnSubscribed = True
                    Exit For
                End If
            Next
            blnResult = True
        End If

        Return blnResult
    End Function
    Friend ReadOnly Property TopicCount() As Integer
        Get
            Return moTopicList.Count
        End Get
    End Property

    ''' <summary>
    ''' Updates from a message of any other type, or from a message whose market cannot be resolved,
    ''' are ignored. In that case no field changes and no event is raised.
    ''' </summary>
    Friend Sub ProcessPositionUpdate( _
                ByVal poMessage As Messages.Message)
        Dim oMessage As Messages.MsgRTDPositionUpdate = TryCast(poMessage, Messages.MsgRTDPositionUpdate)

        If oMessage IsNot Nothing Then

            If moMarket Is Nothing Then
                ' TryGetT4Market fills moMarket through its ByRef argument. If it finds nothing,
                ' moMarket stays Nothing and the lookup is tried again on the next message.
                moRTDServer.MarketData.TryGetT4Market(oMessage.MarketID, moMarket)
            End If

            If moMarket IsNot Nothing Then
                ' Every field is overwritten on each message, so the position reflects the latest
                ' message only. Nothing is accumulated between messages.
                With oMessage
                    miBuys = .Buys
                    miSells = .Sells
                    miDayBuys = .DayBuys
                    miDaySells = .DaySells

                    miWorkingBuys = .WorkingBuys
                    miWorkingSells = .WorkingSells

                    mdecUPL = .UPL
                    mdecRPL = .RPL
                    mdecUPLT = .UPLT
                    moOvernightUPL = .OvernightUPL

                    miTotalOpenVolume = .TotalOpenVolume
                    moTotalOvernightPrice = .TotalOvernightPrice
                    miOvernightPosition = .OvernightPosition
                    mdecMargin = .Margin
                    mdecPrevMargin = .PrevMargin
                    mdecMP = .MP
                    mdecPremium = .Premium

                    mdecUPLUSD = .UPLUSD
                    mdecUPLTUSD = .UPLTUSD
                    mdecDayRPL = .DayRPL
                    mdecDayRPLUSD = .DayRPLUSD
                    mdecDayUPL = .DayUPL
                    mdecDayUPLUSD = .DayUPLUSD
                    mdecDayUPLT = .DayUPLT
                    mdecDayUPLTUSD = .DayUPLTUSD

                    mdecUPLPrevDayHeldSettleSettle = .UPLPrevDayHeldSettleSettle
                    mdecUPLCurDayHeldSettle = .UPLCurDayHeldSettle

                    mdecUPLPrevDayMidPrice = .UPLPrevDayMidPrice
                    mdecUPLCurDayMidPrice = .mUPLCurDayMidPrice

                    mdecUPLPrevDayTheo = .UPLPrevDayTheo
                    mdecUPLCurDayTheo = .UPLCurDayTheo

                    mdecFeesAndCommissions = .FeesAndCommissions

                    mdtTradeDate = .TradeDate

                    ' These prices are computed by the message against the market resolved above,
                    ' which is why this whole block only runs when a market is known.
                    moTotalBuyFillPrice = .TotalBuyFillPrice(moMarket)
                    moTotalSellFillPrice = .TotalSellFillPrice(moMarket)
                    moDayTotalBuyFillPrice = .DayTotalBuyFillPrice(moMarket)
                    moDayTotalSellFillPrice = .DayTotalSellFillPrice(moMarket)

                    moTotalOpenPrice = .TotalOpenPrice(moMarket)
                    moAverageOpenPrice = .AverageOpenPrice(moMarket)
                End With

                Dim blnProcessedDetailsBefore As Boolean = False

                ' The value is True only on the first processed message, because
                ' mblnProcessedDetails is still False at that point.
                blnProcessedDetailsBefore = (mblnProcessedDetails = False)

                mblnProcessedDetails = True

                Dim oUpdates As New Dictionary(Of Integer, UpdateData)
                ' A topic that yields a value is always sent. A topic that cannot yield one gets
                ' "--" only on the first message, which replaces its awaiting placeholder; on
                ' later messages it is simply left out. Keying by topic ID means each topic
                ' appears at most once in the batch.
                For Each oTopic As TopicPosition In moTopicList.Values
                    Dim oTopicUpdate As UpdateData = Nothing
                    If oTopic.TryGetTopicUpdate(Me, oTopicUpdate) Then
                        oUpdates.Item(oTopicUpdate.TopicID) = oTopicUpdate
                    ElseIf blnProcessedDetailsBefore Then
                        oUpdates.Item(oTopic.TopicID) = New UpdateData(oTopic.TopicID, "--")
                    End If
                Next

                ' No event is raised for an empty batch, so subscribers never receive an update
                ' that carries no topics.
                If oUpdates.Count > 0 Then
                    RaiseEvent TopicUpdate(Me, New TopicUpdateEventArgs(oUpdates))
                End If
            End If
        End If
    End Sub

#Region "Position Properties"

    Public ReadOnly Property Account() As Account
        Get
            Return moAccount
        End Get
    End Property
    Public ReadOnly Property Market() As Market
        Get
            Return moMarket
        End Get
    End Property
    Private moAverageOpenPrice As Price?
    Public ReadOnly Property AverageOpenPrice() As Price?
        Get
            Return moAverageOpenPrice
        End Get
    End Property
    Private miBuys As Integer
    Public ReadOnly Property Buys() As Integer
        Get
            Return miBuys
        End Get
    End Property
    Private miSells As Integer
    Public ReadOnly Property Sells() As Integer
        Get
            Return miSells
        End Get
    End Property
    Private miDayBuys As Integer
    Public ReadOnly Property DayBuys() As Integer
        Get
            Return miDayBuys
        End Get
    End Property
    Private miDaySells As Integer
    Public ReadOnly Property DaySells() As Integer
        Get
            Return miDaySells
        End Get
    End Property
    Private miWorkingBuys As Integer
    Public ReadOnly Property WorkingBuys() As Integer
        Get
            Return miWorkingBuys
        End Get
    End Property
    Private miWorkingSells As Integer
    Public ReadOnly Property WorkingSells() As Integer
        Get
            Return miWorkingSells
        End Get
    End Property
    Private mdecUPL As Decimal?
    Public ReadOnly Property UPL() As Decimal?
        Get
            Return mdecUPL
        End Get
    End Property
    Private mdecRPL As Decimal?
    Public ReadOnly Property RPL() As Decimal?
        Get
            Return mdecRPL
        End Get
    End Property
    Private mdecUPLT As Decimal?
    Public ReadOnly Property UPLTrade() As Decimal?
        Get
            Return mdecUPLT
        End Get
    End Property
    Private moOvernightUPL As Decimal
    Public ReadOnly Property OvernightUPL() As Decimal
        Get
            Return moOvernightUPL
        End Get
    End Property
    Private moTotalBuyFillPrice As Price?
    Public ReadOnly Property TotalBuyFillPrice() As Price?
        Get
            Return moTotalBuyFillPrice
        End Get
    End Property
    Private moTotalSellFillPrice As Price?
    Public ReadOnly Property TotalSellFillPrice() As Price?
        Get
            Return moTotalSellFillPrice
        End Get
    End Property
    Private moDayTotalBuyFillPrice As Price?
    Public ReadOnly Property DayTotalBuyFillPrice() As Price?
        Get
            Return moDayTotalBuyFillPrice
        End Get
    End Property
    Private moDayTotalSellFillPrice As Price?
    Public ReadOnly Property DayTotalSellFillPrice() As Price?
        Get
            Return moDayTotalSellFillPrice
        End Get
    End Property
    Private moTotalOpenPrice As Price?
    Public ReadOnly Property TotalOpenPrice() As Price?
        Get
            Return moTotalOpenPrice
        End Get
    End Property
    Private miTotalOpenVolume As Integer
    Public ReadOnly Property TotalOpenVolume() As Integer
        Get
            Return miTotalOpenVolume
        End Get
    End Property
    Private moTotalOvernightPrice As Price?
    Public ReadOnly Property TotalOvernightPrice() As Price?
        Get
            Return moTotalOvernightPrice
        End Get
    End Property
    Private miOvernightPosition As Integer
    Public ReadOnly Property OvernightPosition() As Integer
        Get
            Return miOvernightPosition
        End Get
    End Property
    Private mdecMargin As Decimal
    Public ReadOnly Property Margin() As Decimal
        Get
            Return mdecMargin
        End Get
    End Property
    Private mdecPrevMargin As Decimal
    Public ReadOnly Property PrevMargin() As Decimal
        Get
            Return mdecPrevMargin
        End Get
    End Property
    Private mdecMP As Decimal
    Public ReadOnly Property MP() As Decimal
        Get
            Return mdecMP
        End Get
    End Property
    Private mdecPremium As Decimal
    Public ReadOnly Property Premium() As Decimal
        Get
            Return mdecPremium
        End Get
    End Property
    ''' <summary>
    ''' Buys minus sells. For example, 10 buys and 4 sells give 6.
    ''' </summary>
    Public ReadOnly Property Net() As Integer
        Get
            Return Buys - Sells
        End Get
    End Property
    Public ReadOnly Property DayNet() As Integer
        Get
            Return DayBuys - DaySells
        End Get
    End Property
    ''' <summary>
    ''' Computed as DayNet minus Net. For example, DayBuys 5 and DaySells 2 give DayNet 3; with Net
    ''' 6 the result is -3.
    ''' </summary>
    Public ReadOnly Property PrevNet() As Integer
        Get
            Return DayNet - Net
        End Get
    End Property
    ''' <summary>
    ''' Picks Net plus working buys when that exceeds the absolute value of Net minus working sells;
    ''' otherwise it picks Net minus working sells. IIf evaluates both branches and returns Object,
    ''' hence the Convert.ToInt32. For example, Net 2, WorkingBuys 3, WorkingSells 4: 5 &gt; |-2|
    ''' gives 5. Net -1, WorkingBuys 1, WorkingSells 5: 0 &gt; 6 is false, so the result is -6.
    ''' </summary>
    Public ReadOnly Property Worst() As Integer
        Get
            Return Convert.ToInt32(IIf(Net + WorkingBuys > Math.Abs(Net - WorkingSells), _
                            Net + WorkingBuys, Net - WorkingSells))
        End Get
    End Property
    ''' <summary>
    ''' A missing part falls back to the other part instead of making the sum Nothing. The result is
    ''' Nothing only when both are Nothing. For example, RPL 100 and UPL -40 give 60, and RPL
    ''' Nothing with UPL -40 gives -40.
    ''' </summary>
    Public ReadOnly Property PL() As Decimal?
        Get
            If RPL Is Nothing Then
                Return UPL
            ElseIf UPL Is Nothing Then
                Return RPL
            Else
                Return RPL + UPL
            End If
        End Get
    End Property
    ''' <summary>
    ''' Same fallback rule as PL, using the trade-based unrealised figure in place of UPL.
    ''' </summary>
    Public ReadOnly Property PLTrade() As Decimal?
        Get
            If RPL Is Nothing Then
                Return UPLTrade
            ElseIf UPLTrade Is Nothing Then
                Return RPL
            Else
                Return RPL + UPLTrade
            End If
        End Get
    End Property
    ''' <summary>
    ''' Same fallback rule as PL, applied to the day figures: Nothing only when both day parts are
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property DayPL() As Decimal?
        Get
            If DayRPL Is Nothing Then
                Return DayUPL
            ElseIf DayUPL Is Nothing Then
                Return DayRPL
            Else
                Return DayRPL + DayUPL
            End If
        End Get
    End Property
    ''' <summary>
    ''' Same fallback rule as DayPL, using the day trade-based unrealised figure.
    ''' </summary>
    Public ReadOnly Property DayPLTrade() As Decimal?
        Get
            If DayRPL Is Nothing Then
                Return DayUPLTrade
            ElseIf DayUPLTrade Is Nothing Then
                Return DayRPL
            Else
                Return DayRPL + DayUPLTrade
            End If
        End Get
    End Property
    Private mdecUPLUSD As Decimal?
    Friend ReadOnly Property UPLUSD() As Decimal?
        Get
            Return mdecUPLUSD
        End Get
    End Property
    Private mdecUPLTUSD As Decimal?
    Friend ReadOnly Property UPLTUSD() As Decimal?
        Get
            Return mdecUPLTUSD
        End Get
    End Property
    Private mdecDayRPL As Decimal?
    Friend ReadOnly Property DayRPL() As Decimal?
        Get
            Return mdecDayRPL
        End Get
    End Property
    Private mdecDayRPLUSD As Decimal?
    Friend ReadOnly Property DayRPLUSD() As Decimal?
        Get
            Return mdecDayRPLUSD
        End Get
    End Property
    Private mdecDayUPL As Decimal?
    Friend ReadOnly Property DayUPL() As Decimal?
        Get
            Return mdecDayUPL
        End Get
    End Property
    Private mdecDayUPLUSD As Decimal?
    Friend ReadOnly Property DayUPLUSD() As Decimal?
        Get
            Return mdecDayUPLUSD
        End Get
    End Property
    Private mdecDayUPLT As Decimal?
    Friend ReadOnly Property DayUPLTrade() As Decimal?
        Get
            Return mdecDayUPLT
        End Get
    End Property
    Private mdecDayUPLTUSD As Decimal?
    Friend ReadOnly Property DayUPLTUSD() As Decimal?
        Get
            Return mdecDayUPLTUSD
        End Get
    End Property

    Private mdecUPLPrevDayHeldSettleSettle As Decimal?
    Public ReadOnly Property UPLPrevDayHeldSettleSettle() As Decimal?
        Get
            Return mdecUPLPrevDayHeldSettleSettle
        End Get
    End Property
    Private mdecUPLCurDayHeldSettle As Decimal?
    Public ReadOnly Property UPLCurDayHeldSettle() As Decimal?
        Get
            Return mdecUPLCurDayHeldSettle
        End Get
    End Property
    ''' <summary>
    ''' Unlike PL, this sum needs both parts: if either day's figure is Nothing, the total is
    ''' Nothing. For example, 30 and -10 give 20, while 30 and Nothing give Nothing.
    ''' </summary>
    Public ReadOnly Property UPLTotalSettle() As Decimal?
        Get
            Dim decCurDayHeldSettle As Decimal? = mdecUPLCurDayHeldSettle
            Dim decPrevDayHeldSettleSettle As Decimal? = mdecUPLPrevDayHeldSettleSettle

            If decCurDayHeldSettle IsNot Nothing AndAlso decPrevDayHeldSettleSettle IsNot Nothing Then
                ' Both parts have been checked above, so converting them to Decimal cannot fail
                ' here.
                Return CType(decCurDayHeldSettle, Decimal) + CType(decPrevDayHeldSettleSettle, Decimal)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Private mdecUPLPrevDayMidPrice As Decimal?
    Public ReadOnly Property UPLPrevDayMidPrice() As Decimal?
        Get
            Return mdecUPLPrevDayMidPrice
        End Get
    End Property
    Private mdecUPLCurDayMidPrice As Decimal?
    Public ReadOnly Property UPLCurDayMidPrice() As Decimal?
        Get
            Return mdecUPLCurDayMidPrice
        End Get
    End Property
    ''' <summary>
    ''' Both parts are required, as in UPLTotalSettle; one missing day makes the total Nothing.
    ''' </summary>
    Public ReadOnly Property UPLTotalMidPrice() As Decimal?
        Get
            Dim decCurDayMidPrice As Decimal? = mdecUPLCurDayMidPrice
            Dim decPrevDayMidPrice As Decimal? = mdecUPLPrevDayMidPrice

            If decCurDayMidPrice IsNot Nothing AndAlso decPrevDayMidPrice IsNot Nothing Then
                Return CType(decCurDayMidPrice, Decimal) + CType(decPrevDayMidPrice, Decimal)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Private mdecUPLPrevDayTheo As Decimal?
    Public ReadOnly Property UPLPrevDayTheo() As Decimal?
        Get
            Return mdecUPLPrevDayTheo
        End Get
    End Property
    Private mdecUPLCurDayTheo As Decimal?
    Public ReadOnly Property UPLCurDayTheo() As Decimal?
        Get
            Return mdecUPLCurDayTheo
        End Get
    End Property
    ''' <summary>
    ''' Both parts are required, as in UPLTotalSettle; one missing day makes the total Nothing.
    ''' </summary>
    Public ReadOnly Property UPLTotalTheo() As Decimal?
        Get
            Dim decCurDayTheo As Decimal? = mdecUPLCurDayTheo
            Dim decPrevDayTheo As Decimal? = mdecUPLPrevDayTheo

            If decCurDayTheo IsNot Nothing AndAlso decPrevDayTheo IsNot Nothing Then
                Return CType(decCurDayTheo, Decimal) + CType(decPrevDayTheo, Decimal)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Private mdecFeesAndCommissions As Decimal
    Public ReadOnly Property FeesAndCommissions() As Decimal
        Get
            Return mdecFeesAndCommissions
        End Get
    End Property

    Private mdtTradeDate As DateTime
    Public ReadOnly Property TradeDate() As DateTime
        Get
            Return mdtTradeDate
        End Get
    End Property

    ''' <summary>
    ''' Divides the total buy fill price by the number of buys using Price's own division operator.
    ''' The Buys &gt; 0 test avoids dividing by zero, and a missing total also gives Nothing. For
    ''' example, a total of 500 over 5 buys gives 100.
    ''' </summary>
    Public ReadOnly Property AverageLongPrice() As Price?
        Get
            Dim oAverageLongPrice As Price?

            If Me.Buys > 0 AndAlso _
               Me.TotalBuyFillPrice Is Nothing = False Then
                oAverageLongPrice = Me.TotalBuyFillPrice.Value / Me.Buys
            Else
                oAverageLongPrice = Nothing
            End If

            Return oAverageLongPrice
        End Get
    End Property
    ''' <summary>
    ''' Mirrors AverageLongPrice on the sell side: Nothing when there are no sells or no total sell
    ''' fill price.
    ''' </summary>
    Public ReadOnly Property AverageShortPrice() As Price?
        Get
            Dim oAverageShortPrice As Price?

            If Me.Sells > 0 AndAlso _
               Me.TotalSellFillPrice Is Nothing = False Then
                oAverageShortPrice = Me.TotalSellFillPrice.Value / Me.Sells
            Else
                oAverageShortPrice = Nothing
            End If

            Return oAverageShortPrice
        End Get
    End Property
    ''' <summary>
    ''' Day-only version of AverageLongPrice, built from DayBuys and DayTotalBuyFillPrice with the
    ''' same zero and Nothing guards.
    ''' </summary>
    Public ReadOnly Property DayAverageLongPrice() As Price?
        Get
            Dim averageLongPrice As Price?

            If Me.DayBuys > 0 AndAlso _
               Me.DayTotalBuyFillPrice Is Nothing = False Then
                averageLongPrice = Me.DayTotalBuyFillPrice.Value / Me.DayBuys
            Else
                averageLongPrice = Nothing
            End If

            Return averageLongPrice
        End Get
    End Property
    ''' <summary>
    ''' Day-only version of AverageShortPrice, built from DaySells and DayTotalSellFillPrice with
    ''' the same zero and Nothing guards.
    ''' </summary>
    Public ReadOnly Property DayAverageShortPrice() As Price?
        Get
            Dim averageShortPrice As Price?

            If Me.DaySells > 0 AndAlso _
               Me.DayTotalSellFillPrice Is Nothing = False Then
                averageShortPrice = Me.DayTotalSellFillPrice.Value / Me.DaySells
            Else
                averageShortPrice = Nothing
            End If

            Return averageShortPrice
        End Get
    End Property

#End Region

End Class

''' <summary>
''' A price level bound to a market, carrying its volume and number of orders. Every field except
''' ImpliedPriceType is read-only after construction.
''' </summary>
Friend Class PriceVolume
    ''' <summary>
    ''' Shared instance with no market and no price, so IsEmpty is True for it. The parameterless
    ''' constructor builds an equivalent value.
    ''' </summary>
    Public Shared Empty As PriceVolume = New PriceVolume(Nothing, Nothing, 0, 0, ImpliedPriceType.None)

    Public ReadOnly Market As Market
    Public ReadOnly Volume As Integer
    Public ReadOnly Price As Price?
    Public ReadOnly NumOfOrders As Integer
    Public ImpliedPriceType As ImpliedPriceType = ImpliedPriceType.None


    ''' <summary>
    ''' Either a missing market or a missing price counts as empty, so cash and display results are
    ''' only meaningful when this is False.
    ''' </summary>
    Public ReadOnly Property IsEmpty() As Boolean
        Get
            Return Market Is Nothing OrElse Price Is Nothing
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when there is no price. Otherwise the price is converted to cash against
    ''' this instance's market.
    ''' </summary>
    Public Function Cash() As Decimal?
        Dim dec As Decimal?

        If Price IsNot Nothing Then
            dec = T4.Price.ToCash(Me.Market, Me.Price)
        Else
            dec = Nothing
        End If

        Return dec
    End Function

    ''' <summary>
    ''' Same conversion as Cash(), but a missing price returns the given value instead of Nothing.
    ''' For example, Cash(0D) returns 0 when there is no price.
    ''' </summary>
    Public Function Cash(ByVal pdecNullValue As Decimal) As Decimal
        Dim dec As Decimal

        If Price IsNot Nothing Then
            dec = T4.Price.ToCash(Me.Market, Me.Price)
        Else
            dec = pdecNullValue
        End If

        Return dec
    End Function

    Public Function Display() As String
        Return T4.Price.ToDisplay(Me.Market, Me.Price)
    End Function

    Public Sub New()
        Market = Nothing
        Price = Nothing
        Volume = 0
        NumOfOrders = 0
        ImpliedPriceType = ImpliedPriceType.None

    End Sub
    Public Sub New(ByVal poMarket As Market, _
                   ByVal poPrice As Price?, _
                   ByVal piVolume As Integer, _
                   ByVal piNumOfOrders As Integer, _
                   ByVal peImpliedPriceType As ImpliedPriceType)
        Market = poMarket
        Volume = piVolume
        Price = poPrice
        NumOfOrders = piNumOfOrders
        ImpliedPriceType = peImpliedPriceType
    End Sub
    ''' <summary>
    ''' Markets are compared by reference, not by value. ImpliedPriceType is not compared, so two
    ''' levels that differ only in implied type count as equal. This is declared Overloads, so it
    ''' only applies when the argument's static type is PriceVolume.
    ''' </summary>
    Public Overloads Function Equals(ByVal poPriceVolume As PriceVolume) As Boolean
        If Me.Market Is poPriceVolume.Market AndAlso _
            Me.Price.Equals(poPriceVolume.Price) AndAlso _
            Me.Volume = poPriceVolume.Volume AndAlso _
            Me.NumOfOrders = poPriceVolume.NumOfOrders Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Empty instances print a fixed marker. Any other instance prints volume, then price, then
    ''' order count.
    ''' </summary>
    Public Overrides Function ToString() As String
        If IsEmpty Then
            Return "<Empty>"
        Else
            Return String.Format("{0}@{1}, {2}", Me.Volume, Me.Price.ToString, Me.NumOfOrders, ImpliedPriceType.ToString)
        End If
    End Function

End Class

''' <summary>
''' Entry point for account and position topics. It owns one Account per account number and forwards
''' each Account's topic updates as its own event.
''' </summary>
Friend Class AccountData
    Public Event TopicUpdate(ByVal sender As Object, ByVal e As TopicUpdateEventArgs)

    Private WithEvents moRTDServer As RTD
    ''' <summary>
    ''' Maps each live topic ID to its topic, whether account or position, so removal can be checked
    ''' without knowing which account holds it.
    ''' </summary>
    Private moTopicsByID As New Dictionary(Of Integer, Topic)
    ''' <summary>
    ''' Entries are only added by TryAddTopic, so a message can only reach an account that some
    ''' topic has already asked for.
    ''' </summary>
    Private moAccounts As New ConcurrentDictionary(Of String, Account)

    Public ReadOnly Property RTDServer() As RTD
        Get
            Return moRTDServer
        End Get
    End Property
    Public ReadOnly Property Accounts() As ConcurrentDictionary(Of String, Account)
        Get
            Return moAccounts
        End Get
    End Property

    Friend Sub New(ByVal rtdserver As RTD)
        moRTDServer = rtdserver
    End Sub
    ''' <summary>
    ''' The topic map does not record which account owns a topic, so the removal is passed to every
    ''' account. The result says only whether the ID was known here.
    ''' </summary>
    Private Function RemoveTopic(ByVal topicid As Integer) As Boolean
        Dim blnResult As Boolean = False

        Dim oTopic As Topic = Nothing
        If moTopicsByID.TryGetValue(topicid, oTopic) Then
            moTopicsByID.Remove(topicid)
            For Each oAccount As Account In moAccounts.Values
                oAccount.RemoveTopic(topicid)
            Next
            blnResult = True
        End If

        Return blnResult
    End Function
    ''' <summary>
    ''' Routes by account number and message type. Messages for accounts that no topic has created
    ''' are dropped silently. Any exception is traced and swallowed, so one bad message does not
    ''' stop later ones from being processed.
    ''' </summary>
    Friend Sub Message(ByVal poMessage As Messages.Message)
        Try

            Dim oAccount As Messages.MsgRTDAccountBase = TryCast(poMessage, Messages.MsgRTDAccountBase)
            If oAccount IsNot Nothing Then
                Dim oTIAccount As Account = Nothing
                If moAccounts.TryGetValue(oAccount.AccountNumber, oTIAccount) Then
                    Select Case poMessage.MessageType
                        Case Messages.MessageType.RTDAccountDetails
                            oTIAccount.ProcessAccountDetails(poMessage)
                        Case Messages.MessageType.RTDAccountDetailsResponse
                            oTIAccount.ProcessAccountDetailsResponse(poMessage)
                        Case Messages.MessageType.RTDAccountUpdate
                            oTIAccount.ProcessAccountUpdate(poMessage)
                        Case Messages.MessageType.RTDAccountNotify
                            oTIAccount.ProcessAccountNotify(poMessage)
                        Case Messages.MessageType.RTDPositionUpdate
                            oTIAccount.ProcessPositionUpdate(poMessage)
                        Case Else
                            ' error
                            Tracing.ErrorTrace("AccountData::Message Unexpected MessageType: " & poMessage.MessageType)
                    End Select
                End If
            End If

        Catch ex As Exception
            Tracing.ErrorTrace(String.Format("MarketData::Message Error: " & ex.ToString))
        End Try

    End Sub
    ''' <summary>
    ''' Tries the request strings as an account topic first and as a position topic second, because
    ''' Select Case True takes the first case that evaluates to True. Strings that would parse as
    ''' both become an account topic. On success, topic and update are filled and the ID is
    ''' recorded. topic is set to Nothing only when neither parse succeeds; empty or missing strings
    ''' leave it as the caller passed it.
    ''' </summary>
    Public Function TryAddTopic(ByVal topicid As Integer, ByVal strings As Array, ByRef topic As Topic, ByRef update As UpdateData) As Boolean
        Dim blnResult As Boolean = False

        If strings IsNot Nothing AndAlso strings.Length > 0 Then
            Dim oTopicAccount As TopicAccount = Nothing
            Dim oTopicPosition As TopicPosition = Nothing

            Select Case True
                Case TopicAccount.TryCreateTopic(topicid, strings, oTopicAccount)
                    Dim oAccount As Account = Nothing
                    If moAccounts.TryGetValue(oTopicAccount.AccountNumber, oAccount) = False Then
                        ' The account is created and its event wired only once, when the account
                        ' number is first seen. It stays in the map even if adding the topic to it
                        ' then fails.
                        oAccount = New Account(moRTDServer, oTopicAccount.AccountNumber)
                        moAccounts.Item(oTopicAccount.AccountNumber) = oAccount
                        ' Wiring the handler here means every Account in the map forwards its
                        ' updates through OnTopicUpdate.
                        AddHandler oAccount.TopicUpdate, AddressOf OnTopicUpdate
                    End If

                    If oAccount.TryAddTopic(oTopicAccount, update) Then
                        moTopicsByID.Item(oTopicAccount.TopicID) = oTopicAccount
                        topic = oTopicAccount
                        blnResult = True
                    End If

                Case TopicPosition.TryCreateTopic(topicid, strings, oTopicPosition)
                    Dim oAccount As Account = Nothing
                    If moAccounts.TryGetValue(oTopicPosition.AccountNumber, oAccount) = False Then
                        oAccount = New Account(moRTDServer, oTopicPosition.AccountNumber)
                        moAccounts.Item(oTopicPosition.AccountNumber) = oAccount
                        AddHandler oAccount.TopicUpdate, AddressOf OnTopicUpdate
                    End If
                    If oAccount.TryAddTopic(oTopicPosition, update) Then
                        moTopicsByID.Item(oTopicPosition.TopicID) = oTopicPosition
                        topic = oTopicPosition
                        blnResult = True
                    End If

                Case Else
                    topic = Nothing

            End Select

        End If

        Return blnResult
    End Function
    Public Function TryRemoveTopic(ByVal topicid As Integer) As Boolean
        Return RemoveTopic(topicid)
    End Function
    ''' <summary>
    ''' Passes on the original sender rather than this object, so a subscriber can tell which
    ''' account produced the update.
    ''' </summary>
    Private Sub OnTopicUpdate(ByVal sender As Object, ByVal e As TopicUpdateEventArgs)
        RaiseEvent TopicUpdate(sender, e)
    End Sub

End Class
