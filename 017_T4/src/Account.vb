' Keeps the latest figures for one trading account received from an RTD server and pushes changed
' values to the spreadsheet topics that watch it. Each incoming message goes to one Process
' method, which copies the message fields into private fields and then asks every registered
' TopicAccount for an update through TryGetTopicUpdate. All changes from one message are batched
' into a single TopicUpdate event. Position messages and position topics are routed to per-market
' Position objects, created on demand, whose own TopicUpdate events are re-raised from here.
' Adding a topic while connected sends one details request and recomputes the server subscription;
' ConnectionVerified repeats both, and Disconnected re-arms the request.
Imports System.Collections.Concurrent
Imports T4.DBConnection
Imports T4.Messages
Imports T4Definitions

Friend Class Account

    ''' <summary>
    ''' Carries a dictionary of updates keyed by topic ID. It is raised with Me as sender for
    ''' account topics, and re-raised unchanged, with the Position as sender, for position topics.
    ''' </summary>
    Public Event TopicUpdate(ByVal sender As Object, ByVal e As TopicUpdateEventArgs)

    ''' <summary>
    ''' Declared WithEvents so the ConnectionVerified and Disconnected handlers at the end of the
    ''' class are wired. The same server is handed to every Position created here.
    ''' </summary>
    Private WithEvents moRTDServer As RTD

    ''' <summary>
    ''' Keyed by TopicID, so adding a topic whose ID is already present replaces the earlier entry.
    ''' TopicCount reports only these account-level topics.
    ''' </summary>
    Private moTopicList As New Dictionary(Of Integer, TopicAccount)
    ''' <summary>
    ''' Set when a details request is sent so RequestAccountDetails sends at most one per
    ''' connection. The Disconnected handler clears it so the next connection asks again.
    ''' </summary>
    Private mblnDetailsRequested As Boolean = False
    ''' <summary>
    ''' Keyed by MarketID. TryAdd is used so that when two callers build a Position for the same
    ''' market, only the instance that is stored gets the TopicUpdate handler.
    ''' </summary>
    Private moPositionList As New ConcurrentDictionary(Of String, Position)
    Private mblnIsNotEmpty As Boolean = False

    ''' <summary>
    ''' ProcessAccountDetails sets these to complete and empty text. ProcessAccountDetailsResponse
    ''' sets them to not complete and the response's text.
    ''' </summary>
    Private msLastDetailsRequestResponse As String
    Private mbLastDetailsRequestComplete As Boolean

    Private msAccountID As String = ""
    Private msName As String = ""
    Private msNumber As String = ""
    Private mdBalance As Double
    Private mdMargin As Double
	''' <summary>
	''' Nothing here means the last account update carried no value. The margin properties hand
	''' these out as Double? without turning Nothing into zero.
	''' </summary>
	Private mdWorkingMargin As Decimal?
	Private mdFilledMargin As Decimal?
	Private mdWorkingDelta As Decimal?
	Private mdFilledDelta As Decimal?
    Private mdPL As Double
    Private mdOvernightUPL As Double
    Private mdRPL As Double
    Private mdUPL As Double
    Private meStatus As AccountStatus
    Private mdCash As Double
    Private mdNetEquity As Double
    Private mdMinBalance As Double
    Private mdLossLimitPercent As Double
    Private mdLossLimit As Double
    Private msFirm As String = ""
	Private miWarningMargin As Integer
    Private miWarningPL As Integer
    Private miWarningLL As Integer
    Private msWarningSummary As String = ""
    Private miWarningWorst As Integer

    Private miWarningThresholdMargin As Integer
    Private miWarningThresholdPL As Integer
    Private miWarningThresholdLL As Integer
    Private miWarningThresholdWorst As Integer

    Private miTotalWorkingOrders As Integer
    Private miTotalWorkingQuantity As Integer
    Private miTotalDayBuys As Integer
    Private miTotalDaySells As Integer
    Private meMode As AccountMode
    Private miMaxPosition As Integer
    Private mdPremium As Double
    Private mdSettlementPL As Double
    Private msPLPercent As String
    Private mdFeesAndCommissions As Double
    Private mdNetSettlementPL As Double
    Private mdNetPL As Double
    Private mdDayPL As Double
    Private mdNetLiq As Decimal
	Private mdImportedNetLiq As Decimal
	Private mdtImportedNetLiqDate As Date
	Private mdPrevImportedNetLiq As Decimal
	Private mdtPrevImportedNetLiqDate As Date

	Private mdNetEquitySettle As Decimal?
	Private mdNetEquityMidPoint As Decimal?
	Private mdNetEquityTheo As Decimal?

	Private mdUPLPrevDayHeldSettleSettle As Decimal?
	Private mdUPLCurDayHeldSettle As Decimal?
	Private mdUPLTotalSettle As Decimal?

	Private mdUPLPrevDayMidPrice As Decimal?
	Private mdUPLCurDayMidPrice As Decimal?
	Private mdUPLTotalMidPrice As Decimal?

	Private mdUPLPrevDayTheo As Decimal?
	Private mdUPLCurDayTheo As Decimal?
	Private mdUPLTotalTheo As Decimal?

    'Account notifications
    Private msLastNotification As String
    Private mbLastImportant As Boolean
    ''' <summary>
    ''' Becomes True on the first details message and is never reset in this class. TryAddTopic
    ''' reads it to choose between the placeholder text and a real value.
    ''' </summary>
    Private mblnProcessedDetails As Boolean = False	'Initialised to False and NOT processed

    ''' <summary>
    ''' Last subscribe state sent to the server. UpdateSubscription compares against it so an
    ''' unchanged state is not resent unless forced.
    ''' </summary>
    Private mbSubscribe As Boolean

    Public ReadOnly Property ProcessedDetails() As Boolean
        Get
            Return mblnProcessedDetails
        End Get
    End Property

    Public ReadOnly Property AccountID() As String
        Get
            Return msAccountID
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return msName
        End Get
    End Property

	Public ReadOnly Property AccountNumber() As String
		Get
			Return msNumber
		End Get
	End Property

	Public ReadOnly Property Firm() As String
        Get
            Return msFirm
        End Get
    End Property


    Public ReadOnly Property LossLimit() As Double
        Get
            Return mdLossLimit
        End Get
    End Property
    Public ReadOnly Property LossLimitPC() As Double
        Get
            Return mdLossLimitPercent
        End Get
    End Property

    Public ReadOnly Property Margin() As Double
        Get
            Return mdMargin
        End Get
    End Property

	Public ReadOnly Property WorkingMargin() As Double?
		Get
			Dim retval As Double? = Nothing
			' GetValueOrDefault is only reached when a value exists, so Nothing stays Nothing
			' instead of becoming 0.
			If mdWorkingMargin.HasValue Then retval = CType(mdWorkingMargin.GetValueOrDefault(), Double)
			Return retval
		End Get
	End Property

	Public ReadOnly Property FilledMargin() As Double?
		Get
			Dim retval As Double? = Nothing
			If mdFilledMargin.HasValue Then retval = CType(mdFilledMargin.GetValueOrDefault(), Double)
			Return retval
		End Get
	End Property

	Public ReadOnly Property WorkingDelta() As Decimal?
		Get
			Return mdWorkingDelta
		End Get
	End Property

	Public ReadOnly Property FilledDelta() As Decimal?
		Get
			Return mdFilledDelta
		End Get
	End Property

	''' <summary>
	''' Adds the filled and working deltas when both are known, or returns whichever one is known.
	''' For example, filled 5 and working -2 give 3; filled 5 and working Nothing give 5; with
	''' neither known the result is Nothing.
	''' </summary>
	Public ReadOnly Property Delta() As Decimal?
		Get
			Dim retval As Decimal? = Nothing
			If FilledDelta IsNot Nothing AndAlso WorkingDelta IsNot Nothing Then
				retval = FilledDelta + WorkingDelta
			ElseIf FilledDelta IsNot Nothing Then
				retval = FilledDelta
			ElseIf WorkingDelta IsNot Nothing Then
				retval = WorkingDelta
			End If
			Return retval
		End Get
	End Property

    Public ReadOnly Property MaxPosition() As Integer
        Get
            Return miMaxPosition
        End Get
    End Property

    Public ReadOnly Property MinBalance() As Double
        Get
            Return mdMinBalance
        End Get
    End Property

    Public ReadOnly Property Balance() As Double
        Get
            Return mdBalance
        End Get
    End Property

    Public ReadOnly Property Cash() As Double
        Get
            Return mdCash
        End Get
    End Property

    Public ReadOnly Property NetEquity() As Double
        Get
            Return mdNetEquity
        End Get
    End Property

    Public ReadOnly Property FeesAndCommissions() As Double
        Get
            Return mdFeesAndCommissions
        End Get
    End Property

    Public ReadOnly Property Premium() As Double
        Get
            Return mdPremium
        End Get
    End Property

    Public ReadOnly Property OvernightUPL() As Double
        Get
            Return mdOvernightUPL
        End Get
    End Property

    Public ReadOnly Property RPL() As Double
        Get
            Return mdRPL
        End Get
    End Property

    Public ReadOnly Property PL() As Double
        Get
            Return mdPL
        End Get
    End Property

    Public ReadOnly Property UPL() As Double
        Get
            Return mdUPL
        End Get
    End Property

    Public ReadOnly Property Status() As AccountStatus
        Get
            Return meStatus
        End Get
    End Property

    ''' <summary>
    ''' Returns the same field as WarningThresholdLL.
    ''' </summary>
    Public ReadOnly Property WarningThresholdLossLimit() As Integer
        Get
            Return miWarningThresholdLL
        End Get
    End Property

    Public ReadOnly Property WarningThresholdMargin() As Integer
        Get
            Return miWarningThresholdMargin
        End Get
    End Property

    Public ReadOnly Property WarningThresholdPL() As Integer
        Get
            Return miWarningThresholdPL
        End Get
    End Property

	Public ReadOnly Property ImportedNetLiq() As Decimal
		Get
			Return mdImportedNetLiq
		End Get
	End Property
	Public ReadOnly Property ImportedNetLiqDate() As Date
		Get
			Return mdtImportedNetLiqDate
		End Get
	End Property
	Public ReadOnly Property PrevImportedNetLiq() As Decimal
		Get
			Return mdPrevImportedNetLiq
		End Get
	End Property
	Public ReadOnly Property PrevImportedNetLiqDate() As Date
		Get
			Return mdtPrevImportedNetLiqDate
		End Get
	End Property

	Public ReadOnly Property WarningMargin() As Integer
        Get
            Return miWarningMargin
        End Get
    End Property

    Public ReadOnly Property WarningPL() As Integer
        Get
            Return miWarningPL
        End Get
    End Property

    Public ReadOnly Property WarningLL() As Integer
        Get
            Return miWarningLL
        End Get
    End Property

    Public ReadOnly Property WarningSummary() As String
        Get
            Return msWarningSummary
        End Get
    End Property

    Public ReadOnly Property WarningWorst() As Integer
        Get
            Return miWarningWorst
        End Get
    End Property

    Public ReadOnly Property WarningThresholdLL() As Integer
        Get
            Return miWarningThresholdLL
        End Get
    End Property

    Public ReadOnly Property WarningThresholdWorst() As Integer
        Get
            Return miWarningThresholdWorst
        End Get
    End Property

    Public ReadOnly Property TotalWorkingOrders() As Integer
        Get
            Return miTotalWorkingOrders
        End Get
    End Property

    Public ReadOnly Property TotalWorkingQuantity() As Integer
        Get
            Return miTotalWorkingQuantity
        End Get
    End Property

    Public ReadOnly Property TotalDayBuys() As Integer
        Get
            Return miTotalDayBuys
        End Get
    End Property

    Public ReadOnly Property TotalDaySells() As Integer
        Get
            Return miTotalDaySells
        End Get
    End Property

    Public ReadOnly Property Mode() As AccountMode
        Get
            Return meMode
        End Get
    End Property

    Public ReadOnly Property SettlementPL() As Double
        Get
            Return mdSettlementPL
        End Get
    End Property

    Public ReadOnly Property PLPercent() As String
        Get
            Return msPLPercent
        End Get
    End Property

    Public ReadOnly Property NetSettlementPL() As Double
        Get
            Return mdNetSettlementPL
        End Get
    End Property

    Public ReadOnly Property NetPL() As Double
        Get
            Return mdNetPL
        End Get
    End Property

    Public ReadOnly Property DayPL() As Double
        Get
            Return mdDayPL
        End Get
    End Property

    Public ReadOnly Property NetLiq() As Decimal
        Get
            Return mdNetLiq
        End Get
    End Property

	Public ReadOnly Property NetEquitySettle() As Decimal?
		Get
			Return mdNetEquitySettle
		End Get
	End Property

	Public ReadOnly Property NetEquityMidPoint() As Decimal?
		Get
			Return mdNetEquityMidPoint
		End Get
	End Property

	Public ReadOnly Property NetEquityTheo() As Decimal?
		Get
			Return mdNetEquityTheo
		End Get
	End Property

	Public ReadOnly Property UPLPrevDayHeldSettleSettle() As Decimal?
		Get
			Return mdUPLPrevDayHeldSettleSettle
		End Get
	End Property

	Public ReadOnly Property UPLCurDayHeldSettle() As Decimal?
		Get
			Return mdUPLCurDayHeldSettle
		End Get
	End Property

	Public ReadOnly Property UPLTotalSettle() As Decimal?
		Get
			Return mdUPLTotalSettle
		End Get
	End Property

	Public ReadOnly Property UPLPrevDayMidPrice() As Decimal?
		Get
			Return mdUPLPrevDayMidPrice
		End Get
	End Property

	Public ReadOnly Property UPLCurDayMidPrice() As Decimal?
		Get
			Return mdUPLCurDayMidPrice
		End Get
	End Property

	Public ReadOnly Property UPLTotalMidPrice() As Decimal?
		Get
			Return mdUPLTotalMidPrice
		End Get
	End Property

	Public ReadOnly Property UPLPrevDayTheo() As Decimal?
		Get
			Return mdUPLPrevDayTheo
		End Get
	End Property

	Public ReadOnly Property UPLCurDayTheo() As Decimal?
		Get
			Return mdUPLCurDayTheo
		End Get
	End Property

	Public ReadOnly Property UPLTotalTheo() As Decimal?
		Get
			Return mdUPLTotalTheo
		End Get
	End Property

	Public ReadOnly Property LastNotification() As String
        Get
            Return msLastNotification
        End Get
    End Property

    Public ReadOnly Property LastImportant() As Boolean
        Get
            Return mbLastImportant
        End Get
    End Property

    Public ReadOnly Property LastDetailsRequestComplete() As Boolean
	    Get
            Return mbLastDetailsRequestComplete
	    End Get
    End Property

    Public ReadOnly Property LastDetailsRequestResponse() As String
        Get
            Return msLastDetailsRequestResponse
        End Get
    End Property

	''' <summary>
	''' Stores only the server and the account number. The account ID stays empty until a details,
	''' response, update or notify message sets it. Because of this, a details request sent before
	''' then carries an empty ID plus this number. Any exception is traced rather than thrown.
	''' </summary>
	Friend Sub New(ByVal rtdserver As RTD, ByVal accountnumber As String)
        Try
            moRTDServer = rtdserver
            msNumber = accountnumber
        Catch ex As Exception
            Tracing.ErrorTrace("Account::New Error: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Messages of any other type are ignored. A details message marks the last request complete,
    ''' clears its response text, and stores the account's configuration: ID, name, number, warning
    ''' thresholds, mode, firm and maximum position.
    ''' </summary>
    Friend Sub ProcessAccountDetails(poMessage As Messages.Message)

        Dim oMsgDetails As T4.Messages.MsgRTDAccountDetails

        oMsgDetails = TryCast(poMessage, T4.Messages.MsgRTDAccountDetails)
        If oMsgDetails Is Nothing Then Return

        mbLastDetailsRequestComplete = True
        msLastDetailsRequestResponse = ""

        With oMsgDetails
            msAccountID = .AccountID
            msName = .Name
            msNumber = .AccountNumber
            miWarningThresholdMargin = .WarningThresholdMargin
            miWarningThresholdPL = .WarningThresholdPL
            miWarningThresholdLL = .WarningThresholdLossLimit
            miWarningThresholdWorst = .WarningThresholdWorst
            meMode = .Mode
			msFirm = .Firm
			miMaxPosition = .MaxPosition
		End With

        Trace.WriteLine(String.Format("Account::ProcessAccountDetails Name={0}", msName))

		Dim bChange As Boolean = False
		' bChange is True only for the first details message, because the flag set next stays True
		' afterwards.
		bChange = (Not mblnProcessedDetails)	'account details are used in calcs for positions, so positions are dependent on account processed, if so then positions should also be considered as needing processing

		' if not yet processed the account details then ..
		mblnProcessedDetails = True

		'Capture all our changes into a dictionary and then we can send an update if necessary
		Dim updatelist As Dictionary(Of Integer, UpdateData) = New Dictionary(Of Integer, UpdateData)

        ' Each topic that yields an update is added under its own ID, so a topic appears in the
        ' batch at most once.
        For Each oTopic As TopicAccount In moTopicList.Values
            Dim update As UpdateData = Nothing
            If oTopic.TryGetTopicUpdate(Me, update) Then
                'We have an update
                updatelist.Item(update.TopicID) = update
            ElseIf bChange Then
				' On the first details message, topics with no new value still get "--". This
				' replaces the "Awaiting Account Data" text that TryAddTopic gave them.
				updatelist.Item(oTopic.TopicID) = New UpdateData(oTopic.TopicID, "--")
            End If
        Next

        ' The event is raised once per message with every change, and not at all when nothing
        ' changed.
        If updatelist.Count > 0 Then
            RaiseEvent TopicUpdate(Me, New TopicUpdateEventArgs(updatelist))
        End If

    End Sub

    ''' <summary>
    ''' Clears the complete flag even when the message is of another type. When the type matches, it
    ''' records the server's ID, number and reply text. No topic is refreshed here.
    ''' </summary>
    Friend Sub ProcessAccountDetailsResponse(poMessage As Messages.Message)

        Dim oMsgDetailsResponse As T4.Messages.MsgRTDAccountDetailsResponse

        oMsgDetailsResponse = TryCast(poMessage, T4.Messages.MsgRTDAccountDetailsResponse)

        mbLastDetailsRequestComplete = False
        If oMsgDetailsResponse IsNot Nothing Then

            With oMsgDetailsResponse
                msAccountID = .AccountID
                msNumber = .AccountNumber
            End With
            msLastDetailsRequestResponse = oMsgDetailsResponse.Text
        End If

    End Sub

	''' <summary>
	''' Overwrites every account figure from the message, nullable ones included, so nothing is kept
	''' from an earlier update. Topics are then polled. Unlike the first details message, there is
	''' no "--" fallback for topics that give no update.
	''' </summary>
	Friend Sub ProcessAccountUpdate(poMessage As Messages.Message)
		Dim oMsgUpdate As T4.Messages.MsgRTDAccountUpdate = TryCast(poMessage, T4.Messages.MsgRTDAccountUpdate)
		'
		If oMsgUpdate Is Nothing Then Return
		'
		With oMsgUpdate
			'
			msAccountID = .AccountID
            mdBalance = .Balance
			mdMargin = .Margin
			mdWorkingMargin = .WorkingMargin
			mdFilledMargin = .FilledMargin
			mdWorkingDelta = .WorkingDelta
			mdFilledDelta = .FilledDelta
            mdPL = .PL
            mdOvernightUPL = .OvernightUPL
            mdRPL = .RPL
            mdUPL = .UPL
            meStatus = .Status
            mdCash = .Cash
            mdNetEquity = .NetEquity
            mdMinBalance = .MinBalance
            mdLossLimitPercent = .LossLimitPC
            mdLossLimit = .LossLimit
            miWarningMargin = .WarningMargin
            miWarningPL = .WarningPL
            miWarningLL = .WarningLL
            msWarningSummary = .WarningSummary
            miWarningWorst = .WarningWorst
            miTotalWorkingOrders = .TotalWorkingOrders
            miTotalWorkingQuantity = .TotalWorkingQuantity
            miTotalDayBuys = .TotalDayBuys
            miTotalDaySells = .TotalDaySells
            mdPremium = .Premium
            mdSettlementPL = .SettlementPL
            msPLPercent = .PLPercent
            mdFeesAndCommissions = .FeesAndCommissions
            mdNetSettlementPL = .NetSettlementPL
            mdNetPL = .NetPL
            mdDayPL = .DayPL
            mdNetLiq = .NetLiq
            mdImportedNetLiq = .ImportedNetLiq
            mdtImportedNetLiqDate = .ImportedNetLiqDate
            mdPrevImportedNetLiq = .PrevImportedNetLiq
            mdtPrevImportedNetLiqDate = .PrevImportedNetLiqDate

			mdNetEquitySettle = .NetEquitySettle
			mdNetEquityMidPoint = .NetEquityMidPoint
			mdNetEquityTheo = .NetEquityTheo

			mdUPLPrevDayHeldSettleSettle = .UPLPrevDayHeldSettleSettle
			mdUPLCurDayHeldSettle = .UPLCurDayHeldSettle
			mdUPLTotalSettle = .UPLTotalSettle

			mdUPLPrevDayMidPrice = .UPLPrevDayMidPrice
			mdUPLCurDayMidPrice = .UPLCurDayMidPrice
			mdUPLTotalMidPrice = .UPLTotalMidPrice

			mdUPLPrevDayTheo = .UPLPrevDayTheo
			mdUPLCurDayTheo = .UPLCurDayTheo
			mdUPLTotalTheo = .UPLTotalTheo
		    '
        End With
        '
        'Capture all our changes into a dictionary and then we can send an update if necessary
        Dim updatelist As Dictionary(Of Integer, UpdateData) = New Dictionary(Of Integer, UpdateData)
        '
        For Each oTopic As TopicAccount In moTopicList.Values
            Dim oUpdate As UpdateData = Nothing
            If oTopic.TryGetTopicUpdate(Me, oUpdate) Then
                'We have an update
                updatelist.Item(oUpdate.TopicID) = oUpdate
            End If
        Next

        If updatelist.Count > 0 Then
            RaiseEvent TopicUpdate(Me, New TopicUpdateEventArgs(updatelist))
        End If
        '
    End Sub

    ''' <summary>
    ''' Records the notification text, its important flag and the account identity. The topics are
    ''' polled even when the message is of another type, in which case no field has changed
    ''' beforehand.
    ''' </summary>
    Friend Sub ProcessAccountNotify(poMessage As Messages.Message)
        '
        Dim oMsgNotify As T4.Messages.MsgRTDAccountNotify = TryCast(poMessage, T4.Messages.MsgRTDAccountNotify)
        '
        If oMsgNotify IsNot Nothing Then
            msAccountID = oMsgNotify.AccountID
            msNumber = oMsgNotify.AccountNumber
            msLastNotification = oMsgNotify.Text
            mbLastImportant = oMsgNotify.Important
        End If
        '
        'Capture all our changes into a dictionary and then we can send an update if necessary
        Dim updatelist As Dictionary(Of Integer, UpdateData) = New Dictionary(Of Integer, UpdateData)
        '
        For Each oTopic As TopicAccount In moTopicList.Values
            Dim oUpdate As UpdateData = Nothing
            If oTopic.TryGetTopicUpdate(Me, oUpdate) Then
                'We have an update
                updatelist.Item(oUpdate.TopicID) = oUpdate
            End If
        Next
        '
        If updatelist.Count > 0 Then
            RaiseEvent TopicUpdate(Me, New TopicUpdateEventArgs(updatelist))
        End If
        '
    End Sub

    ''' <summary>
    ''' Routes a position message to the Position for its market. The Position is created on demand,
    ''' so an update can arrive before any topic asks for that market.
    ''' </summary>
    Friend Sub ProcessPositionUpdate(poMessage As Messages.Message)
        '
        Dim oMsgUpdate As T4.Messages.MsgRTDPositionUpdate = TryCast(poMessage, T4.Messages.MsgRTDPositionUpdate)
        If oMsgUpdate Is Nothing Then Return
        '
        'We have a position update
        If oMsgUpdate.AccountID = Me.AccountID Then
            Dim oPosition As Position = Nothing
            '
            If Not moPositionList.TryGetValue(oMsgUpdate.MarketID, oPosition) Then
                oPosition = New Position(moRTDServer, Me)
                ' If another caller stored a Position for this market first, TryAdd fails. The
                ' stored instance is then used, and the new one is dropped without a handler.
                If moPositionList.TryAdd(oMsgUpdate.MarketID, oPosition) Then
                    AddHandler oPosition.TopicUpdate, AddressOf OnTopicUpdate
                Else
                    oPosition = moPositionList(oMsgUpdate.MarketID)
                End If
            End If
            '
            oPosition.ProcessPositionUpdate(oMsgUpdate)
            '
        End If
        '
    End Sub

    ''' <summary>
    ''' Passes the sender through unchanged, so listeners see which Position produced the update.
    ''' </summary>
    Private Sub OnTopicUpdate(sender As Object, e As TopicUpdateEventArgs)
        RaiseEvent TopicUpdate(sender, e)
    End Sub

    ''' <summary>
    ''' Returns True for any non-null topic and False, leaving update untouched, for Nothing. On
    ''' True, update holds either the topic's current value or the placeholder text.
    ''' </summary>
    Public Function TryAddTopic(ByVal oTopic As TopicAccount, ByRef update As UpdateData) As Boolean
        Dim retval As Boolean = False
        If oTopic IsNot Nothing Then
            moTopicList(oTopic.TopicID) = oTopic
            ' While disconnected nothing is sent; the ConnectionVerified handler later sends the
            ' request and a forced subscription.
            If moRTDServer.IsConnected Then
                RequestAccountDetails()
                ' Runs after the topic is stored so that the new topic's Subscribe flag is
                ' counted.
                UpdateSubscription()
            End If

            ' Until account details have been processed, the placeholder text is shown and the
            ' topic is not read. This keeps a topic from showing figures read before the account
            ' was known, and its last value unset, so the first details send its value even when
            ' that equals the figure held now.
            If ProcessedDetails AndAlso oTopic.TryGetTopicUpdate(Me, update) Then
            Else
                update = New UpdateData(oTopic.TopicID, String.Format("Awaiting Account Data: Account ({0}) Field ({1})", oTopic.AccountNumber, oTopic.Field))
            End If
            retval = True
        End If
        Return retval
    End Function

    ''' <summary>
    ''' A position topic is accepted only when its account number matches this account's number. The
    ''' result and the update come from Position.TryAddTopic. The Position for the market is created
    ''' here if no update has created it yet.
    ''' </summary>
    Public Function TryAddTopic(ByVal oTopic As TopicPosition, ByRef update As UpdateData) As Boolean
        Dim retval As Boolean = False

        If oTopic IsNot Nothing AndAlso oTopic.AccountNumber = Me.AccountNumber Then
            Dim oPosition As Position = Nothing
            '
            If Not moPositionList.TryGetValue(oTopic.MarketID, oPosition) Then
                oPosition = New Position(moRTDServer, Me)
                If moPositionList.TryAdd(oTopic.MarketID, oPosition) Then
                    AddHandler oPosition.TopicUpdate, AddressOf OnTopicUpdate
                Else
                    oPosition = moPositionList(oTopic.MarketID)
                End If
            End If
            '
            If oPosition IsNot Nothing Then
                If moRTDServer.IsConnected Then
                    RequestAccountDetails()
                    UpdateSubscription()
                End If
                retval = oPosition.TryAddTopic(oTopic, update)
            End If
        End If
        Return retval
    End Function
    ''' <summary>
    ''' Returns True only when a request was actually sent on this call.
    ''' </summary>
    Private Function RequestAccountDetails() As Boolean
        '
        Dim retval As Boolean = False
        '
        If Not mblnDetailsRequested Then
            mblnDetailsRequested = True
            '
            Dim oMessage As T4.Messages.MsgRTDAccountDetailsRequest = New T4.Messages.MsgRTDAccountDetailsRequest(Me.AccountID, Me.AccountNumber)
            moRTDServer.SendMessage(oMessage)
            '
            retval = True
            '
        End If
        '
        Return retval
        '
    End Function

    ''' <summary>
    ''' The account is subscribed when any Position or any account topic wants it. For example,
    ''' removing the last subscribing topic turns the computed value from True to False, so an
    ''' unsubscribe message is sent. Passing force resends the current state even when it is
    ''' unchanged.
    ''' </summary>
    Private Sub UpdateSubscription(Optional ByVal force As Boolean = False)
        ' Are there any top- or sub-level topics that want to subscribe?
        Dim subscribe As Boolean = False

        For Each position As Position In moPositionList.Values
            If position.Subscribe Then
                subscribe = True
                Exit For
            End If
        Next

        If Not subscribe Then
            For Each topic As TopicAccount In moTopicList.Values
                If topic.Subscribe Then
                    subscribe = True
                End If
            Next
        End If

        ' Without force, a message is sent only when the computed state differs from the last one
        ' sent.
        If force OrElse Not mbSubscribe = subscribe Then
            mbSubscribe = subscribe
            moRTDServer.SendMessage(New T4.Messages.MsgRTDAccountSubscribe(Me.AccountID, Me.AccountNumber, mbSubscribe))
        End If

    End Sub

    ''' <summary>
    ''' Account topics are checked first. Only if the ID is not found there is every Position asked,
    ''' and True means some Position removed it. Positions stay in the list after their last topic
    ''' is removed. The subscription is recomputed in every case, but a message goes out only on a
    ''' change.
    ''' </summary>
    Public Function RemoveTopic(ByVal topicid As Integer) As Boolean
        Dim retval As Boolean = False
        Dim oTopic As TopicAccount = Nothing
        If moTopicList.TryGetValue(topicid, oTopic) Then
            moTopicList.Remove(topicid)
            retval = True
        Else
            Dim oPosition As Position = Nothing
            For Each oPosition In moPositionList.Values
                If oPosition.RemoveTopic(topicid) Then
                    retval = True
                End If
            Next
        End If
        UpdateSubscription()
        Return retval
    End Function

    ''' <summary>
    ''' Counts account-level topics only; topics held by Positions are not included.
    ''' </summary>
    Friend ReadOnly Property TopicCount() As Integer
        Get
            Return moTopicList.Count
        End Get
    End Property

    ''' <summary>
    ''' On a verified connection, asks for details if none were requested since the last disconnect.
    ''' It then forces the subscription message, because mbSubscribe still holds the state sent on
    ''' the previous connection.
    ''' </summary>
    Private Sub moRTDServer_ConnectionVerified() Handles moRTDServer.ConnectionVerified
        RequestAccountDetails()

        ' Force subscription
        UpdateSubscription(True)
    End Sub

    ''' <summary>
    ''' Only the request flag is cleared, so the next verified connection sends a fresh details
    ''' request. The account figures and mbSubscribe keep their last values.
    ''' </summary>
    Private Sub moRTDServer_Disconnected(reason As String) Handles moRTDServer.Disconnected
        mblnDetailsRequested = False
    End Sub

End Class
