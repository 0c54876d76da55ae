' Parses an RTD request's string array into a market topic (exchange, contract and market IDs, a
' field, a price/volume format and a depth level) and then turns incoming market objects into
' UpdateData for that topic. TryCreateTopic builds the object and calls Init, which validates the
' array, maps short aliases onto canonical field names and stores the parsed values only when
' everything is valid. Init also decides which depth levels and buffer the topic needs. Each
' TryGetTopicUpdate overload serves one data source (market details, depth, trades, settlement,
' high/low), answers only the fields belonging to that source and returns False for any other
' field. Prices are formatted through RTD.TryGetPrice using the stored price/volume format, and a
' missing value yields an empty-string update.
Imports T4Definitions

Friend Class TopicMarket
    Inherits Topic


#Region "Members"
    ''' <summary>
    ''' Built in Init from category, market ID, normalized field, price/volume format and level;
    ''' exchange and contract IDs are not part of it.
    ''' </summary>
    Private mstrUniqueID As String
    ''' <summary>
    ''' One unless Init sees a Trades-buffered field with a level above zero, in which case Ten.
    ''' </summary>
    Private meDepthLevels As DepthLevels
    Private meDepthBuffer As DepthBuffer

    Private mstrExchangeID As String
    Private mstrContractID As String
    Private mstrMarketID As String
    ''' <summary>
    ''' One of the formats accepted by ValidPriceVolume for price fields, or empty for five-element
    ''' requests.
    ''' </summary>
    Private mstrPriceVolume As String
    ''' <summary>
    ''' Depth index 0 to 9; stays 0 when the request has no seventh element.
    ''' </summary>
    Private miLevel As Integer
#End Region

#Region "Construction"
    ''' <summary>
    ''' Protected, so instances come from TryCreateTopic; the defaults here hold until Init
    ''' succeeds.
    ''' </summary>
    Protected Sub New(ByVal topicid As Integer)
        MyBase.New(topicid)
        meDepthLevels = DepthLevels.One
        meDepthBuffer = DepthBuffer.None
    End Sub

    ''' <summary>
    ''' Expected layout: [0] category "Market", [1] exchange ID, [2] contract ID, [3] market ID, [4]
    ''' field, then optionally [5] price/volume format and [6] level. Returns False and leaves the
    ''' ID, field and level members untouched on any failure.
    ''' </summary>
    Protected Friend Overrides Function Init(ByVal strings As System.Array) As Boolean
        Dim bInit As Boolean = False

        ' If SetStrings fails nothing is parsed and Init returns False.
        If SetStrings(strings) Then
            Dim strCategory As String = strings.GetValue(0).ToString

            If strCategory = "Market" Then
                Dim buffer As DepthBuffer = DepthBuffer.None

                Dim strExchangeID As String = ""
                Dim strContractID As String = ""
                Dim strMarketID As String = ""
                Dim strField As String = ""
                Dim strPriceVolume As String = ""
                Dim iLevel As Integer = 0

                ' Arrays with fewer than five elements start and stay invalid, so they fall
                ' through to an invalid result.
                Dim bValid As Boolean = strings.Length >= 5

                If strings.Length >= 5 Then
                    strExchangeID = Me.Strings.GetValue(1).ToString
                    strContractID = Me.Strings.GetValue(2).ToString
                    strMarketID = Me.Strings.GetValue(3).ToString
                    ' Blank or whitespace-only IDs reject the topic.
                    If String.IsNullOrWhiteSpace(strExchangeID) OrElse _
                        String.IsNullOrWhiteSpace(strContractID) OrElse _
                        String.IsNullOrWhiteSpace(strMarketID) Then
                        bValid = False
                    End If

                    If bValid Then
                        ' Five elements means a detail field with no price/volume format; aliases
                        ' are rewritten to the names TryGetTopicUpdate matches, e.g. "Description"
                        ' becomes "MarketDescription" and "Mode" becomes "MarketMode".
                        If strings.Length = 5 Then
                            strField = Me.Strings.GetValue(4).ToString
                            Select Case strField
                                ' Traded volume needs the Trades buffer even in the five-element
                                ' form.
                                Case "TTV", "TotalTradedVolume"
                                    strField = "TotalTradedVolume"
                                    buffer = DepthBuffer.Trades

                                Case "Description"
                                    buffer = DepthBuffer.None
                                    strField = "MarketDescription"

                                ' These names already match the cases in
                                ' TryGetTopicUpdate(Market), so they pass through unchanged.
                                Case "ExchangeDescription", "ContractDescription", "MarketDescription", "ShortDescription", _
                                        "ExpiryYear", "ExpiryMonth", "ExchangeID", "ContractID", "MarketID", "Currency"
                                    buffer = DepthBuffer.None

                                Case "MarketMode", "Mode"
                                    buffer = DepthBuffer.None
                                    strField = "MarketMode"

                                Case Else
                                    bValid = False

                            End Select
                        ElseIf strings.Length >= 6 Then
                            ' Six or more elements: field plus price/volume format. Arrays longer
                            ' than seven also land here, but the level is only read when there are
                            ' exactly seven.
                            strField = Me.Strings.GetValue(4).ToString
                            strPriceVolume = Me.Strings.GetValue(5).ToString
                            Select Case strField
                                ' For bid/offer style fields bValid is replaced by the format
                                ' check, so an unknown sixth element rejects the topic.
                                Case "B", "Bid"
                                    strField = "Bid"
                                    buffer = DepthBuffer.Trades
                                    bValid = ValidPriceVolume(strPriceVolume)

                                Case "O", "Offer"
                                    strField = "Offer"
                                    buffer = DepthBuffer.Trades
                                    bValid = ValidPriceVolume(strPriceVolume)

                                Case "BidDisplay"
                                    strField = "BidDisplay"
                                    buffer = DepthBuffer.Trades
                                    bValid = ValidPriceVolume(strPriceVolume)

                                Case "OfferDisplay"
                                    strField = "OfferDisplay"
                                    buffer = DepthBuffer.Trades
                                    bValid = ValidPriceVolume(strPriceVolume)

                                Case "BB", "BestBid"
                                    strField = "BestBid"
                                    buffer = DepthBuffer.Trades
                                    bValid = ValidPriceVolume(strPriceVolume)

                                Case "BO", "BestOffer"
                                    strField = "BestOffer"
                                    buffer = DepthBuffer.Trades
                                    bValid = ValidPriceVolume(strPriceVolume)

                                Case "BestBidDisplay"
                                    strField = "BestBidDisplay"
                                    buffer = DepthBuffer.Trades
                                    bValid = ValidPriceVolume(strPriceVolume)

                                Case "BestOfferDisplay"
                                    strField = "BestOfferDisplay"
                                    buffer = DepthBuffer.Trades
                                    bValid = ValidPriceVolume(strPriceVolume)

                                Case "LT", "LastTrade"
                                    strField = "LastTrade"
                                    buffer = DepthBuffer.Trades
                                    bValid = ValidPriceVolume(strPriceVolume)

                                ' The sixth element is read into strPriceVolume here but not
                                ' checked.
                                Case "TTV", "TotalTradedVolume"
                                    strField = "TotalTradedVolume"
                                    buffer = DepthBuffer.Trades

                                ' These names are kept as given and their format is not checked
                                ' here; the price overloads later send an empty string if
                                ' RTD.TryGetPrice rejects the format.
                                Case "High", "Low", "Settlement", "SettlementHeld"
                                    buffer = DepthBuffer.Trades

                                Case Else
                                    bValid = False

                            End Select
                        End If


                        If bValid Then
                            ' Example: {"Market","E","C","M","B","Volume","2"} gives Field "Bid",
                            ' PriceVolume "Volume", Level 2, DepthLevels Ten and UniqueID
                            ' "Market.M.Bid.Volume.2".
                            If strings.Length = 7 Then
                                'get level id
                                Dim iID As Integer = 0
                                ' The level text must parse as an integer from 0 to 9; "10" or
                                ' "-1" rejects the topic.
                                If Integer.TryParse(Me.Strings.GetValue(6).ToString, iID) AndAlso _
                                    iID >= 0 AndAlso iID <= 9 Then
                                    iLevel = iID
                                Else
                                    bValid = False
                                End If
                            End If
                        End If
                    End If

                End If

                ' Assigned whether or not parsing succeeded; because it uses the normalized field,
                ' aliases such as "B" and "Bid" produce the same ID.
                mstrUniqueID = strCategory & "." & _
                    strMarketID & "." & _
                    strField & "." & _
                    strPriceVolume & "." & _
                    iLevel.ToString

                ' All parsed values are committed together only after every check has passed.
                If bValid Then
                    mstrExchangeID = strExchangeID
                    mstrContractID = strContractID
                    mstrMarketID = strMarketID

                    ' The category and normalized field stored here are what the TryGetTopicUpdate
                    ' overloads later switch on through Me.Field.
                    mstrCatagory = strCategory
                    mstrPriceVolume = strPriceVolume
                    miLevel = iLevel

                    mstrField = strField

                    ' Level 0 (best price or first row) needs one level, while a deeper level
                    ' needs ten; e.g. Bid at level 3 gives Ten, and five-element TTV at level 0
                    ' gives One.
                    If buffer = DepthBuffer.Trades AndAlso iLevel > 0 Then
                        meDepthLevels = DepthLevels.Ten
                    Else
                        meDepthLevels = DepthLevels.One
                    End If
                    meDepthBuffer = buffer

                    bInit = True
                End If
            End If
        End If


        Return bInit
    End Function

    ''' <summary>
    ''' Exact string match against seven spellings; anything else, including "Quantity", makes Init
    ''' reject Bid, Offer, Best and LastTrade topics.
    ''' </summary>
    Private Function ValidPriceVolume(ByVal value As String) As Boolean
        Dim bReturn As Boolean = False

        Select Case value
            Case "Decimal", "RealDecimal", "ClearingDecimal", "PriceFormatAndDecimal", _
                "PriceFormatAndRealDecimal", "PriceFormatAndClearingDecimal", "Volume"
                bReturn = True
            Case Else
                bReturn = False
        End Select

        Return bReturn
    End Function
#End Region


#Region "Properties"
    ''' <summary>
    ''' Readable even after a failed Init, since Init sets the backing field before checking
    ''' validity.
    ''' </summary>
    Public Overrides ReadOnly Property UniqueID As String
        Get
            Return mstrUniqueID
        End Get
    End Property
    ''' <summary>
    ''' Set by Init from the buffer type and level; One by default.
    ''' </summary>
    Public ReadOnly Property DepthLevels As DepthLevels
        Get
            Return meDepthLevels
        End Get
    End Property
    ''' <summary>
    ''' Trades for depth, trade and high/low/settlement fields, None for detail fields and
    ''' MarketMode.
    ''' </summary>
    Public ReadOnly Property DepthBuffer As DepthBuffer
        Get
            Return meDepthBuffer
        End Get
    End Property

    Public ReadOnly Property ExchangeID As String
        Get
            Return mstrExchangeID
        End Get
    End Property
    Public ReadOnly Property ContractID As String
        Get
            Return mstrContractID
        End Get
    End Property
    Public ReadOnly Property MarketID As String
        Get
            Return mstrMarketID
        End Get
    End Property
    Public ReadOnly Property PriceVolume As String
        Get
            Return mstrPriceVolume
        End Get
    End Property
    Public ReadOnly Property Level As Integer
        Get
            Return miLevel
        End Get
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' On failure topic is set to Nothing, so callers only ever receive a topic whose Init returned
    ''' True.
    ''' </summary>
    Public Shared Function TryCreateTopic(ByVal TopicID As Integer, ByVal strings As System.Array, ByRef topic As Topic) As Boolean
        Dim bReturn As Boolean = False

        Dim ptopic As Topic = Nothing
        ptopic = New TopicMarket(TopicID)
        If ptopic.Init(strings) Then
            topic = ptopic
            bReturn = True
        Else
            topic = Nothing
            bReturn = False
        End If

        Return bReturn
    End Function

    ''' <summary>
    ''' Answers detail fields only once market.ProcessedDetails is true; for any other field, or
    ''' unprocessed details, it returns False and leaves updatedata as it was.
    ''' </summary>
    Public Function TryGetTopicUpdate(ByVal market As Market, ByRef updatedata As UpdateData) As Boolean
        Dim bReturn As Boolean = False

        If market IsNot Nothing AndAlso market.ProcessedDetails Then
            Select Case Me.Field
                Case "ExchangeID"
                    updatedata = New UpdateData(Me.TopicID, market.ExchangeID)
                    bReturn = True
                Case "ContractID"
                    updatedata = New UpdateData(Me.TopicID, market.ContractID)
                    bReturn = True
                Case "MarketID"
                    updatedata = New UpdateData(Me.TopicID, market.MarketID)
                    bReturn = True
                Case "ExchangeDescription"
                    updatedata = New UpdateData(Me.TopicID, market.ExchangeDescription)
                    bReturn = True
                Case "ContractDescription"
                    updatedata = New UpdateData(Me.TopicID, market.ContractDescription)
                    bReturn = True
                Case "MarketDescription"
                    updatedata = New UpdateData(Me.TopicID, market.MarketDescription)
                    bReturn = True
                Case "ShortDescription"
                    updatedata = New UpdateData(Me.TopicID, market.MarketShortDescription)
                    bReturn = True
                Case "ExpiryYear"
                    ' Integer division drops the last four digits, e.g. 12345678 \ 10000 = 1234.
                    Dim iYear As Integer = market.ExpiryDate \ 10000
                    updatedata = New UpdateData(Me.TopicID, iYear)
                    bReturn = True
                Case "ExpiryMonth"
                    ' Dividing by 100 and truncating drops the last two digits, and Mod 100 keeps
                    ' the next two, e.g. 12345678 gives 123456 and then 56.
                    Dim iMonth As Integer = CInt(Math.Truncate(market.ExpiryDate / 100)) Mod 100
                    updatedata = New UpdateData(Me.TopicID, iMonth)
                    bReturn = True
                Case "Currency"
                    updatedata = New UpdateData(Me.TopicID, market.Currency)
                    bReturn = True

            End Select
        End If

        Return bReturn
    End Function

    ''' <summary>
    ''' Handles MarketMode, best prices and per-level bid/offer fields; every matched field returns
    ''' True, with an empty string when there is no value.
    ''' </summary>
    Public Function TryGetTopicUpdate(ByVal depth As MarketDepth, ByRef updatedata As UpdateData) As Boolean
        Dim bReturn As Boolean = False

        If depth IsNot Nothing Then
            Select Case Me.Field
                Case "MarketMode"
                    updatedata = New UpdateData(Me.TopicID, depth.Mode.ToString)
                    bReturn = True

                ' Both the plain and Display variants read DisplayBestBid/DisplayBestOffer; the
                ' Display flag only changes how volume is written.
                Case "BestBid", "BestOffer", "BestBidDisplay", "BestOfferDisplay"
                    Dim value As PriceVolume = Nothing
                    Dim bIsDisplayPrice As Boolean = False
                    Dim bValid As Boolean = True

                    Select Case Me.Field
                        Case "BestBid"
                            value = depth.DisplayBestBid
                        Case "BestOffer"
                            value = depth.DisplayBestOffer
                        Case "BestBidDisplay"
                            value = depth.DisplayBestBid
                            bIsDisplayPrice = True
                        Case "BestOfferDisplay"
                            value = depth.DisplayBestOffer
                            bIsDisplayPrice = True
                        Case Else
                            bValid = False

                    End Select

                    If bValid Then
                        Dim volume As Integer? = Nothing
                        Dim priceValue As Price? = Nothing

                        ' A missing or empty entry leaves price and volume as Nothing, which leads
                        ' to an empty-string update below.
                        If value IsNot Nothing AndAlso value.IsEmpty = False Then
                            priceValue = value.Price
                            volume = value.Volume
                        End If

                        ' "Quantity" is treated like "Volume" here, although Init does not accept
                        ' it for these fields.
                        Select Case Me.PriceVolume
                            Case "Volume", "Quantity"
                                If volume IsNot Nothing Then
                                    ' Display volumes are marked by implied type: volume 25
                                    ' becomes "*(25)" when implied, "(25)" for an implied trade,
                                    ' and "25" otherwise.
                                    If bIsDisplayPrice Then
                                        Dim strFormat As String = ""
                                        Select Case value.ImpliedPriceType
                                            Case ImpliedPriceType.Implied
                                                strFormat = "*({0})"
                                            Case ImpliedPriceType.ImpliedTrade
                                                strFormat = "({0})"
                                            Case Else
                                                strFormat = "{0}"
                                        End Select
                                        updatedata = New UpdateData(Me.TopicID, String.Format(strFormat, value.Volume))
                                    Else
                                        ' The non-display volume is sent as a number rather than
                                        ' as text.
                                        updatedata = New UpdateData(Me.TopicID, value.Volume)
                                    End If
                                    bReturn = True
                                Else
                                    ' With no volume an empty string is still sent and True
                                    ' returned.
                                    updatedata = New UpdateData(Me.TopicID, "")
                                    bReturn = True
                                End If

                            Case Else
                                Dim objectValue As Object = Nothing
                                ' Any other format goes to RTD.TryGetPrice, possibly with a
                                ' Nothing price; if it returns False the update is an empty
                                ' string.
                                If RTD.TryGetPrice(priceValue, depth.Market, Me.PriceVolume, objectValue) Then
                                    updatedata = New UpdateData(Me.TopicID, objectValue)
                                    bReturn = True
                                Else
                                    updatedata = New UpdateData(Me.TopicID, "")
                                    bReturn = True
                                End If

                        End Select

                    End If

                ' Me.Level indexes the bid or offer list; e.g. with 3 offers, level 2 reads the
                ' last one and level 3 leaves value Nothing, giving a blank update.
                Case "Bid", "Offer", "BidDisplay", "OfferDisplay"
                    Dim value As PriceVolume = Nothing
                    Dim bIsDisplayPrice As Boolean = False
                    Dim bValid As Boolean = True

                    Select Case Me.Field
                        Case "Bid"
                            ' Count - 1 >= Level keeps GetByIndex inside the list.
                            If depth.Bids.Count - 1 >= Me.Level Then
                                value = depth.Bids.GetByIndex(Me.Level)
                            End If
                        Case "Offer"
                            If depth.Offers.Count - 1 >= Me.Level Then
                                value = depth.Offers.GetByIndex(Me.Level)
                            End If
                        Case "BidDisplay"
                            If depth.Bids.Count - 1 >= Me.Level Then
                                value = depth.Bids.GetByIndex(Me.Level)
                                bIsDisplayPrice = True
                            End If

                        Case "OfferDisplay"
                            If depth.Offers.Count - 1 >= Me.Level Then
                                value = depth.Offers.GetByIndex(Me.Level)
                                bIsDisplayPrice = True
                            End If
                        Case Else
                            bValid = False

                    End Select

                    If bValid Then
                        Dim volume As Integer? = Nothing
                        Dim priceValue As Price? = Nothing

                        ' Same handling as the best-price branch: an empty or absent row gives
                        ' Nothing for price and volume.
                        If value IsNot Nothing AndAlso value.IsEmpty = False Then
                            priceValue = value.Price
                            volume = value.Volume
                        End If

                        Select Case Me.PriceVolume
                            Case "Volume", "Quantity"
                                If volume IsNot Nothing Then
                                    ' Same implied-type marking as the best-price branch.
                                    If bIsDisplayPrice Then
                                        Dim strFormat As String = ""
                                        Select Case value.ImpliedPriceType
                                            Case ImpliedPriceType.Implied
                                                strFormat = "*({0})"
                                            Case ImpliedPriceType.ImpliedTrade
                                                strFormat = "({0})"
                                            Case Else
                                                strFormat = "{0}"
                                        End Select
                                        updatedata = New UpdateData(Me.TopicID, String.Format(strFormat, value.Volume))
                                    Else
                                        updatedata = New UpdateData(Me.TopicID, value.Volume)
                                    End If
                                    bReturn = True
                                Else
                                    updatedata = New UpdateData(Me.TopicID, "")
                                    bReturn = True
                                End If

                            Case Else
                                Dim objectValue As Object = Nothing
                                ' The price is formatted for depth.Market using this topic's
                                ' format, with an empty string on failure.
                                If RTD.TryGetPrice(priceValue, depth.Market, Me.PriceVolume, objectValue) Then
                                    updatedata = New UpdateData(Me.TopicID, objectValue)
                                    bReturn = True
                                Else
                                    updatedata = New UpdateData(Me.TopicID, "")
                                    bReturn = True
                                End If
                        End Select

                    End If

            End Select
        End If

        Return bReturn
    End Function

    ''' <summary>
    ''' Serves LastTrade and TotalTradedVolume; any other field returns False.
    ''' </summary>
    Public Function TryGetTopicUpdate(ByVal trade As MarketTrade, ByRef updatedata As UpdateData) As Boolean
        Dim bReturn As Boolean = False

        If trade IsNot Nothing Then
            Dim tradeValue As PriceVolume = Nothing
            Select Case Me.Field
                Case "LastTrade"
                    tradeValue = trade.LastTrade
                    ' A missing or empty last trade sends an empty string instead of a price or
                    ' volume.
                    If tradeValue IsNot Nothing AndAlso tradeValue.IsEmpty = False Then

                        Select Case Me.PriceVolume
                            Case "Volume", "Quantity"
                                ' Unlike depth volumes, the last-trade volume is sent as a number
                                ' with no implied-type marking.
                                updatedata = New UpdateData(Me.TopicID, tradeValue.Volume)
                                bReturn = True

                            Case Else
                                Dim objectValue As Object = Nothing
                                ' Formats the trade price for trade.Market with this topic's
                                ' format.
                                If RTD.TryGetPrice(tradeValue.Price, trade.Market, Me.PriceVolume, objectValue) Then
                                    updatedata = New UpdateData(Me.TopicID, objectValue)
                                    bReturn = True
                                Else
                                    updatedata = New UpdateData(Me.TopicID, "")
                                    bReturn = True
                                End If
                        End Select
                    Else
                        updatedata = New UpdateData(Me.TopicID, "")
                        bReturn = True
                    End If

                Case "TotalTradedVolume"
                    ' Sent as is, with no check on whether the trade has a value.
                    updatedata = New UpdateData(Me.TopicID, trade.TotalTradedVolume)
                    bReturn = True
            End Select
        End If

        Return bReturn
    End Function

    ''' <summary>
    ''' Serves Settlement and SettlementHeld; each formats its own price and falls back to an empty
    ''' string, always returning True for those two fields.
    ''' </summary>
    Public Function TryGetTopicUpdate(ByVal settlement As Settlement, ByRef updatedata As UpdateData) As Boolean
        Dim bReturn As Boolean = False

        If settlement IsNot Nothing Then
            Select Case Me.Field
                Case "Settlement"
                    Dim objectValue As Object = Nothing
                    If RTD.TryGetPrice(settlement.SettlementPrice, settlement.Market, Me.PriceVolume, objectValue) Then
                        updatedata = New UpdateData(Me.TopicID, objectValue)
                        bReturn = True
                    Else
                        updatedata = New UpdateData(Me.TopicID, "")
                        bReturn = True
                    End If
                    bReturn = True

                Case "SettlementHeld"
                    Dim objectValue As Object = Nothing
                    ' The held settlement price goes through the same formatting as the settlement
                    ' price.
                    If RTD.TryGetPrice(settlement.SettlementHeldPrice, settlement.Market, Me.PriceVolume, objectValue) Then
                        updatedata = New UpdateData(Me.TopicID, objectValue)
                        bReturn = True
                    Else
                        updatedata = New UpdateData(Me.TopicID, "")
                        bReturn = True
                    End If
            End Select
        End If

        Return bReturn
    End Function


    ''' <summary>
    ''' Serves High and Low from the same object, each formatted for highlow.Market; any other field
    ''' returns False.
    ''' </summary>
    Public Function TryGetTopicUpdate(ByVal highlow As HighLow, ByRef updatedata As UpdateData) As Boolean
        Dim bReturn As Boolean = False

        If highlow IsNot Nothing Then
            Select Case Me.Field
                Case "High"
                    Dim objectValue As Object = Nothing
                    If RTD.TryGetPrice(highlow.HighPrice, highlow.Market, Me.PriceVolume, objectValue) Then
                        updatedata = New UpdateData(Me.TopicID, objectValue)
                        bReturn = True

                    Else
                        updatedata = New UpdateData(Me.TopicID, "")
                        bReturn = True
                    End If

                Case "Low"
                    Dim objectValue As Object = Nothing
                    ' Low mirrors High: the price is formatted with this topic's format, or an
                    ' empty string is sent if formatting fails.
                    If RTD.TryGetPrice(highlow.LowPrice, highlow.Market, Me.PriceVolume, objectValue) Then
                        updatedata = New UpdateData(Me.TopicID, objectValue)
                        bReturn = True

                    Else
                        updatedata = New UpdateData(Me.TopicID, "")
                        bReturn = True
                    End If
            End Select
        End If

        Return bReturn
    End Function

#End Region

End Class
