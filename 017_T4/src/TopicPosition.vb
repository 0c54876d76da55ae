' Turns an array of topic strings into typed topics and, for position topics, turns later Position
' snapshots into UpdateData values. TopicPosition.Init accepts
' Position.Account.Exchange.Contract.Market.Field with an optional seventh element and stores the
' parts. TryGetTopicUpdate then picks a value from the Position by field name and sends it only
' when it differs from the last value recorded in this instance. TopicGeneral accepts three fixed
' one-word topics and uses the topic name as both field and unique ID. Both classes are built
' through a shared TryCreateTopic that constructs and then calls Init, and it hands back Nothing
' when Init rejects the strings.
Imports System.Xml

' Position.AccountNumber.ExchangeID.ContractID.MarketID.Field.PriceVolume
Friend Class TopicPosition
    Inherits Topic
    ''' <summary>
    ''' The four identity parts stay "" unless Init accepts the topic, because they are assigned
    ''' only after validation passes.
    ''' </summary>
    Private msAccountNumber As String = ""
    Private msExchangeID As String = ""
    Private msContractID As String = ""
    Private msMarketID As String = ""
    ''' <summary>
    ''' Optional seventh topic element passed unchanged to RTD.TryGetPrice for price fields; it
    ''' becomes "" for a six-element topic and stays Nothing if Init rejects the strings.
    ''' </summary>
    Private mstrPriceVolume As String
    ''' <summary>
    ''' Assigned even for rejected topics, but a rejected instance is discarded by TryCreateTopic.
    ''' </summary>
    Private mstrUniqueID As String
    ''' <summary>
    ''' Last numeric value sent, shared by the Price, Integer, Decimal and DateTime overloads
    ''' (DateTime as ticks); Nothing means no number has been sent yet.
    ''' </summary>
    Private mdecLastValue As Decimal? = Nothing
    ''' <summary>
    ''' Last string sent; "" means nothing sent yet, and "--" is the placeholder written once when a
    ''' value is missing.
    ''' </summary>
    Private mstrLastValue As String = ""
    ''' <summary>
    ''' True for every field except "Description", which is parsed but reported as not subscribed.
    ''' </summary>
    Private mbSubscribed As Boolean

    ''' <summary>
    ''' Initialize a new instance of the <see cref="TopicPosition" /> class.
    ''' </summary>
    Protected Sub New(topicid As Integer)
        MyBase.New(topicid)
    End Sub

    ''' <summary>
    ''' Perform initialization of the <see cref="TopicPosition" /> class.
    ''' </summary>
    Protected Friend Overrides Function Init(strings As Array) As Boolean
        ' Only a "Position" topic with all five identity parts present returns True.
        Dim bResult As Boolean = False
        If SetStrings(strings) Then
            Dim strType As String = strings.GetValue(0).ToString
            If strType = "Position" Then
                Dim strAccountNumber As String = ""
                Dim strExchangeID As String = ""
                Dim strContractID As String = ""
                Dim strMarketID As String = ""
                Dim strField As String = ""
                Dim strPriceVolume As String = ""
                Dim bValidTopic As Boolean = True
                ' Fewer than six elements is invalid; with more than seven, elements 1 to 5 are
                ' still read but the PriceVolume element is ignored because only an exact length
                ' of 7 reads it.
                If strings.Length >= 6 Then
                    strAccountNumber = strings.GetValue(1).ToString
                    strExchangeID = strings.GetValue(2).ToString
                    strContractID = strings.GetValue(3).ToString
                    strMarketID = strings.GetValue(4).ToString
                    strField = strings.GetValue(5).ToString
                    If strings.Length = 7 Then
                        strPriceVolume = strings.GetValue(6).ToString
                    End If
                    ' Set before validation, so it reflects the field name even when the topic is
                    ' later rejected.
                    mbSubscribed = True
                    If strField = "Description" Then
                        mbSubscribed = False
                    End If
                    ' Blank or whitespace-only parts make the topic invalid, e.g.
                    ' {"Position","A1"," ","C1","M1","Net"} fails on the exchange.
                    If String.IsNullOrWhiteSpace(strAccountNumber) OrElse
                        String.IsNullOrWhiteSpace(strExchangeID) OrElse
                        String.IsNullOrWhiteSpace(strContractID) OrElse
                        String.IsNullOrWhiteSpace(strMarketID) OrElse
                        String.IsNullOrWhiteSpace(strField) Then
                        bValidTopic = False
                    End If
                Else
                    bValidTopic = False
                End If
                ' PriceVolume is left out, so {"Position","A1","EX","C1","M1","Net","X"} and the
                ' same topic without "X" both give "Position.A1.EX.C1.M1.Net".
                mstrUniqueID = strType & "." & strAccountNumber & "." & strExchangeID & "." & strContractID & "." & strMarketID & "." & strField
                ' Fields are copied only for a valid topic, so a False result leaves the
                ' instance's identity fields at their defaults.
                If bValidTopic Then
                    msAccountNumber = strAccountNumber
                    msExchangeID = strExchangeID
                    msContractID = strContractID
                    msMarketID = strMarketID
                    mstrField = strField
                    mstrPriceVolume = strPriceVolume
                    bResult = True
                End If
            End If
        End If
        Return bResult
    End Function

    Public ReadOnly Property AccountNumber As String
        Get
            Return msAccountNumber
        End Get
    End Property

    Public ReadOnly Property ExchangeID As String
        Get
            Return msExchangeID
        End Get
    End Property

    Public ReadOnly Property ContractID As String
        Get
            Return msContractID
        End Get
    End Property

    Public ReadOnly Property MarketID As String
        Get
            Return msMarketID
        End Get
    End Property

    Public Overrides ReadOnly Property UniqueID As String
        Get
            Return mstrUniqueID
        End Get
    End Property

    Public ReadOnly Property PriceVolume As String
        Get
            Return mstrPriceVolume
        End Get
    End Property

    ''' <summary>
    ''' The constructor is protected, so this is how callers obtain an instance; topic is set to
    ''' Nothing whenever Init returns False.
    ''' </summary>
    Public Shared Function TryCreateTopic(TopicID As Integer, strings As Array, ByRef topic As TopicPosition) As Boolean
        Dim newTopic As TopicPosition = Nothing
        newTopic = New TopicPosition(TopicID)

        If newTopic.Init(strings) Then
            topic = newTopic
            Return True
        End If
        topic = Nothing
        Return False
    End Function

    ''' <summary>
    ''' Price overload: the Market and PriceVolume are passed to RTD.TryGetPrice so the price can be
    ''' converted before sending.
    ''' </summary>
    Private Function TryCreateUpdateData(topicid As Integer, Market As Market, value As Price?, ByRef updatedata As UpdateData) As Boolean
        updatedata = Nothing
        Dim bOK As Boolean = False
        If value.HasValue Then
            If Not mdecLastValue.HasValue OrElse Not mdecLastValue.Equals(value) Then
                ' Recorded before conversion, so if RTD.TryGetPrice fails no update is sent and
                ' the same price will not be tried again until it changes.
                mdecLastValue = value

                Dim outvalue As Object = Nothing
                If RTD.TryGetPrice(value, Market, PriceVolume, outvalue) Then
                    updatedata = New UpdateData(topicid, outvalue)
                    bOK = True
                End If

            End If
        Else
            ' A missing price sends "--" only while nothing has been sent as a string;
            ' mstrLastValue is not reset when numbers arrive, so the placeholder goes out at most
            ' once.
            If mstrLastValue = "" Then
                mstrLastValue = "--"
                updatedata = New UpdateData(topicid, mstrLastValue)
                bOK = True
            End If
        End If
        Return bOK
    End Function

    ''' <summary>
    ''' Integer overload compares as Decimal, e.g. last 5D and new 5 are equal, so no update; a
    ''' change to 6 sends 6 and records 6D.
    ''' </summary>
    Private Function TryCreateUpdateData(topicid As Integer, value As Integer, ByRef updatedata As UpdateData) As Boolean
        updatedata = Nothing
        Dim bOK As Boolean = False
        If Not mdecLastValue.HasValue OrElse Not mdecLastValue.Value.Equals(CDec(value)) Then
            mdecLastValue = value

            updatedata = New UpdateData(topicid, value)
            bOK = True
        End If
        Return bOK
    End Function

    ''' <summary>
    ''' Decimal overload: a new value is sent only when it differs from mdecLastValue; Nothing falls
    ''' back to the one-time "--".
    ''' </summary>
    Private Function TryCreateUpdateData(topicid As Integer, value As Decimal?, ByRef updatedata As UpdateData) As Boolean
        updatedata = Nothing
        Dim bOK As Boolean = False
        If value.HasValue Then
            If Not mdecLastValue.HasValue OrElse Not mdecLastValue.Value.Equals(value.Value) Then
                mdecLastValue = value

                updatedata = New UpdateData(topicid, value.Value)
                bOK = True
            End If
        Else
            If mstrLastValue = "" Then
                mstrLastValue = "--"
                updatedata = New UpdateData(topicid, mstrLastValue)
                bOK = True
            End If
        End If
        Return bOK
    End Function

    ''' <summary>
    ''' DateTime overload stores Ticks in the decimal slot, so two times are equal only when their
    ''' tick counts match, and the DateTime itself is what is sent.
    ''' </summary>
    Private Function TryCreateUpdateData(topicid As Integer, value As DateTime?, ByRef updatedata As UpdateData) As Boolean
        updatedata = Nothing
        Dim bOK As Boolean = False
        If value.HasValue Then
            If Not mdecLastValue.HasValue OrElse Not mdecLastValue.Value.Equals(value.Value.Ticks) Then
                mdecLastValue = value.Value.Ticks

                updatedata = New UpdateData(topicid, value.Value)
                bOK = True
            End If
        Else
            If mstrLastValue = "" Then
                mstrLastValue = "--"
                updatedata = New UpdateData(topicid, mstrLastValue)
                bOK = True
            End If
        End If
        Return bOK
    End Function

    ''' <summary>
    ''' String overload: the value is trimmed first and Trim turns Nothing into "", so " ABC " sends
    ''' "ABC" and a repeat sends nothing.
    ''' </summary>
    Private Function TryCreateUpdateData(topicid As Integer, value As String, ByRef updatedata As UpdateData) As Boolean
        updatedata = Nothing
        Dim bOK As Boolean = False
        Dim strNewvalue As String = Trim(value)
        ' A first empty value equals the initial "" and falls to the Else branch, sending "--"; an
        ' empty value after "ABC" differs, so "" is sent and stored, and the next empty one sends
        ' "--".
        If Not mstrLastValue.Equals(strNewvalue) Then
            mstrLastValue = strNewvalue

            updatedata = New UpdateData(topicid, strNewvalue)
            bOK = True
        Else
            If mstrLastValue = "" Then
                mstrLastValue = "--"
                updatedata = New UpdateData(topicid, mstrLastValue)
                bOK = True
            End If
        End If
        Return bOK
    End Function

    ''' <summary>
    ''' Returns False without touching updatedata when position is Nothing, its details are not yet
    ''' processed, or the field name matches no case.
    ''' </summary>
    Public Function TryGetTopicUpdate(position As Position, ByRef updatedata As UpdateData) As Boolean
        Dim bResult As Boolean = False

        If position IsNot Nothing AndAlso position.ProcessedDetails Then

            ' Each case calls the overload that matches the property's type; price fields also
            ' pass position.Market for conversion.
            Select Case Field
                Case "ExchangeID"
                    bResult = TryCreateUpdateData(TopicID, position.Market.ExchangeID, updatedata)
                Case "ContractID"
                    bResult = TryCreateUpdateData(TopicID, position.Market.ContractID, updatedata)
                Case "MarketID"
                    bResult = TryCreateUpdateData(TopicID, position.Market.MarketID, updatedata)
                Case "MarketDescription"
                    bResult = TryCreateUpdateData(TopicID, position.Market.MarketDescription, updatedata)
                Case "AverageOpenPrice"
                    bResult = TryCreateUpdateData(TopicID, position.Market, position.AverageOpenPrice, updatedata)
                Case "Buys"
                    bResult = TryCreateUpdateData(TopicID, position.Buys, updatedata)
                Case "Sells"
                    bResult = TryCreateUpdateData(TopicID, position.Sells, updatedata)
                Case "DayBuys"
                    bResult = TryCreateUpdateData(TopicID, position.DayBuys, updatedata)
                Case "DaySells"
                    bResult = TryCreateUpdateData(TopicID, position.DaySells, updatedata)
                Case "WorkingBuys"
                    bResult = TryCreateUpdateData(TopicID, position.WorkingBuys, updatedata)
                Case "WorkingSells"
                    bResult = TryCreateUpdateData(TopicID, position.WorkingSells, updatedata)
                Case "UPL"
                    bResult = TryCreateUpdateData(TopicID, position.UPL, updatedata)
                Case "RPL"
                    bResult = TryCreateUpdateData(TopicID, position.RPL, updatedata)
                Case "UPLTrade"
                    bResult = TryCreateUpdateData(TopicID, position.UPLTrade, updatedata)
                Case "OvernightUPL"
                    bResult = TryCreateUpdateData(TopicID, position.OvernightUPL, updatedata)
                Case "TotalBuyFillPrice"
                    bResult = TryCreateUpdateData(TopicID, position.Market, position.TotalBuyFillPrice, updatedata)
                Case "TotalSellFillPrice"
                    bResult = TryCreateUpdateData(TopicID, position.Market, position.TotalSellFillPrice, updatedata)
                Case "DayTotalBuyFillPrice"
                    bResult = TryCreateUpdateData(TopicID, position.Market, position.DayTotalBuyFillPrice, updatedata)
                Case "DayTotalSellFillPrice"
                    bResult = TryCreateUpdateData(TopicID, position.Market, position.DayTotalSellFillPrice, updatedata)
                Case "TotalOpenPrice"
                    bResult = TryCreateUpdateData(TopicID, position.Market, position.TotalOpenPrice, updatedata)
                Case "TotalOpenVolume"
                    bResult = TryCreateUpdateData(TopicID, position.TotalOpenVolume, updatedata)
                Case "TotalOvernightPrice"
                    bResult = TryCreateUpdateData(TopicID, position.Market, position.TotalOvernightPrice, updatedata)
                Case "OvernightPosition"
                    bResult = TryCreateUpdateData(TopicID, position.OvernightPosition, updatedata)
                Case "Margin"
                    bResult = TryCreateUpdateData(TopicID, position.Margin, updatedata)
                Case "PrevMargin"
                    bResult = TryCreateUpdateData(TopicID, position.PrevMargin, updatedata)
                Case "MP"
                    bResult = TryCreateUpdateData(TopicID, position.MP, updatedata)
                Case "Premium"
                    bResult = TryCreateUpdateData(TopicID, position.Premium, updatedata)
                Case "Net"
                    bResult = TryCreateUpdateData(TopicID, position.Net, updatedata)
                Case "DayNet"
                    bResult = TryCreateUpdateData(TopicID, position.DayNet, updatedata)
                Case "PrevNet"
                    bResult = TryCreateUpdateData(TopicID, position.PrevNet, updatedata)
                Case "Worst"
                    bResult = TryCreateUpdateData(TopicID, position.Worst, updatedata)
                Case "PL"
                    bResult = TryCreateUpdateData(TopicID, position.PL, updatedata)
                Case "PLTrade"
                    bResult = TryCreateUpdateData(TopicID, position.PLTrade, updatedata)
                Case "DayPL"
                    bResult = TryCreateUpdateData(TopicID, position.DayPL, updatedata)
                Case "DayPLTrade"
                    bResult = TryCreateUpdateData(TopicID, position.DayPLTrade, updatedata)
                Case "UPLUSD"
                    bResult = TryCreateUpdateData(TopicID, position.UPLUSD, updatedata)
                Case "UPLTUSD"
                    bResult = TryCreateUpdateData(TopicID, position.UPLTUSD, updatedata)
                Case "DayRPL"
                    bResult = TryCreateUpdateData(TopicID, position.DayRPL, updatedata)
                Case "DayRPLUSD"
                    bResult = TryCreateUpdateData(TopicID, position.DayRPLUSD, updatedata)
                Case "DayUPL"
                    bResult = TryCreateUpdateData(TopicID, position.DayUPL, updatedata)
                Case "DayUPLUSD"
                    bResult = TryCreateUpdateData(TopicID, position.DayUPLUSD, updatedata)
                Case "DayUPLTrade"
                    bResult = TryCreateUpdateData(TopicID, position.DayUPLTrade, updatedata)
                Case "DayUPLTUSD"
                    bResult = TryCreateUpdateData(TopicID, position.DayUPLTUSD, updatedata)
                Case "UPLPrevDayHeldSettleSettle"
                    ' GetValueOrDefault turns a missing value into the type's default, so these
                    ' fields send that default rather than the "--" placeholder.
                    bResult = TryCreateUpdateData(TopicID, position.UPLPrevDayHeldSettleSettle.GetValueOrDefault, updatedata)
                Case "UPLCurDayHeldSettle"
                    bResult = TryCreateUpdateData(TopicID, position.UPLCurDayHeldSettle.GetValueOrDefault, updatedata)
                Case "UPLTotalSettle"
                    bResult = TryCreateUpdateData(TopicID, position.UPLTotalSettle.GetValueOrDefault, updatedata)
                Case "UPLPrevDayMidPrice"
                    bResult = TryCreateUpdateData(TopicID, position.UPLPrevDayMidPrice.GetValueOrDefault, updatedata)
                Case "UPLCurDayMidPrice"
                    bResult = TryCreateUpdateData(TopicID, position.UPLCurDayMidPrice.GetValueOrDefault, updatedata)
                Case "UPLTotalMidPrice"
                    bResult = TryCreateUpdateData(TopicID, position.UPLTotalMidPrice.GetValueOrDefault, updatedata)
                Case "UPLPrevDayTheo"
                    bResult = TryCreateUpdateData(TopicID, position.UPLPrevDayTheo.GetValueOrDefault, updatedata)
                Case "UPLCurDayTheo"
                    bResult = TryCreateUpdateData(TopicID, position.UPLCurDayTheo.GetValueOrDefault, updatedata)
                Case "UPLTotalTheo"
                    bResult = TryCreateUpdateData(TopicID, position.UPLTotalTheo.GetValueOrDefault, updatedata)
                Case "FeesAndCommissions"
                    bResult = TryCreateUpdateData(TopicID, position.FeesAndCommissions, updatedata)
                Case "TradeDate"
                    ' TradeDate goes through whichever overload matches its type; for DateTime?
                    ' that is the tick-compared version.
                    bResult = TryCreateUpdateData(TopicID, position.TradeDate, updatedata)
                Case "AverageLongPrice"
                    bResult = TryCreateUpdateData(TopicID, position.Market, position.AverageLongPrice, updatedata)
                Case "AverageShortPrice"
                    bResult = TryCreateUpdateData(TopicID, position.Market, position.AverageShortPrice, updatedata)
                Case "DayAverageLongPrice"
                    bResult = TryCreateUpdateData(TopicID, position.Market, position.DayAverageLongPrice, updatedata)
                Case "DayAverageShortPrice"
                    bResult = TryCreateUpdateData(TopicID, position.Market, position.DayAverageShortPrice, updatedata)
                Case "Currency"
                    ' Currency, like the other Market text fields, goes through the string
                    ' overload, so it is trimmed and compared as text.
                    bResult = TryCreateUpdateData(TopicID, position.Market.Currency, updatedata)
            End Select

        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Read after Init; False only for a topic whose field is "Description".
    ''' </summary>
    Public ReadOnly Property Subscribe As Boolean
        Get
            Return mbSubscribed
        End Get
    End Property
End Class

''' <summary>
''' Topic with a single name and no position parts, whose name is also its unique ID.
''' </summary>
Friend Class TopicGeneral
    Inherits Topic

    Protected Sub New(topicid As Integer)
        MyBase.New(topicid)
    End Sub

    ''' <summary>
    ''' Accepts only "ToT4", "T4ToServer" or "Notifications" as the first element, and any further
    ''' elements are ignored; the category is cleared and the name becomes the field.
    ''' </summary>
    Protected Friend Overrides Function Init(strings As Array) As Boolean
        Dim bResult As Boolean = False
        If SetStrings(strings) Then
            Dim strTopic As String = strings.GetValue(0).ToString
            If (strTopic = "ToT4") OrElse
                    (strTopic = "T4ToServer") OrElse
                    (strTopic = "Notifications") Then
                mstrCatagory = ""
                mstrField = strTopic
                bResult = True
            End If
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Same construct-then-Init pattern as TopicPosition.TryCreateTopic, but it returns the base
    ''' Topic type and sets topic to Nothing when Init returns False.
    ''' </summary>
    Public Shared Function TryCreateTopic(TopicID As Integer, strings As Array, ByRef topic As Topic) As Boolean
        Dim newTopic As Topic = Nothing
        newTopic = New TopicGeneral(TopicID)

        If newTopic.Init(strings) Then
            topic = newTopic
            Return True
        End If
        topic = Nothing
        Return False
    End Function

    ''' <summary>
    ''' Because the ID is just the topic name, every accepted instance with the same name reports
    ''' the same UniqueID.
    ''' </summary>
    Public Overrides ReadOnly Property UniqueID As String
        Get
            Return mstrField
        End Get
    End Property
End Class
