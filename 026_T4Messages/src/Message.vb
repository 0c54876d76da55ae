' Provides the shared base for binary messages: each one carries a numeric type, a category and a
' format version, and keeps its wire form in a cached byte array guarded by a Prepared flag.
' Received bytes enter through GetMessageFromMessageType, which picks a subclass constructor by
' type number; the base constructor that takes bytes calls the overridable ParseMessageBytes. A
' message built in code is serialized only when Bytes is read, through BuildMessageBytes, and the
' result stays cached until Unprepared clears the flag. The protected shared Write and Read pairs
' give subclasses matching encoders for integers, strings, dictionaries, arrays, dates and
' lookup-coded strings. Each reader must consume exactly what its writer produced, in the same
' order and with the same size arguments. A TagDataCollection and a timer ride along on each
' instance for local bookkeeping and are kept out of data-contract serialization.
Option Strict On
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Xml

''' <summary>
''' Both constructors are Protected, so instances come only from subclasses; the shared factory
''' further down turns a type number and raw bytes into one.
''' </summary>
Public Class Message

#Region "Fields"
  Private menMessageType As MessageType
  Private menMessageCategory As MessageCategory
  ''' <summary>
  ''' Format version the bytes follow; the parsing constructor raises it to the latest version once
  ''' parsing is done, so it can differ from the version that was read.
  ''' </summary>
  Private miMessageVersion As Int16
  ''' <summary>
  ''' True while mbData matches the current field values; when False, the next read of Bytes
  ''' rebuilds mbData through BuildMessageBytes.
  ''' </summary>
  Private mbPrepared As Boolean
  ''' <summary>
  ''' Cached wire bytes: either the array handed to the parsing constructor or to
  ''' SetPreparedMessageBytes, or the last output of BuildMessageBytes. It may be Nothing.
  ''' </summary>
  Private mbData As Byte()
  ''' <summary>
  ''' Created on first use by TagData, so messages that never use tags carry no dictionary.
  ''' </summary>
  Private moTagData As TagDataCollection
  ''' <summary>
  ''' Started at construction and restarted by ResetTagAge; TagAge reads it. Protected Friend, so
  ''' subclasses and code in the same assembly may replace it directly.
  ''' </summary>
  Protected Friend moTagTimestamp As PerformanceTimer
  ''' <summary>
  ''' Byte count behind Length: set from the received array in the parsing constructor and from each
  ''' build in Bytes; zero when a build returns Nothing.
  ''' </summary>
  Private miParsedBytes As Int32
  <IgnoreDataMember>
  Public FixFastTemplate As String

#End Region

#Region " Constants "
  ''' <summary>
  ''' Bias that moves a signed value from -128..127 into 0..255 so it fits one unsigned byte:
  ''' WriteInt stores -5 as 123, and ReadInt subtracts 128 to get -5 back.
  ''' </summary>
  Protected Const mciByteOffset As Int32 = 128
  ''' <summary>
  ''' Bounds that GetIntSize and GetLongSize use to decide when a value fits the one-byte form.
  ''' </summary>
  Protected Const mciByteMaxValue As Int32 = 127
  Protected Const mciByteMinValue As Int32 = -128
#End Region

  ''' <summary>
  ''' Creates the collection on first read, so TagData never returns Nothing; data-contract
  ''' serialization skips it.
  ''' </summary>
  <IgnoreDataMember>
  Public ReadOnly Property TagData() As TagDataCollection
    Get
      If (moTagData Is Nothing) Then
        moTagData = New TagDataCollection
      End If
      Return moTagData
    End Get
  End Property

  ''' <summary>
  ''' Replaces this message's tags with a copy of the other message's entries. Adding or removing a
  ''' tag afterwards affects only one message, though both still point at the same value objects. A
  ''' source with no collection leaves this one with none, and the next TagData read starts an empty
  ''' one.
  ''' </summary>
  Public Sub TagDataCopyFrom(poMessage As Message)
    If (poMessage.moTagData Is Nothing) Then
      moTagData = Nothing
    Else
      moTagData = New TagDataCollection(poMessage.moTagData)
    End If
  End Sub

  ''' <summary>
  ''' Milliseconds since construction or the last ResetTagAge, as reported by the timer's
  ''' StopMilliseconds.
  ''' </summary>
  <IgnoreDataMember>
  Public ReadOnly Property TagAge() As Decimal
    Get
      Return moTagTimestamp.StopMilliseconds
    End Get
  End Property
  ''' <summary>
  ''' Starts a fresh timer, so TagAge counts from now; both constructors also start one, so any new
  ''' instance, clones included, begins at zero.
  ''' </summary>
  Public Sub ResetTagAge()
    moTagTimestamp = New PerformanceTimer(True)
  End Sub

#Region " Constructors: Protected "
  ''' <summary>
  ''' Constructor for a message built in code: fields start from InitMessageData and Prepared is
  ''' False, so the first read of Bytes serializes the message through BuildMessageBytes.
  ''' </summary>
  Protected Sub New(ByVal penType As MessageType, ByVal penCategory As MessageCategory, ByVal piMessageVersion As Int16)
    moTagTimestamp = New PerformanceTimer(True)
    menMessageType = penType
    menMessageCategory = penCategory
    miMessageVersion = piMessageVersion
    ' InitMessageData is overridable and runs here, before the subclass constructor body; in VB
    ' the subclass's own field initializers also run only after this base constructor returns, so
    ' an override cannot rely on them.
    InitMessageData()
    mbPrepared = False
  End Sub
  ''' <summary>
  ''' Constructor for received bytes: piReadMessageVersion is the version found in the data, and
  ''' piLatestMessageVersion is the newest the subclass writes. With pbParse False the bytes are
  ''' kept without being decoded.
  ''' </summary>
  Protected Sub New(ByVal penType As MessageType, ByVal penCategory As MessageCategory, ByVal piReadMessageVersion As Int16, piLatestMessageVersion As Int16, ByVal pbData() As Byte, Optional ByVal pbParse As Boolean = True, Optional pbKeepBinary As Boolean = False)
    moTagTimestamp = New PerformanceTimer(True)

    menMessageType = penType
    menMessageCategory = penCategory
    ' A read version of zero or below is replaced by the latest one; for example a read version of
    ' 0 with a latest of 3 gives 3.
    If (piReadMessageVersion > 0) Then
      miMessageVersion = piReadMessageVersion
    Else
      miMessageVersion = piLatestMessageVersion
    End If

    ' Length reports the received size even when parsing is skipped; with Nothing it stays 0.
    If (pbData IsNot Nothing) Then
      miParsedBytes = pbData.Length
    End If
    mbData = pbData
    ' The received array becomes the cached output, so Bytes returns it unchanged unless the
    ' version upgrade below or a later Unprepared forces a rebuild.
    mbPrepared = True

		If (pbParse) Then
			Try
        'Make sure this length check happens at the start of each message constructor
        If Not (pbData Is Nothing OrElse pbData.Length = 0) Then
          ' Parse time is measured so that slow decodes show up in trace output; ParseMessageBytes
          ' is the subclass override and, like InitMessageData, runs before the subclass
          ' constructor body.
          Dim oTimer As PerformanceTimer = New PerformanceTimer(True)
          Me.ParseMessageBytes(pbData)

          ' Three tiers: over 1000 ms is logged as Error with the current stack trace, over 100 ms
          ' as Warning and over 10 ms as Timing; faster parses log nothing.
          If (oTimer.StopMilliseconds > 1000) Then
            Trace.WriteLine($"Message::New [{Me.MessageType.ToString}] Bytes Parse duration {oTimer.ElapsedMilliseconds:0.0}ms, Length: {pbData.Length}{Environment.NewLine}{Environment.StackTrace}", "Error")
          ElseIf (oTimer.StopMilliseconds > 100) Then
            Trace.WriteLine($"Message::New [{Me.MessageType.ToString}] Bytes Parse duration {oTimer.ElapsedMilliseconds:0.0}ms, Length: {pbData.Length}", "Warning")
          ElseIf (oTimer.StopMilliseconds > 10) Then
            Trace.WriteLine($"Message::New [{Me.MessageType.ToString}] Bytes Parse duration {oTimer.ElapsedMilliseconds:0.0}ms, Length: {pbData.Length}", "Timing")
          End If
        Else
          ' An empty or missing array is not an error: the message gets default fields from
          ' InitMessageData instead of being parsed.
          Me.InitMessageData()
        End If
			Catch oEx As Exception
				' Builds a diagnostic record of the failed parse: the XML of whatever fields were
				' set before the failure, plus the raw bytes as Base64.
				Dim sXML As String = ""
				' ToXML runs subclass code against a half-parsed message and may throw as well;
				' that failure is dropped so the original exception is the one reported.
				Try
					sXML = XMLUtil.FormatXML(Me.ToXML)
				Catch oXEx As Exception
				End Try
				' One trace entry carries the type, the exception, the partial XML and the Base64
				' payload, so the exact input can be recovered from the log.
				Trace.WriteLine($"Message::New {menMessageType.ToString}{Environment.NewLine}Error: {oEx.ToString}{Environment.NewLine}XML:{Environment.NewLine}{sXML}{Environment.NewLine}pbData:{Environment.NewLine}{Convert.ToBase64String(pbData)}", "Error")
				' A bare Throw rethrows the original exception with its stack trace intact, and
				' the caller receives no object.
				Throw
			End Try
		Else
			' With pbParse False the bytes stay only in mbData and the fields take InitMessageData
			' defaults; Bytes still returns the original array while Prepared holds.
			InitMessageData()
		End If

    'Fix message bytes up to latest version
    If (miMessageVersion <> piLatestMessageVersion) Then
      ' Data read in any version other than the latest is relabelled as the latest and marked
      ' unprepared, so the next Bytes read rebuilds it in the latest layout. For example, data
      ' read as version 2 with a latest of 3 becomes version 3, and Bytes then calls
      ' BuildMessageBytes instead of returning the received array.
      miMessageVersion = piLatestMessageVersion
      mbPrepared = False
    End If
  End Sub
#End Region

#Region " CreateClone "
  ''' <summary>
  ''' Reads Bytes, so an unprepared message is serialized first, then passes that array with the
  ''' type, category and version to MsgBinaryClone.
  ''' </summary>
  Public Function CreateBinaryClone() As MsgBinaryClone
    Return New MsgBinaryClone(Me.MessageType, Me.MessageCategory, Me.MessageVersion, Me.Bytes)
  End Function
  ''' <summary>
  ''' Copies by round trip: serializes through Bytes and hands the result to the factory, which
  ''' constructs and parses a new instance. Tag data is not passed to the factory; use
  ''' TagDataCopyFrom to carry it over. The factory returns Nothing for a type it does not
  ''' recognise.
  ''' </summary>
  Public Function CreateClone() As Message
    Return GetMessageFromMessageType(Me.MessageType, MessageVersion, Me.Bytes)
  End Function
  ''' <summary>
  ''' Works like the instance CreateClone, but takes the type, version and byte array from the
  ''' caller; an unknown type gives Nothing.
  ''' </summary>
  Public Shared Function CreateClone(penType As MessageType, penCategory As MessageCategory, piMessageVersion As Int16, pbData() As Byte) As Message
    Return GetMessageFromMessageType(penType, piMessageVersion, pbData)
  End Function
#End Region

#Region " Properties: Public - MessageType, MessageCategory, Prepared, Bytes "
  Public ReadOnly Property MessageType() As MessageType
    Get
      Return menMessageType
    End Get
  End Property

  ''' <summary>
  ''' Category can be set after construction, unlike MessageType, which only the constructor sets.
  ''' </summary>
  Public Property MessageCategory() As MessageCategory
    Get
      Return menMessageCategory
    End Get
    Set(value As MessageCategory)
      menMessageCategory = value
    End Set
  End Property

  ''' <summary>
  ''' Setting the version does not clear Prepared, so cached bytes stay as they were until
  ''' Unprepared is called or new bytes are set.
  ''' </summary>
  Public Property MessageVersion() As Int16
    Get
      Return miMessageVersion
    End Get
    Set(value As Int16)
      miMessageVersion = value
    End Set
  End Property

  ''' <summary>
  ''' Reports whether mbData is current; reading Bytes brings it up to date.
  ''' </summary>
  <IgnoreDataMember>
  Public ReadOnly Property Prepared() As Boolean
    Get
      Return mbPrepared
    End Get
  End Property
  ''' <summary>
  ''' Call this after changing any field that goes into the bytes; otherwise Bytes keeps returning
  ''' the earlier serialization.
  ''' </summary>
  Public Sub Unprepared()
    mbPrepared = False
  End Sub

  ''' <summary>
  ''' Serializes on demand and caches: while Prepared is False, each read calls BuildMessageBytes,
  ''' stores the result and its length, and sets Prepared; later reads return the same array without
  ''' rebuilding.
  ''' </summary>
  <IgnoreDataMember>
  Public ReadOnly Property Bytes() As Byte()
    Get
      If Not (mbPrepared) Then
        Dim oTimer As PerformanceTimer = New PerformanceTimer(True)
        Try
          ' The base BuildMessageBytes returns Nothing, so a subclass without an override yields
          ' Nothing here and a Length of 0.
          mbData = BuildMessageBytes()
          If Not (mbData Is Nothing) Then
            miParsedBytes = mbData.Length
          Else
            miParsedBytes = 0
          End If

          ' Set only after a successful build; if BuildMessageBytes throws, Prepared stays False
          ' and the next read tries again.
          mbPrepared = True
          ' Uses the same 1000, 100 and 10 ms tiers as the parse timing in the constructor, and
          ' reports the built length.
          If (oTimer.StopMilliseconds > 1000) Then
            Trace.WriteLine($"Message::Bytes [{Me.MessageType.ToString}] Duration: {oTimer.ElapsedMilliseconds:0.0}ms, Length: {miParsedBytes}{Environment.NewLine}{Environment.StackTrace}", "Error")
          ElseIf (oTimer.ElapsedMilliseconds > 100) Then
            Trace.WriteLine($"Message::Bytes [{Me.MessageType.ToString}] Duration: {oTimer.ElapsedMilliseconds:0.0}ms, Length: {miParsedBytes}", "Warning")
          ElseIf (oTimer.ElapsedMilliseconds > 10) Then
            Trace.WriteLine($"Message::Bytes [{Me.MessageType.ToString}] Duration: {oTimer.ElapsedMilliseconds:0.0}ms, Length: {miParsedBytes}", "Timing")
          End If
        Catch oEx As Exception
          ' Logs the type and exception before passing the exception up to the caller.
          Trace.WriteLine("Message::Bytes " & menMessageType.ToString & ", Error: " & oEx.ToString, "Error")
          Throw oEx
        End Try
      End If
      ' Returns the cached array itself, so a caller that writes into it changes the message's
      ' stored bytes.
      Return mbData
    End Get
  End Property

  ''' <summary>
  ''' Hook that returns the given bytes untouched in the base class; subclasses may override it to
  ''' return a different array.
  ''' </summary>
  Public Overridable Function GetScrubbedBytes(pbData() As Byte) As Byte()
    Return pbData
  End Function

  ''' <summary>
  ''' Sets default field values. The build constructor calls it, and so does the parsing constructor
  ''' when there is nothing to parse or parsing is turned off.
  ''' </summary>
  Protected Overridable Sub InitMessageData()
  End Sub

  ''' <summary>
  ''' Subclasses serialize their fields here, and the protected Write helpers below exist for this;
  ''' the result becomes the Bytes cache.
  ''' </summary>
  Protected Overridable Function BuildMessageBytes() As Byte()
    Return Nothing
  End Function
  ''' <summary>
  ''' Subclasses decode pbData here with the Read helpers that mirror their BuildMessageBytes
  ''' writes. The constructor calls it only with a non-empty array, and logs and rethrows any
  ''' exception it raises.
  ''' </summary>
  Protected Overridable Sub ParseMessageBytes(pbData() As Byte)
  End Sub

#Region " ProcessTagValue "

  ''' <summary>
  ''' Four typed overloads take a tag number and a value; the base versions all throw, so a subclass
  ''' accepts only the value types it overrides.
  ''' </summary>
  Public Overridable Sub ProcessTagValue(piTag As Integer, psValue As String)
    Throw New Exception("Message::ProcessTagValue string not implemented")
  End Sub
  Public Overridable Sub ProcessTagValue(piTag As Integer, pdValue As DateTime?)
    Throw New Exception("Message::ProcessTagValue datetime not implemented")
  End Sub
  Public Overridable Sub ProcessTagValue(piTag As Integer, pdecValue As Decimal?)
    Throw New Exception("Message::ProcessTagValue decimal not implemented")
  End Sub
  Public Overridable Sub ProcessTagValue(piTag As Integer, plValue As Long?)
    Throw New Exception("Message::ProcessTagValue long not implemented")
  End Sub

#End Region

  ''' <summary>
  ''' Installs bytes as the current serialization without parsing them, so the fields are not
  ''' updated from them; Length is not changed here either.
  ''' </summary>
  Public Overridable Sub SetPreparedMessageBytes(ByVal pbData() As Byte)
    mbData = pbData
    mbPrepared = True
  End Sub

#End Region

  ''' <summary>
  ''' The base XML is a single empty element named after the MessageType text, with no attributes;
  ''' subclasses override it to add their fields. ToXML and the parse-failure log both use it.
  ''' </summary>
  Protected Overridable Function BuildMessageXML() As String
    Dim oDoc As New XmlDocument
    Dim oNode As XmlNode = oDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
    oDoc.AppendChild(oNode)
    Return oNode.OuterXml
  End Function

  ''' <summary>
  ''' NotOverridable: every message prints as its MessageType name, whatever the subclass.
  ''' </summary>
  Public NotOverridable Overrides Function ToString() As String
    Return menMessageType.ToString
  End Function
  ''' <summary>
  ''' Public entry point to the overridable BuildMessageXML.
  ''' </summary>
  Public Function ToXML() As String
    Return BuildMessageXML()
  End Function

  ''' <summary>
  ''' Byte count from the received array or the last build in Bytes; it does not change when fields
  ''' change until Bytes is read again.
  ''' </summary>
  <IgnoreDataMember>
  Public ReadOnly Property Length As Int32
    Get
      Return miParsedBytes
    End Get
  End Property

#Region " GetMessageFromMessageType "
  ''' <summary>
  ''' Enum overload: converts the type to Short and delegates to the numeric factory.
  ''' </summary>
  Public Shared Function GetMessageFromMessageType(ByVal penMsgType As MessageType, ByVal piMsgVer As Int16, ByVal pbData() As Byte) As Message
    Return GetMessageFromMessageType(CShort(penMsgType), piMsgVer, pbData)
  End Function
  ''' <summary>
  ''' Maps a wire type number to the subclass that handles it and constructs that subclass with the
  ''' version and bytes, so any parsing happens inside this call and its exceptions propagate. An
  ''' unknown number is traced as an error and returns Nothing, so callers must check for Nothing
  ''' before use.
  ''' </summary>
  Public Shared Function GetMessageFromMessageType(ByVal piMsgType As Short, ByVal piMsgVer As Int16, ByVal pbData() As Byte) As Message
    Dim oMsg As Message
    ' Each listed number picks exactly one constructor. A new message type needs its number added
    ' here as well as its subclass written.
    Select Case (Convert.ToInt32(piMsgType))
      Case 51 : oMsg = New MsgCompressed(piMsgVer, pbData)
      Case 52 : oMsg = New MsgPartitioned(piMsgVer, pbData)
      ' Several numbers (50, 2015, 110, 111 and 112) all construct MessageArray with the given
      ' version and bytes.
      Case 50 : oMsg = New MessageArray(piMsgVer, pbData)
      Case 2015 : oMsg = New MessageArray(piMsgVer, pbData)
      Case 0 : oMsg = New MsgHeartbeat(piMsgVer, pbData)
      Case 1 : oMsg = New MsgHeartbeatResponse(piMsgVer, pbData)
      Case 2 : oMsg = New MsgDisconnecting(piMsgVer, pbData)
      Case 4 : oMsg = New MsgConnecting(piMsgVer, pbData)
      Case 6 : oMsg = New MsgPrivilagedLoginAnnouncement(piMsgVer, pbData)

      Case 10 : oMsg = New MsgLogin(piMsgVer, pbData)
      Case 11 : oMsg = New Msg2FactorAuthentication(piMsgVer, pbData)
      Case 30 : oMsg = New MsgChangeSSI(piMsgVer, pbData)
      Case 31 : oMsg = New MsgChangeSSIResponse(piMsgVer, pbData)
      Case 32 : oMsg = New MsgSSIChallenge(piMsgVer, pbData)
      Case 40 : oMsg = New MsgIdentityStatusUpdate(piMsgVer, pbData)
      Case 41 : oMsg = New MsgUserClearingExchange(piMsgVer, pbData)
      Case 19 : oMsg = New MsgLoginResponse2(piMsgVer, pbData)
      Case 16 : oMsg = New MsgLicenseCheck(piMsgVer, pbData)
      Case 17 : oMsg = New MsgChangePassword(piMsgVer, pbData)
      Case 18 : oMsg = New MsgChangePasswordResponse(piMsgVer, pbData)
      Case 14 : oMsg = New MsgUserSettings(piMsgVer, pbData)
      Case 12 : oMsg = New MsgUserAccounts(piMsgVer, pbData)
      Case 15 : oMsg = New MsgConnectionSettings(piMsgVer, pbData)
      Case 20 : oMsg = New MsgNotification(piMsgVer, pbData)
      Case 21 : oMsg = New MsgBanIP(piMsgVer, pbData)
      Case 22 : oMsg = New MsgMissingResource(piMsgVer, pbData)
      Case 130 : oMsg = New MsgAccountSnapshot(piMsgVer, pbData)

      'Account Protocol
      Case 101 : oMsg = New MsgAccountDetails(piMsgVer, pbData)
      Case 127 : oMsg = New MsgAccountDetails2(piMsgVer, pbData)
      Case 110 : oMsg = New MessageArray(piMsgVer, pbData)
      Case 109 : oMsg = New MsgAccountInstruction(piMsgVer, pbData)
      Case 102 : oMsg = New MsgAccountSubscribe(piMsgVer, pbData)
      Case 103 : oMsg = New MsgAccountExchangeSubscribe(piMsgVer, pbData)
      Case 122 : oMsg = New MsgAccountComplete(piMsgVer, pbData)
      Case 128 : oMsg = New MsgAccountUpdate2(piMsgVer, pbData)
      Case 141 : oMsg = New MsgAccountUpdate3(piMsgVer, pbData)
      Case 142 : oMsg = New MsgAccountUpdateKafka(piMsgVer, pbData)
			Case 143 : oMsg = New MsgAccountSnapshotRequest(piMsgVer, pbData)

			Case 111 : oMsg = New MessageArray(piMsgVer, pbData)
      Case 129 : oMsg = New MsgAccountPosition2(piMsgVer, pbData)
      Case 112 : oMsg = New MessageArray(piMsgVer, pbData)
      Case 105 : oMsg = New MsgAccountDayChange(piMsgVer, pbData)
      Case 106 : oMsg = New MsgAccountName(piMsgVer, pbData)
      Case 107 : oMsg = New MsgAccountBalance(piMsgVer, pbData)
      Case 135 : oMsg = New MsgAccountBalanceChange(piMsgVer, pbData)
      Case 136 : oMsg = New MsgAccountGroupUpdate(piMsgVer, pbData)
      Case 137 : oMsg = New MsgAccountGroupSnapshot(piMsgVer, pbData)
      Case 108 : oMsg = New MsgAccountNotify(piMsgVer, pbData)
      Case 115 : oMsg = New MsgAccountDelete(piMsgVer, pbData)
      Case 113 : oMsg = New MsgAccountExecutingGroup(piMsgVer, pbData)
      Case 114 : oMsg = New MsgAccountExecutingGroupList(piMsgVer, pbData)

      'Account Load/Unload
      Case 118 : oMsg = New MsgAccountLoadedList(piMsgVer, pbData)
      Case 121 : oMsg = New MsgAccountLoad(piMsgVer, pbData)

      'Account Orders
      Case 123 : oMsg = New MsgAccountOrderUpdate(piMsgVer, pbData)

      'Account Currency
      Case 124 : oMsg = New MsgAccountCurrency(piMsgVer, pbData)

      'Account Import
      Case 132 : oMsg = New MsgAccountImport(piMsgVer, pbData)

      'Account Contract
      Case 125 : oMsg = New MsgAccountContract(piMsgVer, pbData)

      'Account Binary Options
      Case 126 : oMsg = New MsgAccountBOPosition(piMsgVer, pbData)
      Case 133 : oMsg = New MsgAccountBOPositionD(piMsgVer, pbData)
      Case 134 : oMsg = New MsgAccountBOBalanceDetails(piMsgVer, pbData)

      'Firm Data
      Case 150 : oMsg = New MsgFirmDetails(piMsgVer, pbData)
      Case 151 : oMsg = New MsgFirmContract(piMsgVer, pbData)
      Case 152 : oMsg = New MsgFirmUpdate(piMsgVer, pbData)
      Case 156 : oMsg = New MsgFirmSubscribe(piMsgVer, pbData)
      Case 153 : oMsg = New MsgFirmBalance(piMsgVer, pbData)
      Case 154 : oMsg = New MsgFirmClearingExchange(piMsgVer, pbData)
      Case 155 : oMsg = New MsgFirmSnapshot(piMsgVer, pbData)

      'Exchange
      Case 500 : oMsg = New MsgExchangeLoginList(piMsgVer, pbData)
      Case 503 : oMsg = New MsgExchangeContractList(piMsgVer, pbData)
      Case 501 : oMsg = New MsgExchangeQuotePull(piMsgVer, pbData)
      Case 504 : oMsg = New MsgExchangeCreateStrategyMarket(piMsgVer, pbData)
      Case 502 : oMsg = New MsgExchangeControl(piMsgVer, pbData)
      Case 505 : oMsg = New MsgExchangeSnapshotComplete(piMsgVer, pbData)
      Case 506 : oMsg = New MsgExchangeInstrumentComplete(piMsgVer, pbData)

      'Exchange Config Changes
      Case 12200 : oMsg = New MsgSystemChange(piMsgVer, pbData)

      'Desk Contract
      Case 300 : oMsg = New MsgExchangeRequest(piMsgVer, pbData)
      Case 311 : oMsg = New MsgExchangeDetails2(piMsgVer, pbData)
			Case 303 : oMsg = New MsgContractRequest(piMsgVer, pbData)
			Case 312 : oMsg = New MsgContractDetails2(piMsgVer, pbData)
			Case 326 : oMsg = New MsgContractDetailsD(piMsgVer, pbData)
			Case 305 : oMsg = New MsgContractDetailsMulti(piMsgVer, pbData)
			Case 327 : oMsg = New MsgContractDetailsMultiD(piMsgVer, pbData)

			'Desk Market
			Case 410 : oMsg = New MsgMarketCreationRequest(piMsgVer, pbData)
      Case 411 : oMsg = New MsgMarketFilterRequest(piMsgVer, pbData)
      Case 403 : oMsg = New MsgMarketDepthSubscribeReject(piMsgVer, pbData)
      Case 415 : oMsg = New MsgMarketDepth2(piMsgVer, pbData)
			Case 427 : oMsg = New MsgMarketDepthD(piMsgVer, pbData)
			Case 420 : oMsg = New MsgMarketDepthTrade2(piMsgVer, pbData)
			Case 428 : oMsg = New MsgMarketDepthTradeD(piMsgVer, pbData)
      Case 440 : oMsg = New MsgMarketByOrderSubscribe(piMsgVer, pbData)
      Case 441 : oMsg = New MsgMarketByOrderReject(piMsgVer, pbData)
      Case 442 : oMsg = New MsgMarketByOrderSnapshot(piMsgVer, pbData)
      Case 443 : oMsg = New MsgMarketByOrderUpdate(piMsgVer, pbData)
      Case 407 : oMsg = New MsgMarketSettlement(piMsgVer, pbData)
			Case 429 : oMsg = New MsgMarketSettlementD(piMsgVer, pbData)
			Case 417 : oMsg = New MsgMarketSettlement2(piMsgVer, pbData)
			Case 408 : oMsg = New MsgMarketHighLow(piMsgVer, pbData)
			Case 430 : oMsg = New MsgMarketHighLowD(piMsgVer, pbData)
			Case 418 : oMsg = New MsgMarketHighLow2(piMsgVer, pbData)
			Case 419 : oMsg = New MsgMarketPriceLimits(piMsgVer, pbData)
			Case 433 : oMsg = New MsgMarketPriceLimitsD(piMsgVer, pbData)
			Case 423 : oMsg = New MsgMarketRFQ(piMsgVer, pbData)
      Case 424 : oMsg = New MsgCreateUDS(piMsgVer, pbData)
      Case 425 : oMsg = New MsgCreateUDSResponse(piMsgVer, pbData)
			Case 412 : oMsg = New MsgMarketTradeVolume(piMsgVer, pbData)
			Case 431 : oMsg = New MsgMarketTradeVolumeD(piMsgVer, pbData)
			Case 414 : oMsg = New MsgMarketTradeHistory(piMsgVer, pbData)
      Case 432 : oMsg = New MsgMarketTradeHistoryD(piMsgVer, pbData)

      'Desk Market History
      Case 402 : oMsg = New MsgMarketDepthSubscribe(piMsgVer, pbData)
      Case 416 : oMsg = New MsgMarketIdent(piMsgVer, pbData)
      Case 406 : oMsg = New MsgMarketDepthRequest(piMsgVer, pbData)
			Case 434 : oMsg = New MsgMarketSnapshotD(piMsgVer, pbData)
			Case 422 : oMsg = New MsgMarketSnapshot(piMsgVer, pbData)

			Case 400 : oMsg = New MsgMarketDetails(piMsgVer, pbData)
      Case 435 : oMsg = New MsgMarketDetailsD(piMsgVer, pbData)
			Case 426 : oMsg = New MsgMarketDetailsAndDependencies(piMsgVer, pbData)
			Case 436 : oMsg = New MsgMarketDetailsAndDependenciesD(piMsgVer, pbData)
			Case 401 : oMsg = New MsgMarketDetailsMulti(piMsgVer, pbData)
			Case 437 : oMsg = New MsgMarketDetailsMultiD(piMsgVer, pbData)
			Case 438 : oMsg = New MsgCreateMarket(piMsgVer, pbData)
      Case 439 : oMsg = New MsgCreateMarketResponse(piMsgVer, pbData)

      'Desk Order
      Case 250 : oMsg = New MsgOrderSubmission2(piMsgVer, pbData)
      Case 251 : oMsg = New MsgOrderRevision2(piMsgVer, pbData)
      Case 252 : oMsg = New MsgOrderPull2(piMsgVer, pbData)
      Case 204 : oMsg = New MsgOrderStatusRequest(piMsgVer, pbData)
			Case 208 : oMsg = New MsgOrderPerformance3(piMsgVer, pbData)
			Case 206 : oMsg = New MsgOrderTag(piMsgVer, pbData)
      Case 207 : oMsg = New MsgOrderAddPitTrade(piMsgVer, pbData)
      Case 262 : oMsg = New MsgOrderUpdateMultiD(piMsgVer, pbData)
      Case 210 : oMsg = New MsgOrderUpdateMulti(piMsgVer, pbData)
      Case 240 : oMsg = New MsgOrderUpdateMulti2(piMsgVer, pbData)
      Case 261 : oMsg = New MsgOrderUpdateD(piMsgVer, pbData)
      Case 211 : oMsg = New MsgOrderUpdate(piMsgVer, pbData)
      Case 241 : oMsg = New MsgOrderUpdate2(piMsgVer, pbData)
      Case 263 : oMsg = New MsgOrderUpdateFailedD(piMsgVer, pbData)
      Case 212 : oMsg = New MsgOrderUpdateFailed(piMsgVer, pbData)
      Case 242 : oMsg = New MsgOrderUpdateFailed2(piMsgVer, pbData)
			Case 264 : oMsg = New MsgOrderUpdateStatusD(piMsgVer, pbData)
			Case 213 : oMsg = New MsgOrderUpdateStatus(piMsgVer, pbData)
			Case 243 : oMsg = New MsgOrderUpdateStatus2(piMsgVer, pbData)
			Case 265 : oMsg = New MsgOrderUpdateTradeD(piMsgVer, pbData)
      Case 214 : oMsg = New MsgOrderUpdateTrade(piMsgVer, pbData)
      Case 244 : oMsg = New MsgOrderUpdateTrade2(piMsgVer, pbData)
      Case 266 : oMsg = New MsgOrderUpdateTradeLegD(piMsgVer, pbData)
      Case 217 : oMsg = New MsgOrderUpdateTradeLeg(piMsgVer, pbData)
      Case 245 : oMsg = New MsgOrderUpdateTradeLeg2(piMsgVer, pbData)
      Case 253 : oMsg = New MsgOrderHistory2(piMsgVer, pbData)
      Case 254 : oMsg = New MsgOrderHistoryItem2(piMsgVer, pbData)
      Case 215 : oMsg = New MsgOrderHistoryRequest(piMsgVer, pbData)
      Case 255 : oMsg = New MsgOrderTradeHistoryRequest(piMsgVer, pbData)
      Case 256 : oMsg = New MsgOrderTradeHistoryResponse(piMsgVer, pbData)


      'Exchange Order
      Case 219 : oMsg = New MsgExOrderUpdateMultiD(piMsgVer, pbData)
      Case 220 : oMsg = New MsgExOrderUpdateMulti(piMsgVer, pbData)
      Case 239 : oMsg = New MsgExOrderUpdatePullD(piMsgVer, pbData)
      Case 223 : oMsg = New MsgExOrderUpdatePull(piMsgVer, pbData)
      Case 234 : oMsg = New MsgExOrderUpdateRevisionD(piMsgVer, pbData)
      Case 222 : oMsg = New MsgExOrderUpdateRevision(piMsgVer, pbData)
      Case 218 : oMsg = New MsgExOrderUpdateSubmissionD(piMsgVer, pbData)
      Case 221 : oMsg = New MsgExOrderUpdateSubmission(piMsgVer, pbData)
      Case 236 : oMsg = New MsgExOrderUpdateSubmission2D(piMsgVer, pbData)
      Case 226 : oMsg = New MsgExOrderUpdateSubmission2(piMsgVer, pbData)
      Case 224 : oMsg = New MsgExOrderUpdateSent(piMsgVer, pbData)
      Case 202 : oMsg = New MsgExOrderUpdateSentD(piMsgVer, pbData)
      Case 237 : oMsg = New MsgExOrderUpdateTradeD(piMsgVer, pbData)
      Case 225 : oMsg = New MsgExOrderUpdateTrade(piMsgVer, pbData)
      Case 238 : oMsg = New MsgExOrderUpdateTradeLegD(piMsgVer, pbData)
      Case 227 : oMsg = New MsgExOrderUpdateTradeLeg(piMsgVer, pbData)
      Case 233 : oMsg = New MsgExOrderUpdateImportD(piMsgVer, pbData)
      Case 231 : oMsg = New MsgExOrderUpdateImport(piMsgVer, pbData)
      Case 228 : oMsg = New MsgExOrderUpdateHandover(piMsgVer, pbData)
      Case 232 : oMsg = New MsgExOrderUpdateHandoverD(piMsgVer, pbData)
      Case 235 : oMsg = New MsgExOrderUpdateStatusD(piMsgVer, pbData)
      Case 229 : oMsg = New MsgExOrderUpdateStatus(piMsgVer, pbData)
      Case 203 : oMsg = New MsgExOrderUpdateStatusTextD(piMsgVer, pbData)
      Case 230 : oMsg = New MsgExOrderUpdateStatusText(piMsgVer, pbData)

      'RDB
      Case 603 : oMsg = New MsgRDSQLRequest(piMsgVer, pbData)
      Case 605 : oMsg = New MsgRDSQLXMLResult(piMsgVer, pbData)
      Case 600 : oMsg = New MsgRDGetFile(piMsgVer, pbData)
      Case 601 : oMsg = New MsgRDFile(piMsgVer, pbData)
      Case 602 : oMsg = New MsgRDSaveFile(piMsgVer, pbData)

      'Status
      Case 703 : oMsg = New MsgStatusSubscribe(piMsgVer, pbData)
      Case 704 : oMsg = New MsgUserHandlerStatus(piMsgVer, pbData)

      'Automation Handler
      Case 801 : oMsg = New MsgAutomationUserLoad(piMsgVer, pbData)
      Case 802 : oMsg = New MsgAutomationUserLoadedList(piMsgVer, pbData)
      Case 803 : oMsg = New MsgAutomationUserDetails(piMsgVer, pbData)

			Case 804 : oMsg = New MsgAutomationSubmission(piMsgVer, pbData)
			Case 805 : oMsg = New MsgAutomationRevision(piMsgVer, pbData)
      Case 806 : oMsg = New MsgAutomationControl(piMsgVer, pbData)
			Case 807 : oMsg = New MsgAutomationUpdate(piMsgVer, pbData)

			Case 808 : oMsg = New MsgAutomationUserSubscribe(piMsgVer, pbData)
			Case 809 : oMsg = New MsgAutomationUserSnapshot(piMsgVer, pbData)

			'Chat
			Case 875 : oMsg = New MsgUserMessagingToken(piMsgVer, pbData)
			Case 876 : oMsg = New MsgUpdateMessagingTokens(piMsgVer, pbData)

			Case 900 : oMsg = New MsgBannerRefresh(piMsgVer, pbData)

			'FIX
      Case 1000 : oMsg = New MsgFIXFreeText(piMsgVer, pbData)
      Case 1001 : oMsg = New MsgFIXLogin(piMsgVer, pbData)
      Case 1002 : oMsg = New MsgFIXHeartbeat(piMsgVer, pbData)
      Case 1003 : oMsg = New MsgFIXTestRequest(piMsgVer, pbData)
      Case 1004 : oMsg = New MsgFIXResendRequest(piMsgVer, pbData)
      Case 1005 : oMsg = New MsgFIXRejectSession(piMsgVer, pbData)
      Case 1006 : oMsg = New MsgFIXSequenceReset(piMsgVer, pbData)
      Case 1007 : oMsg = New MsgFIXLogout(piMsgVer, pbData)
      Case 1008 : oMsg = New MsgFIXNewOrder(piMsgVer, pbData)
      Case 1009 : oMsg = New MsgFIXCancel(piMsgVer, pbData)
      Case 1010 : oMsg = New MsgFIXCancelReplace(piMsgVer, pbData)
      Case 1011 : oMsg = New MsgFIXStatusRequest(piMsgVer, pbData)
      Case 1012 : oMsg = New MsgFIXCancelReject(piMsgVer, pbData)
      Case 1013 : oMsg = New MsgFIXExecutionReport(piMsgVer, pbData)
			Case 1064 : oMsg = New MsgFIXNewOrderList(piMsgVer, pbData)
			Case 1065 : oMsg = New MsgFIXListCancelRequest(piMsgVer, pbData)

			Case 1014 : oMsg = New MsgFIXBusinessReject(piMsgVer, pbData)
      Case 1015 : oMsg = New MsgFIXSecurityDefinitionRequest(piMsgVer, pbData)
      Case 1016 : oMsg = New MsgFIXSecurityDefinition(piMsgVer, pbData)
      Case 1017 : oMsg = New MsgFIXMarketDataRequest(piMsgVer, pbData)
      Case 1018 : oMsg = New MsgFIXMarketDataSnapshot(piMsgVer, pbData)
      Case 1019 : oMsg = New MsgFIXMarketDataIncremental(piMsgVer, pbData)
      Case 1020 : oMsg = New MsgFIXMarketDataReject(piMsgVer, pbData)
      Case 1021 : oMsg = New MsgFIXSecurityStatus(piMsgVer, pbData)
			Case 1032 : oMsg = New MsgFIXTradingSessionStatusRequest(piMsgVer, pbData)
			Case 1033 : oMsg = New MsgFIXTradingSessionStatus(piMsgVer, pbData)

			Case 1022 : oMsg = New MsgFIXNews(piMsgVer, pbData)
      Case 1027 : oMsg = New MsgFIXQuoteRequest(piMsgVer, pbData)
      Case 1037 : oMsg = New MsgFIXQuoteAcknowledgment(piMsgVer, pbData)
      Case 1023 : oMsg = New MsgFIXTraderLogin(piMsgVer, pbData)
      Case 1024 : oMsg = New MsgFIXTraderLogout(piMsgVer, pbData)
      Case 1025 : oMsg = New MsgFIXTraderLoginResponse(piMsgVer, pbData)
      Case 1026 : oMsg = New MsgFIXTraderLogoutResponse(piMsgVer, pbData)
      Case 1028 : oMsg = New MsgFIXGeneric(piMsgVer, pbData)

			Case 1029 : oMsg = New MsgFIXSecurityListRequest(piMsgVer, pbData)
			Case 1030 : oMsg = New MsgFIXSecurityList(piMsgVer, pbData)
			Case 1031 : oMsg = New MsgFIXSecurityStatusRequest(piMsgVer, pbData)

			Case 1035 : oMsg = New MsgFIXUserNotification(piMsgVer, pbData)
			Case 1036 : oMsg = New MsgFIXContractAvailability(piMsgVer, pbData)
			Case 1038 : oMsg = New MsgFIXCollateralInquiry(piMsgVer, pbData)
			Case 1039 : oMsg = New MsgFIXCollateralInquiryAck(piMsgVer, pbData)
			Case 1040 : oMsg = New MsgFIXCollateralReport(piMsgVer, pbData)
			Case 1041 : oMsg = New MsgFIXMarketDataReport(piMsgVer, pbData)
			Case 1042 : oMsg = New MsgFIXSecurityMassStateChange(piMsgVer, pbData)
			Case 1043 : oMsg = New MsgFIXMarketDataCrossRequest(piMsgVer, pbData)
			Case 1044 : oMsg = New MsgFIXSecurityDefinitionUpdateReport(piMsgVer, pbData)

			Case 1047 : oMsg = New MsgFIXUserRequest(piMsgVer, pbData)
			Case 1048 : oMsg = New MsgFIXUserResponse(piMsgVer, pbData)

			Case 1056 : oMsg = New MsgFIXMarketDefinition(piMsgVer, pbData)
			Case 1066 : oMsg = New MsgFIXUserDefinedStrategy(piMsgVer, pbData)
			Case 1067 : oMsg = New MsgFIXNewOrderCross(piMsgVer, pbData)

			Case 1068 : oMsg = New MsgFixAllocation(piMsgVer, pbData)
			Case 1069 : oMsg = New MsgFixMassQuote(piMsgVer, pbData)
			Case 1070 : oMsg = New MsgFixQuoteCancel(piMsgVer, pbData)
			Case 1071 : oMsg = New MsgFixAllocationAck(piMsgVer, pbData)
			Case 1072 : oMsg = New MsgFIXOrderMassStatusRequest(piMsgVer, pbData)
			Case 1073 : oMsg = New MsgFIXConfirmationAck(piMsgVer, pbData)
			Case 1049 : oMsg = New MsgFIXNewOrderMultiLeg(piMsgVer, pbData)
			Case 1050 : oMsg = New MsgFIXMultilegOrderCancelReplace(piMsgVer, pbData)

			Case 1074 : oMsg = New MsgFIXOrderMassCancelRequest(piMsgVer, pbData)
			Case 1075 : oMsg = New MsgFIXOrderMassCancelReport(piMsgVer, pbData)
			Case 1076 : oMsg = New MsgFIXTradeCancel(piMsgVer, pbData)
			Case 1077 : oMsg = New MsgFIXDontKnowTrade(piMsgVer, pbData)

			Case 1078 : oMsg = New MsgFIXEuronextInstrumentSynchronizationList(piMsgVer, pbData)
			Case 1079 : oMsg = New MsgFIXEuronextSynchronizationTime(piMsgVer, pbData)
			Case 1080 : oMsg = New MsgFIXAccountRequest(piMsgVer, pbData)
			Case 1081 : oMsg = New MsgFIXAccountReport(piMsgVer, pbData)
			Case 1082 : oMsg = New MsgFIXRequestForPositions(piMsgVer, pbData)
			Case 1083 : oMsg = New MsgFIXRequestForPositionsAck(piMsgVer, pbData)
			Case 1084 : oMsg = New MsgFIXPositionReport(piMsgVer, pbData)

			'DUMMY
			Case 2016 : oMsg = New MsgDUMMYConnectionData(piMsgVer, pbData) 'To enable dummy internal data export
      Case 2000 : oMsg = New MsgDUMMYExchangeData(piMsgVer, pbData)
      Case 2001 : oMsg = New MsgDUMMYContractData(piMsgVer, pbData)
      Case 2002 : oMsg = New MsgDUMMYContractMonthData(piMsgVer, pbData)
      Case 2003 : oMsg = New MsgDUMMYMarketData(piMsgVer, pbData)
      Case 2004 : oMsg = New MsgDUMMYMarketDepth(piMsgVer, pbData)
      Case 2005 : oMsg = New MsgDUMMYMarketOrder(piMsgVer, pbData)
      Case 2006 : oMsg = New MsgDUMMYMarketUpdate(piMsgVer, pbData)
      Case 2007 : oMsg = New MsgDUMMYMarketSettlement(piMsgVer, pbData)
      Case 2008 : oMsg = New MsgDUMMYControlMode(piMsgVer, pbData)
      Case 2009 : oMsg = New MsgDUMMYControlStatus(piMsgVer, pbData)
      Case 2010 : oMsg = New MsgDUMMYOrderSubmit(piMsgVer, pbData)
      Case 2011 : oMsg = New MsgDUMMYOrderRevise(piMsgVer, pbData)
      Case 2012 : oMsg = New MsgDUMMYOrderPull(piMsgVer, pbData)
      Case 2017 : oMsg = New MsgDUMMYOrderPullAll(piMsgVer, pbData)
      Case 2013 : oMsg = New MsgDUMMYOrderStatus(piMsgVer, pbData)
      Case 2014 : oMsg = New MsgDUMMYOrderFill(piMsgVer, pbData)

      'T4T
      Case 71 : oMsg = New MsgTraceMessage(piMsgVer, pbData)
      Case 70 : oMsg = New MsgTraceSubscribe(piMsgVer, pbData)
      Case 72 : oMsg = New MsgTracePerformance(piMsgVer, pbData)
      Case 73 : oMsg = New MsgTracePerformanceMulti(piMsgVer, pbData)
      Case 74 : oMsg = New MsgTracePortStatus(piMsgVer, pbData)

      'Charting
      Case 452 : oMsg = New MsgChartContractDataRequest(piMsgVer, pbData)
      Case 453 : oMsg = New MsgChartContractData(piMsgVer, pbData)
      Case 457 : oMsg = New MsgChartDataBatchRequest(piMsgVer, pbData)
      Case 458 : oMsg = New MsgChartDataBatch(piMsgVer, pbData)
      Case 459 : oMsg = New MsgChartConsolidatedDataRequest(piMsgVer, pbData)
      Case 460 : oMsg = New MsgChartConsolidatedData(piMsgVer, pbData)
      Case 461 : oMsg = New MsgChartCacheGenerationRequest(piMsgVer, pbData)
      Case 462 : oMsg = New MsgChartCacheGeneration(piMsgVer, pbData)
      Case 463 : oMsg = New MsgChartAggregatedDataRequest(piMsgVer, pbData)
      Case 464 : oMsg = New MsgChartAggregatedData(piMsgVer, pbData)
      Case 3 : oMsg = New MsgRawData(piMsgVer, pbData)
      Case 5 : oMsg = New MsgXMLData(piMsgVer, pbData)
      Case 8 : oMsg = New MsgTextData(piMsgVer, pbData)

      'ICE Impact, ICE Selector, and Univers Data
      Case 3000 : oMsg = New MsgICEImpactLogin(piMsgVer, pbData)
      Case 3001 : oMsg = New MsgICEImpactProductDefintion(piMsgVer, pbData)
      Case 3002 : oMsg = New MsgICEImpactMarketDataByMarketType(piMsgVer, pbData)
      Case 3003 : oMsg = New MsgICEImpactMarketDataByMarketID(piMsgVer, pbData)
      Case 3004 : oMsg = New MsgICEImpactDebug(piMsgVer, pbData)
      Case 3005 : oMsg = New MsgICEImpactLogoutRequest(piMsgVer, pbData)
      Case 3006 : oMsg = New MsgICEImpactLoginResponse(piMsgVer, pbData)
      Case 3007 : oMsg = New MsgICEImpactProductDefinitionResponse(piMsgVer, pbData)
      Case 3008 : oMsg = New MsgICEImpactMarketSnapshot(piMsgVer, pbData)
      Case 3009 : oMsg = New MsgICEImpactMarketSnapshotOrder(piMsgVer, pbData)
      Case 3010 : oMsg = New MsgICEImpactAddModifyOrder(piMsgVer, pbData)
      Case 3011 : oMsg = New MsgICEImpactDeleteOrder(piMsgVer, pbData)
      Case 3012 : oMsg = New MsgICEImpactTrade(piMsgVer, pbData)
      Case 3047 : oMsg = New MsgICEImpactIntervalPriceLimits(piMsgVer, pbData)
      Case 3013 : oMsg = New MsgICEImpactInvestigatedTrade(piMsgVer, pbData)
      Case 3014 : oMsg = New MsgICEImpactCancelledTrade(piMsgVer, pbData)
      Case 3015 : oMsg = New MsgICEImpactMarketStatistics(piMsgVer, pbData)
      Case 3016 : oMsg = New MsgICEImpactMarketStateChange(piMsgVer, pbData)
      Case 3017 : oMsg = New MsgICEImpactSystemText(piMsgVer, pbData)
      Case 3018 : oMsg = New MsgICEImpactOpenInterest(piMsgVer, pbData)
      Case 3019 : oMsg = New MsgICEImpactOpenPrice(piMsgVer, pbData)
      Case 3020 : oMsg = New MsgICEImpactSettlementPrice(piMsgVer, pbData)
      Case 3021 : oMsg = New MsgICEImpactMarketSnapshotOptionOrder(piMsgVer, pbData)
      Case 3022 : oMsg = New MsgICEImpactAddModifyOptionOrder(piMsgVer, pbData)
      Case 3023 : oMsg = New MsgICEImpactOptionTrade(piMsgVer, pbData)
      Case 3024 : oMsg = New MsgICEImpactInvestigatedOptionTrade(piMsgVer, pbData)
      Case 3025 : oMsg = New MsgICEImpactCancelledOptionTrade(piMsgVer, pbData)
      Case 3026 : oMsg = New MsgICEImpactOptionMarketStatistics(piMsgVer, pbData)
      Case 3027 : oMsg = New MsgICEImpactDebugResponse(piMsgVer, pbData)
      Case 3028 : oMsg = New MsgICEImpactHeartbeat(piMsgVer, pbData)
      Case 3029 : oMsg = New MsgICEImpactErrorResponse(piMsgVer, pbData)
      Case 3030 : oMsg = New MsgICEImpactMessageBundleMarker(piMsgVer, pbData)

      Case 3031 : oMsg = New MsgICEImpactOptionsProductDefinitionResponse(piMsgVer, pbData)
      Case 3032 : oMsg = New MsgICEImpactHistoricalReplay(piMsgVer, pbData)
      Case 3033 : oMsg = New MsgICEImpactHistoricalReplayResponse(piMsgVer, pbData)

      Case 3034 : oMsg = New MsgICEImpactMarketEvent(piMsgVer, pbData)
      Case 3035 : oMsg = New MsgICEImpactStripInfo(piMsgVer, pbData)
      Case 3036 : oMsg = New MsgICEImpactMarkerIndexPrices(piMsgVer, pbData)
      Case 3037 : oMsg = New MsgICEImpactEndOfDayMarketSummary(piMsgVer, pbData)
      Case 3038 : oMsg = New MsgICEImpactPreOpenPriceIndicator(piMsgVer, pbData)
      Case 3039 : oMsg = New MsgICEImpactOptionOpenInterest(piMsgVer, pbData)

      Case 3040 : oMsg = New MsgICEImpactOptionSettlementPrice(piMsgVer, pbData)

      'Price Depth 3041/042/043/044
      Case 3041 : oMsg = New MsgICEImpactSnapshotPriceLevel(piMsgVer, pbData)
      Case 3042 : oMsg = New MsgICEImpactAddPriceLevel(piMsgVer, pbData)
      Case 3043 : oMsg = New MsgICEImpactChangePriceLevel(piMsgVer, pbData)
      Case 3044 : oMsg = New MsgICEImpactDeletePriceLevel(piMsgVer, pbData)

      'Options strategy definition 3045
      Case 3045 : oMsg = New MsgICEImpactNewOptionMarketDefinition(piMsgVer, pbData)
      Case 3046 : oMsg = New MsgICEImpactOptionStrategyDefinition(piMsgVer, pbData)

      Case 3048 : oMsg = New MsgICEImpactFuturesStrategyDefinition(piMsgVer, pbData)
      Case 3049 : oMsg = New MsgICEImpactNewOptionStrategyDefinition(piMsgVer, pbData)
      Case 3050 : oMsg = New MsgICEImpactNewFuturesStrategyDefinition(piMsgVer, pbData)
      Case 3051 : oMsg = New MsgICEImpactRFQ(piMsgVer, pbData)
      Case 3052 : oMsg = New MsgICEImpactSpotMarketTrade(piMsgVer, pbData)
      Case 3053 : oMsg = New MsgICEImpactSpecialFieldMessage(piMsgVer, pbData)
      Case 3054 : oMsg = New MsgICEImpactClosePrice(piMsgVer, pbData)

      Case 3055 : oMsg = New MsgICEImpactFixingTransitionMessage(piMsgVer, pbData)
      Case 3056 : oMsg = New MsgICEImpactFixingLockdownMessage(piMsgVer, pbData)
      Case 3057 : oMsg = New MsgICEImpactFixingIndicativePriceMessage(piMsgVer, pbData)
      Case 3058 : oMsg = New MsgICEImpactIndicativeQuote(piMsgVer, pbData)
      Case 3059 : oMsg = New MsgICEImpactTransactionEndMarkerForEmptyLastBundleMessage(piMsgVer, pbData)
      Case 3060 : oMsg = New MsgICEImpactMulticastChannelGroups(piMsgVer, pbData)
      Case 3061 : oMsg = New MsgICEImpactFragmentWrapperMessage(piMsgVer, pbData)


      'News
      Case 170 : oMsg = New MsgNewsCategoryList(piMsgVer, pbData)
      Case 171 : oMsg = New MsgNewsStory(piMsgVer, pbData)
      Case 172 : oMsg = New MsgNewsIndicator(piMsgVer, pbData)
      Case 173 : oMsg = New MsgNewsSubscribe(piMsgVer, pbData)
      Case 174 : oMsg = New MsgNewsComplete(piMsgVer, pbData)
      Case 175 : oMsg = New MsgNewsIndicatorList(piMsgVer, pbData)

      'NeoTicker News
      Case 4050 : oMsg = New MsgNtKNLogin(piMsgVer, pbData)
      Case 4051 : oMsg = New MsgNtKNStatus(piMsgVer, pbData)
      Case 4052 : oMsg = New MsgNtKNHeartbeat(piMsgVer, pbData)
      Case 4053 : oMsg = New MsgNtKNUpdate(piMsgVer, pbData)
      Case 4054 : oMsg = New MsgNtKNDelete(piMsgVer, pbData)
      Case 4055 : oMsg = New MsgNtKNRequest(piMsgVer, pbData)

      'Contract Data
      Case 180 : oMsg = New MsgFirmContractDataRequest(piMsgVer, pbData)
      Case 181 : oMsg = New MsgFirmContractData(piMsgVer, pbData)
      Case 182 : oMsg = New MsgUserContractDataRequest(piMsgVer, pbData)
      Case 183 : oMsg = New MsgUserContractData(piMsgVer, pbData)
      Case 184 : oMsg = New MsgFirmContractDataHistoryRequest(piMsgVer, pbData)
      Case 185 : oMsg = New MsgFirmContractDataHistory(piMsgVer, pbData)
      Case 186 : oMsg = New MsgUserContractDataHistoryRequest(piMsgVer, pbData)
      Case 187 : oMsg = New MsgUserContractDataHistory(piMsgVer, pbData)

      'Contract Trading
      Case 315 : oMsg = New MsgContractSnapshotRequest(piMsgVer, pbData)
			Case 316 : oMsg = New MsgContractSnapshotResponse(piMsgVer, pbData)
			Case 322 : oMsg = New MsgContractSnapshotResponseD(piMsgVer, pbData)
			Case 317 : oMsg = New MsgContractTradeSubscribe(piMsgVer, pbData)
      Case 318 : oMsg = New MsgContractTrade(piMsgVer, pbData)
			Case 323 : oMsg = New MsgContractTradeD(piMsgVer, pbData)
			Case 325 : oMsg = New MsgContractTradeD2(piMsgVer, pbData)
			Case 320 : oMsg = New MsgContractQuoteSubscribe(piMsgVer, pbData)
      Case 321 : oMsg = New MsgContractQuote(piMsgVer, pbData)
			Case 324 : oMsg = New MsgContractQuoteD(piMsgVer, pbData)
			Case 328 : oMsg = New MsgContractQuoteD2(piMsgVer, pbData)
			Case 319 : oMsg = New MsgSubscriptionCount(piMsgVer, pbData)
      Case 350 : oMsg = New MsgContractSkewSubscribe(piMsgVer, pbData)
      Case 351 : oMsg = New MsgContractSkew(piMsgVer, pbData)
      Case 352 : oMsg = New MsgContractSkew2(piMsgVer, pbData)

      'Web Trader Messages
      Case 5010 : oMsg = New MsgWTAccountDetails(piMsgVer, pbData)
      Case 5011 : oMsg = New MsgWTAccountPosition(piMsgVer, pbData)
      Case 5030 : oMsg = New MsgWTActiveMarketDetail(piMsgVer, pbData)
      Case 5031 : oMsg = New MsgWTActiveMarketUpdate(piMsgVer, pbData)
      Case 5001 : oMsg = New MsgWTHeartbeat(piMsgVer, pbData)
      Case 5020 : oMsg = New MsgWTLookups(piMsgVer, pbData)
      Case 5021 : oMsg = New MsgWTLookup(piMsgVer, pbData)
			Case 5032 : oMsg = New MsgWTMarketDepthUpdate(piMsgVer, pbData)
      Case 5040 : oMsg = New MsgWTOrderBookFinished(piMsgVer, pbData)
      Case 5041 : oMsg = New MsgWTOrderBookItem(piMsgVer, pbData)
      Case 5042 : oMsg = New MsgWTOrderBookRemove(piMsgVer, pbData)
      Case 5043 : oMsg = New MsgWTOrderBookUpdate(piMsgVer, pbData)
      Case 5013 : oMsg = New MsgWTPositionPLOnly(piMsgVer, pbData)
      Case 5012 : oMsg = New MsgWTPositionUpdate(piMsgVer, pbData)
      Case 5050 : oMsg = New MsgWTUpdates(piMsgVer, pbData)

      Case 5060 : oMsg = New MsgWTTradeHistory(piMsgVer, pbData)
      Case 5070 : oMsg = New MsgWTOrderHistory(piMsgVer, pbData)

      Case 5090 : oMsg = New MsgWTReportFailed(piMsgVer, pbData)
      Case 5081 : oMsg = New MsgWTHistoryFailed(piMsgVer, pbData)
      Case 5091 : oMsg = New MsgWTReportReady(piMsgVer, pbData)
      Case 5082 : oMsg = New MsgWTHistoryReady(piMsgVer, pbData)
      Case 5083 : oMsg = New MsgWTOrderHistoryReport(piMsgVer, pbData)
      Case 5084 : oMsg = New MsgWTOrderFillReport(piMsgVer, pbData)
      Case 5085 : oMsg = New MsgWTOrderLegReport(piMsgVer, pbData)
      Case 5086 : oMsg = New MsgWTPositionHistoryReport(piMsgVer, pbData)
      Case 5092 : oMsg = New MsgWTBadReportDate(piMsgVer, pbData)

      Case 5100 : oMsg = New MsgWTAccountNotify(piMsgVer, pbData)
      Case 5101 : oMsg = New MsgWTDayChangeNotify(piMsgVer, pbData)

      'LiffeXDP
      Case 6000 : oMsg = New MsgLiffeXDPHeartbeat(piMsgVer, pbData)
      Case 6001 : oMsg = New MsgLiffeXDPHeartbeatResponse(piMsgVer, pbData)
      Case 6002 : oMsg = New MsgLiffeXDPRefreshRequest(piMsgVer, pbData)
      Case 6003 : oMsg = New MsgLiffeXDPRefreshResponse(piMsgVer, pbData)
      Case 6004 : oMsg = New MsgLiffeXDPRetransmissionRequest(piMsgVer, pbData)
      Case 6005 : oMsg = New MsgLiffeXDPRetransmissionResponse(piMsgVer, pbData)
      Case 6006 : oMsg = New MsgLiffeXDPGenericDerivativesMessage(piMsgVer, pbData)
      Case 6100 : oMsg = New MsgLiffeXDPExchangeMessage(piMsgVer, pbData)
      Case 6101 : oMsg = New MsgLiffeXDPMarketStatus(piMsgVer, pbData)
      Case 6102 : oMsg = New MsgLiffeXDPMarketUpdate(piMsgVer, pbData)
      Case 6103 : oMsg = New MsgLiffeXDPOpenInterest(piMsgVer, pbData)
      Case 6104 : oMsg = New MsgLiffeXDPOptionValuation(piMsgVer, pbData)
      Case 6105 : oMsg = New MsgLiffeXDPOutrightStandingData(piMsgVer, pbData)
      Case 6106 : oMsg = New MsgLiffeXDPProductAvailability(piMsgVer, pbData)
      Case 6107 : oMsg = New MsgLiffeXDPSettlementPrices(piMsgVer, pbData)
      Case 6108 : oMsg = New MsgLiffeXDPStrategyStandingData(piMsgVer, pbData)
      Case 6109 : oMsg = New MsgLiffeXDPValueAddedParameters(piMsgVer, pbData)

      'CBOELiveVol
      Case 6200 : oMsg = New MsgCBOECSMHeartbeat(piMsgVer, pbData)
      Case 6201 : oMsg = New MsgCBOECSMSecurityDefinition(piMsgVer, pbData)
      Case 6202 : oMsg = New MsgCBOECSMMarketRefresh(piMsgVer, pbData)
      Case 6203 : oMsg = New MsgCBOECSMMarketUpdate(piMsgVer, pbData)
      Case 6204 : oMsg = New MsgCBOECSMTicker(piMsgVer, pbData)
      Case 6205 : oMsg = New MsgCBOECSMEOP(piMsgVer, pbData)
      Case 6206 : oMsg = New MsgCBOECSMIncrementalRefresh(piMsgVer, pbData)
      Case 6207 : oMsg = New MsgCBOECSMSnapshotFullRefresh(piMsgVer, pbData)
      Case 6208 : oMsg = New MsgCBOECSMESecurityStatus(piMsgVer, pbData)
      Case 6209 : oMsg = New MsgCBOECSMMarketDataRefresh(piMsgVer, pbData)
      Case 6210 : oMsg = New MsgCBOECSMRecapUpdate(piMsgVer, pbData)
      Case 6211 : oMsg = New MsgCBOECSMIndexValue(piMsgVer, pbData)
      Case 6212 : oMsg = New MsgCBOECSMSettlement(piMsgVer, pbData)
      Case 6213 : oMsg = New MsgCBOECSMSummary(piMsgVer, pbData)
      Case 6214 : oMsg = New MsgCBOECSMMarketDataControl(piMsgVer, pbData)

      'EurexETI
			Case 6300 : oMsg = New MsgEurexETIConnectionGatewayRequest(piMsgVer, pbData)
			Case 6301 : oMsg = New MsgEurexETIConnectionGatewayResponse(piMsgVer, pbData)
			Case 6302 : oMsg = New MsgEurexETISessionLogon(piMsgVer, pbData)
			Case 6303 : oMsg = New MsgEurexETISessionLogonResponse(piMsgVer, pbData)
			Case 6304 : oMsg = New MsgEurexETISessionLogout(piMsgVer, pbData)
			Case 6305 : oMsg = New MsgEurexETISessionLogoutResponse(piMsgVer, pbData)
			Case 6306 : oMsg = New MsgEurexETISessionLogoutNotification(piMsgVer, pbData)
			Case 6307 : oMsg = New MsgEurexETIHeartbeat(piMsgVer, pbData)
			Case 6308 : oMsg = New MsgEurexETIHeartbeatNotification(piMsgVer, pbData)
			Case 6309 : oMsg = New MsgEurexETIUserLogon(piMsgVer, pbData)
			Case 6310 : oMsg = New MsgEurexETIUserLogonResponse(piMsgVer, pbData)
			Case 6311 : oMsg = New MsgEurexETIUserLogout(piMsgVer, pbData)
			Case 6312 : oMsg = New MsgEurexETIUserLogoutResponse(piMsgVer, pbData)
			Case 6374 : oMsg = New MsgEurexETIUserLogoutNotification(piMsgVer, pbData)
			Case 6313 : oMsg = New MsgEurexETIThrottleUpdateNotification(piMsgVer, pbData)
			Case 6314 : oMsg = New MsgEurexETISubscribe(piMsgVer, pbData)
			Case 6315 : oMsg = New MsgEurexETISubscribeResponse(piMsgVer, pbData)
			Case 6316 : oMsg = New MsgEurexETIUnsubscribe(piMsgVer, pbData)
			Case 6317 : oMsg = New MsgEurexETIUnsubscribeResponse(piMsgVer, pbData)
			Case 6318 : oMsg = New MsgEurexETIRetransmit(piMsgVer, pbData)
			Case 6319 : oMsg = New MsgEurexETIRetransmitResponse(piMsgVer, pbData)
			Case 6320 : oMsg = New MsgEurexETIRetransmitOrderQuote(piMsgVer, pbData)
			Case 6321 : oMsg = New MsgEurexETIRetransmitOrderQuoteResponse(piMsgVer, pbData)
			Case 6322 : oMsg = New MsgEurexETIReject(piMsgVer, pbData)
			Case 6323 : oMsg = New MsgEurexETICreateStrategy(piMsgVer, pbData)
			Case 6324 : oMsg = New MsgEurexETICreateStrategyResponse(piMsgVer, pbData)
			Case 6325 : oMsg = New MsgEurexETINewOrderSingle(piMsgVer, pbData)
			Case 6327 : oMsg = New MsgEurexETINewOrderMultiLeg(piMsgVer, pbData)
			Case 6375 : oMsg = New MsgEurexETINewOrderSingleOrMultileg(piMsgVer, pbData)
			Case 6328 : oMsg = New MsgEurexETINewOrderResponse(piMsgVer, pbData)
			Case 6330 : oMsg = New MsgEurexETIImmediateExecutionResponse(piMsgVer, pbData)
			Case 6331 : oMsg = New MsgEurexETIBookOrderExecution(piMsgVer, pbData)
			Case 6332 : oMsg = New MsgEurexETIReplaceOrderSingle(piMsgVer, pbData)
			Case 6334 : oMsg = New MsgEurexETIReplaceOrderMultiLeg(piMsgVer, pbData)
			Case 6376 : oMsg = New MsgEurexETIReplaceOrderSingleOrMultileg(piMsgVer, pbData)
			Case 6335 : oMsg = New MsgEurexETIReplaceOrderResponse(piMsgVer, pbData)
			Case 6337 : oMsg = New MsgEurexETICancelOrderSingle(piMsgVer, pbData)
			Case 6338 : oMsg = New MsgEurexETICancelOrderMultiLeg(piMsgVer, pbData)
			Case 6339 : oMsg = New MsgEurexETICancelOrderResponse(piMsgVer, pbData)
			Case 6341 : oMsg = New MsgEurexETICancelOrderNotification(piMsgVer, pbData)
			Case 6345 : oMsg = New MsgEurexETIOrderMassCancellationNotification(piMsgVer, pbData)
			Case 6346 : oMsg = New MsgEurexETIExtendedOrderInformation(piMsgVer, pbData)
			Case 6347 : oMsg = New MsgEurexETIQuoteRequest(piMsgVer, pbData)
			Case 6348 : oMsg = New MsgEurexETIQuoteRequestResponse(piMsgVer, pbData)
			Case 6364 : oMsg = New MsgEurexETITradeNotification(piMsgVer, pbData)
			Case 6365 : oMsg = New MsgEurexETITradeNotificationStatus(piMsgVer, pbData)
			Case 6366 : oMsg = New MsgEurexETIServiceAvailability(piMsgVer, pbData)
			Case 6367 : oMsg = New MsgEurexETINews(piMsgVer, pbData)
			Case 6368 : oMsg = New MsgEurexETITradingSessionEvent(piMsgVer, pbData)
			Case 6369 : oMsg = New MsgEurexETIEntitlementNotification(piMsgVer, pbData)
			Case 6370 : oMsg = New MsgEurexETIRiskNotification(piMsgVer, pbData)
			Case 6373 : oMsg = New MsgEurexETILegalNotification(piMsgVer, pbData)
			Case 6371 : oMsg = New MsgEurexETIMassCancellationEvent(piMsgVer, pbData)
			Case 6372 : oMsg = New MsgEurexETIGapFill(piMsgVer, pbData)

			'CMEMDP3
			Case 6500 : oMsg = New MsgFIXMarketDataIncremental_CMEMDP3(piMsgVer, pbData)
			Case 6501 : oMsg = New MsgFIXSecurityStatus_CMEMDP3(piMsgVer, pbData)
			Case 6502 : oMsg = New MsgFIXQuoteRequest_CMEMDP3(piMsgVer, pbData)
			Case 6503 : oMsg = New MsgFIXHeartbeat_CMEMDP3(piMsgVer, pbData)
			Case 6504 : oMsg = New MsgFIXMarketDataSnapshot_CMEMDP3(piMsgVer, pbData)
			Case 6505 : oMsg = New MsgFIXSecurityDefinition_CMEMDP3(piMsgVer, pbData)
			Case 6506 : oMsg = New MsgFIXTradingSessionList_CMEMDP3(piMsgVer, pbData)
			Case 6507 : oMsg = New MsgFIXEndOfSecurityDefinition_CMEMDP3(piMsgVer, pbData)
			Case 6508 : oMsg = New MsgFIXEndOfSnapshot_CMEMDP3(piMsgVer, pbData)

			'Optiq Exchange Data
			Case 6600 : oMsg = New MsgOptiqMDGStartOfDay(piMsgVer, pbData)
			Case 6601 : oMsg = New MsgOptiqMDGEndOfDay(piMsgVer, pbData)
			Case 6602 : oMsg = New MsgOptiqMDGHealthStatus(piMsgVer, pbData)
			Case 6604 : oMsg = New MsgOptiqMDGMarketUpdate(piMsgVer, pbData)
			Case 6603 : oMsg = New MsgOptiqMDGMarketStatusChange(piMsgVer, pbData)
			Case 6606 : oMsg = New MsgOptiqMDGPriceUpdate(piMsgVer, pbData)
			Case 6611 : oMsg = New MsgOptiqMDGExchange(piMsgVer, pbData)
			Case 6612 : oMsg = New MsgOptiqMDGStatistics(piMsgVer, pbData)
			Case 6607 : oMsg = New MsgOptiqMDGOutrightStandingData(piMsgVer, pbData)
			Case 6608 : oMsg = New MsgOptiqMDGStrategyStandingData(piMsgVer, pbData)
			Case 6609 : oMsg = New MsgOptiqMDGContractStandingData(piMsgVer, pbData)
			Case 6610 : oMsg = New MsgOptiqMDGStandingData(piMsgVer, pbData)
			Case 6613 : oMsg = New MsgOptiqMDGTradeRetransmissionStart(piMsgVer, pbData)
			Case 6614 : oMsg = New MsgOptiqMDGTradeRetransmissionEnd(piMsgVer, pbData)
			Case 6622 : oMsg = New MsgOptiqMDGTechnicalNotification(piMsgVer, pbData)
			Case 6615 : oMsg = New MsgOptiqMDGFullTradeInformation(piMsgVer, pbData)
			Case 6616 : oMsg = New MsgOptiqMDGStartOfSnapshot(piMsgVer, pbData)
			Case 6617 : oMsg = New MsgOptiqMDGEndOfSnapshot(piMsgVer, pbData)
			Case 6619 : oMsg = New MsgOptiqMDGRealTimeIndex(piMsgVer, pbData)
			Case 6620 : oMsg = New MsgOptiqMDGIndexSummary(piMsgVer, pbData)
			Case 6621 : oMsg = New MsgOptiqMDGTimeTable(piMsgVer, pbData)
			Case 6605 : oMsg = New MsgOptiqMDGOrderUpdate(piMsgVer, pbData)


			'CFE PITCH
			Case 7000 : oMsg = New MsgCFEPITCHSpinOutgoingMessage(piMsgVer, pbData)
			Case 7001 : oMsg = New MsgCFEPITCHLogin(piMsgVer, pbData)
			Case 7002 : oMsg = New MsgCFEPitchLoginResponse(piMsgVer, pbData)
			Case 7003 : oMsg = New MsgCFEPITCHGapRequest(piMsgVer, pbData)
			Case 7004 : oMsg = New MsgCFEPITCHGapResponse(piMsgVer, pbData)
			Case 7005 : oMsg = New MsgCFEPITCHSpinImageAvailable(piMsgVer, pbData)
			Case 7006 : oMsg = New MsgCFEPITCHSpinRequest(piMsgVer, pbData)
			Case 7007 : oMsg = New MsgCFEPITCHSpinResponse(piMsgVer, pbData)
			Case 7008 : oMsg = New MsgCFEPITCHSpinFinished(piMsgVer, pbData)
			Case 7020 : oMsg = New MsgCFEPITCHTime(piMsgVer, pbData)
			Case 7021 : oMsg = New MsgCFEPITCHAddOrderLong(piMsgVer, pbData)
			Case 7022 : oMsg = New MsgCFEPITCHAddOrderShort(piMsgVer, pbData)
			Case 7023 : oMsg = New MsgCFEPITCHOrderExecuted(piMsgVer, pbData)
			Case 7024 : oMsg = New MsgCFEPITCHOrderExecutedAtPriceSize(piMsgVer, pbData)
			Case 7025 : oMsg = New MsgCFEPITCHReduceSizeLong(piMsgVer, pbData)
			Case 7026 : oMsg = New MsgCFEPITCHReduceSizeShort(piMsgVer, pbData)
			Case 7027 : oMsg = New MsgCFEPITCHModifyOrderLong(piMsgVer, pbData)
			Case 7028 : oMsg = New MsgCFEPITCHModifyOrderShort(piMsgVer, pbData)
			Case 7029 : oMsg = New MsgCFEPITCHDeleteOrder(piMsgVer, pbData)
			Case 7030 : oMsg = New MsgCFEPITCHTradeLong(piMsgVer, pbData)
			Case 7031 : oMsg = New MsgCFEPITCHTradeShort(piMsgVer, pbData)
			Case 7032 : oMsg = New MsgCFEPITCHTradeBreak(piMsgVer, pbData)
			Case 7033 : oMsg = New MsgCFEPITCHEndOfSession(piMsgVer, pbData)
			Case 7034 : oMsg = New MsgCFEPITCHTradingStatus(piMsgVer, pbData)
			Case 7035 : oMsg = New MsgCFEPITCHUnitClear(piMsgVer, pbData)
			Case 7036 : oMsg = New MsgCFEPITCHTimeReference(piMsgVer, pbData)
			Case 7037 : oMsg = New MsgCFEPITCHSettlement(piMsgVer, pbData)
			Case 7038 : oMsg = New MsgCFEPITCHEndOfDaySummary(piMsgVer, pbData)
			Case 7039 : oMsg = New MsgCFEPITCHFuturesInstrumentDefinition(piMsgVer, pbData)
			Case 7040 : oMsg = New MsgCFEPITCHTransactionBegin(piMsgVer, pbData)
			Case 7041 : oMsg = New MsgCFEPITCHTransactionEnd(piMsgVer, pbData)
			Case 7042 : oMsg = New MsgCFEPITCHPriceLimits(piMsgVer, pbData)
			Case 7043 : oMsg = New MsgCFEPITCHFuturesVarianceSymbolMapping(piMsgVer, pbData)
			Case 7044 : oMsg = New MsgCFEPITCHOpenInterest(piMsgVer, pbData)

			'MIAX Onyx
#If NET8_0_OR_GREATER Then ' the MIAX Onyx messages are built for .NET 8 only
			' These cases compile only when NET8_0_OR_GREATER is defined; on other targets, 7100
			' to 7113 fall through to Case Else and return Nothing.
			Case 7100 : oMsg = New MIAXOnyxAppV1.MsgMIAXOnyxSimpleInstrumentDefinition(piMsgVer, pbData)
			Case 7101 : oMsg = New MIAXOnyxAppV1.MsgMIAXOnyxComplexInstrumentDefinition(piMsgVer, pbData)
			Case 7102 : oMsg = New MIAXOnyxAppV1.MsgMIAXOnyxSystemState(piMsgVer, pbData)
			Case 7103 : oMsg = New MIAXOnyxAppV1.MsgMIAXOnyxInstrumentTradingStatusNotification(piMsgVer, pbData)
			Case 7104 : oMsg = New MIAXOnyxAppV1.MsgMIAXOnyxAnticipatedOpeningPrice(piMsgVer, pbData)
			Case 7105 : oMsg = New MIAXOnyxAppV1.MsgMIAXOnyxSettlementPriceUpdate(piMsgVer, pbData)
			Case 7106 : oMsg = New MIAXOnyxAppV1.MsgMIAXOnyxOpenInterestUpdate(piMsgVer, pbData)
			Case 7107 : oMsg = New MIAXOnyxAppV1.MsgMIAXOnyxTotalVolumeUpdate(piMsgVer, pbData)
			Case 7108 : oMsg = New MIAXOnyxAppV1.MsgMIAXOnyxInstrumentClear(piMsgVer, pbData)
			Case 7109 : oMsg = New MIAXOnyxAppV1.MsgMIAXOnyxAddOrder(piMsgVer, pbData)
			Case 7110 : oMsg = New MIAXOnyxAppV1.MsgMIAXOnyxModifyOrder(piMsgVer, pbData)
			Case 7111 : oMsg = New MIAXOnyxAppV1.MsgMIAXOnyxDeleteOrder(piMsgVer, pbData)
			Case 7112 : oMsg = New MIAXOnyxAppV1.MsgMIAXOnyxOrderExecution(piMsgVer, pbData)
			Case 7113 : oMsg = New MIAXOnyxAppV1.MsgMIAXOnyxTradeCancel(piMsgVer, pbData)
#End If

			Case 8000 : oMsg = New MsgRTDConnection(piMsgVer, pbData)
      Case 8001 : oMsg = New MsgRTDAccountNotify(piMsgVer, pbData)
      Case 8002 : oMsg = New MsgRTDNotification(piMsgVer, pbData)

      'RTD Market Messages
      Case 8003 : oMsg = New MsgRTDMarketDetailsRequest(piMsgVer, pbData)
      Case 8004 : oMsg = New MsgRTDMarketDetailsResponse(piMsgVer, pbData)
      Case 8005 : oMsg = New MsgRTDMarketDetails(piMsgVer, pbData)
      Case 8025 : oMsg = New MsgRTDMarketDetails2(piMsgVer, pbData)
      Case 8006 : oMsg = New MsgRTDMarketDepthSubscribe(piMsgVer, pbData)
      Case 8007 : oMsg = New MsgRTDMarketDepth(piMsgVer, pbData)
      Case 8008 : oMsg = New MsgRTDMarketRemove(piMsgVer, pbData)

      'RTD Account Messages
      Case 8009 : oMsg = New MsgRTDAccountDetailsRequest(piMsgVer, pbData)
      Case 8010 : oMsg = New MsgRTDAccountDetailsResponse(piMsgVer, pbData)
      Case 8011 : oMsg = New MsgRTDAccountDetails(piMsgVer, pbData)
      Case 8012 : oMsg = New MsgRTDAccountSubscribe(piMsgVer, pbData)
      Case 8013 : oMsg = New MsgRTDAccountUpdate(piMsgVer, pbData)
      Case 8014 : oMsg = New MsgRTDAccountRemove(piMsgVer, pbData)
      Case 8015 : oMsg = New MsgRTDPositionUpdate(piMsgVer, pbData)

      'RTD Market and Settlement
      Case 8016 : oMsg = New MsgRTDMarketIdent(piMsgVer, pbData)
      Case 8018 : oMsg = New MsgRTDMarketSettlement(piMsgVer, pbData)
      Case 8017 : oMsg = New MsgRTDMarketHighLow(piMsgVer, pbData)

      'LME Source Direct Messages
      Case 9000 : oMsg = New MsgLMESourceRetransmissionMessageWrapper(piMsgVer, pbData)
      Case 9100 : oMsg = New MsgLMESourceSequenceReset(piMsgVer, pbData)
      Case 9101 : oMsg = New MsgLMESourceLogon(piMsgVer, pbData)
      Case 9102 : oMsg = New MsgLMESourceLogonResponse(piMsgVer, pbData)

      Case 9105 : oMsg = New MsgLMESourceDisasterRecoverySignal(piMsgVer, pbData)
      Case 9201 : oMsg = New MsgLMESourceRetransmissionRequest(piMsgVer, pbData)
      Case 9202 : oMsg = New MsgLMESourceRetransmissionResponse(piMsgVer, pbData)
      Case 9203 : oMsg = New MsgLMESourceRefreshComplete(piMsgVer, pbData)
      Case 9300 : oMsg = New MsgLMESourceInstrumentDefinition(piMsgVer, pbData)
      Case 9301 : oMsg = New MsgLMESourceSecurityDefinition(piMsgVer, pbData)
      Case 9302 : oMsg = New MsgLMESourceComboLegDefinition(piMsgVer, pbData)
      Case 9303 : oMsg = New MsgLMESourceStrikePriceTableDefinition(piMsgVer, pbData)
      Case 9310 : oMsg = New MsgLMESourceSecurityStatus(piMsgVer, pbData)
      Case 9353 : oMsg = New MsgLMESourceAggregateOrderBookUpdate(piMsgVer, pbData)
      Case 9355 : oMsg = New MsgLMESourceTopOfBook(piMsgVer, pbData)
      Case 9350 : oMsg = New MsgLMESourceTrade(piMsgVer, pbData)
      Case 9351 : oMsg = New MsgLMESourceEODTradeStatistic(piMsgVer, pbData)
      Case 9352 : oMsg = New MsgLMESourceTradeStatistic(piMsgVer, pbData)
      Case 9360 : oMsg = New MsgLMESourceNews(piMsgVer, pbData)
      Case 9361 : oMsg = New MsgLMESourceAsianReference(piMsgVer, pbData)
      Case 9362 : oMsg = New MsgLMESourceHeartbeat(piMsgVer, pbData)

      'AT connection authentication token
      Case 10000 : oMsg = New MsgAuthenticationTokenRequest(piMsgVer, pbData)
      Case 10001 : oMsg = New MsgAuthenticationTokenResponse(piMsgVer, pbData)

      'SignalR
      Case 11000 : oMsg = New MsgSignalRConnection(piMsgVer, pbData)
      Case 11002 : oMsg = New MsgSignalRHeartbeat(piMsgVer, pbData)
      Case 11001 : oMsg = New MsgSignalRDisconnection(piMsgVer, pbData)

      'CME iLink
      Case 12000 : oMsg = New MsgCMEiLink3Message(piMsgVer, pbData)

      'Network Monitoring
      Case 12100 : oMsg = New MsgNetworkMonitorBeacon(piMsgVer, pbData)
      Case 12101 : oMsg = New MsgNetworkMonitorTimingResponse(piMsgVer, pbData)

      'Account Profit protocol
      Case 140 : oMsg = New MsgAccountProfit(piMsgVer, pbData)
      Case 139 : oMsg = New MsgAccountPositionProfit(piMsgVer, pbData)
      Case 138 : oMsg = New MsgAccountProfitSubscribe(piMsgVer, pbData)

      'RTD Exchange Messages
      Case 8019 : oMsg = New MsgRTDExchangeList(piMsgVer, pbData)
      Case 8020 : oMsg = New MsgRTDExchangeListRequest(piMsgVer, pbData)
      Case 8021 : oMsg = New MsgRTDContractList(piMsgVer, pbData)
      Case 8022 : oMsg = New MsgRTDContractListRequest(piMsgVer, pbData)
      Case 8023 : oMsg = New MsgRTDMarketList(piMsgVer, pbData)
      Case 8024 : oMsg = New MsgRTDMarketListRequest(piMsgVer, pbData)

      'MIAX Session
      Case 7200 : oMsg = New MIAXOnyxAppV1.MsgMIAXSesMLoginRequest(piMsgVer, pbData)
      Case 7201 : oMsg = New MIAXOnyxAppV1.MsgMIAXSesMLoginResponse(piMsgVer, pbData)
      Case 7202 : oMsg = New MIAXOnyxAppV1.MsgMIAXSesMSynchronizationComplete(piMsgVer, pbData)
      Case 7203 : oMsg = New MIAXOnyxAppV1.MsgMIAXSesMRetransmissionRequest(piMsgVer, pbData)
      Case 7204 : oMsg = New MIAXOnyxAppV1.MsgMIAXSesMLogoutRequest(piMsgVer, pbData)
      Case 7205 : oMsg = New MIAXOnyxAppV1.MsgMIAXSesMGoodBye(piMsgVer, pbData)
      Case 7206 : oMsg = New MIAXOnyxAppV1.MsgMIAXSesMEndOfSession(piMsgVer, pbData)
      Case 7207 : oMsg = New MIAXOnyxAppV1.MsgMIAXSesMServerHeartbeat(piMsgVer, pbData)
      Case 7208 : oMsg = New MIAXOnyxAppV1.MsgMIAXSesMClientHeartbeat(piMsgVer, pbData)

      Case 7150 : oMsg = New MIAXOnyxAppV1.MsgMIAXOnyxRefreshRequest(piMsgVer, pbData)
      Case 7151 : oMsg = New MIAXOnyxAppV1.MsgMIAXRefreshResponse(piMsgVer, pbData)
      Case 7152 : oMsg = New MIAXOnyxAppV1.MsgMIAXEndOfRefresh(piMsgVer, pbData)

      Case 144 : oMsg = New MsgAccountServerMaintenanceMode(piMsgVer, pbData)

      ' Unknown numbers end here, including any whose case is compiled out: the number goes to the
      ' trace and Nothing comes back instead of an exception.
      Case Else : Trace.WriteLine("Message::GetMessageFromMessageType Unrecognised message type: " & piMsgType, "Error") : Return Nothing
    End Select
    Return oMsg
  End Function
#End Region

#Region " Enum: IntSize "
  ''' <summary>
  ''' Widths in bytes for the fixed-size integer forms; because the enum values equal the byte
  ''' counts, comparing them numerically picks the wider form.
  ''' </summary>
  Protected Enum IntSize
    [Byte] = 1
    [Short] = 2
    [Int] = 4
    [Long] = 8
  End Enum
  ''' <summary>
  ''' Smallest width that holds the value; it never returns Long, since any Int32 fits four bytes.
  ''' For example, 100 gives Byte, 200 gives Short and 40000 gives Int.
  ''' </summary>
  Protected Shared Function GetIntSize(ByVal piData As Int32) As IntSize
    If (piData <= mciByteMaxValue) AndAlso (piData >= mciByteMinValue) Then
      Return IntSize.Byte
    ElseIf (piData <= Int16.MaxValue) AndAlso (piData >= Int16.MinValue) Then
      Return IntSize.Short
    Else
      Return IntSize.Int
    End If
  End Function
  ''' <summary>
  ''' Same ladder for Int64, with a Long step at the top: 3000000000 exceeds Int32 and gives Long.
  ''' </summary>
  Protected Shared Function GetLongSize(ByVal plData As Int64) As IntSize
    If (plData <= mciByteMaxValue) AndAlso (plData >= mciByteMinValue) Then
      Return IntSize.Byte
    ElseIf (plData <= Int16.MaxValue) AndAlso (plData >= Int16.MinValue) Then
      Return IntSize.Short
    ElseIf (plData <= Int32.MaxValue) AndAlso (plData >= Int32.MinValue) Then
      Return IntSize.Int
    Else
      Return IntSize.Long
    End If
  End Function
  ''' <summary>
  ''' Widens a running size to cover one more value, so a caller can fold it over a set of values
  ''' and end with a width that fits them all. GetMaxIntSize(300, Byte) gives Short, and
  ''' GetMaxIntSize(5, Int) keeps Int.
  ''' </summary>
  Protected Shared Function GetMaxIntSize(ByVal piData As Int32, ByVal penSize As IntSize) As IntSize
    Return CType(Math.Max(Convert.ToInt32(GetIntSize(piData)), Convert.ToInt32(penSize)), IntSize)
  End Function
  ''' <summary>
  ''' Int64 counterpart; GetMaxLongSize(5000000000, Short) gives Long.
  ''' </summary>
  Protected Shared Function GetMaxLongSize(ByVal plData As Int64, ByVal penSize As IntSize) As IntSize
    Return CType(Math.Max(Convert.ToInt32(GetLongSize(plData)), Convert.ToInt32(penSize)), IntSize)
  End Function
#End Region

#Region " Write/Read "
  ''' <summary>
  ''' VB converts True to -1 and False to 0, so adding 1 stores True as byte 0 and False as byte 1.
  ''' </summary>
  Protected Shared Sub WriteBoolean(ByVal poWriter As BinaryWriter, ByVal pbBool As Boolean)
    poWriter.Write(CType(CInt(pbBool) + 1, Byte))
  End Sub
  ''' <summary>
  ''' Reverses WriteBoolean: byte 0 gives -1 and so True, and byte 1 gives 0 and so False; any other
  ''' byte, such as 2, reads as True.
  ''' </summary>
  Protected Shared Function ReadBoolean(ByVal poReader As BinaryReader) As Boolean
    Return (Convert.ToInt32(poReader.ReadByte()) - 1) <> 0
  End Function

#Region " Compressed "
  ''' <summary>
  ''' Writes in the width the caller picked, with no width marker, so the reader must pass the same
  ''' IntSize for this field.
  ''' </summary>
  Protected Shared Sub WriteInt(ByVal poWriter As BinaryWriter, ByVal piData As Int32, ByVal penSize As IntSize)
    Try
      Select Case (penSize)
        ' Offset single-byte form: values -128 to 127 become 0 to 255. A value of 200 becomes 328,
        ' which does not fit a Byte, so VB's checked conversion throws OverflowException.
        Case IntSize.Byte : poWriter.Write(CType((piData + mciByteOffset), Byte))
        Case IntSize.Short : poWriter.Write(CType(piData, Short))
        Case IntSize.Int : poWriter.Write(piData)
        Case IntSize.Long : poWriter.Write(Convert.ToInt64(piData))
      End Select
    Catch oEx As OverflowException
      ' An out-of-range value for the chosen width is traced with both the value and the width,
      ' then rethrown to the caller.
      Trace.WriteLine(String.Format("Message::WriteInt OverflowException writing {0} into {1}", piData, penSize.ToString), "Error")
      Throw oEx
    End Try
  End Sub
  ''' <summary>
  ''' Reads exactly the width given, so it must match the width WriteInt used for this field; an
  ''' IntSize outside the four members matches no case and returns 0.
  ''' </summary>
  Protected Shared Function ReadInt(ByVal poReader As BinaryReader, ByVal penSize As IntSize) As Int32
    Select Case (penSize)
      Case IntSize.Byte : Return Convert.ToInt32(poReader.ReadByte) - mciByteOffset
      Case IntSize.Short : Return Convert.ToInt32(poReader.ReadInt16)
      Case IntSize.Int : Return Convert.ToInt32(poReader.ReadInt32)
      ' An eight-byte value outside the Int32 range makes Convert.ToInt32 throw OverflowException.
      Case IntSize.Long : Return Convert.ToInt32(poReader.ReadInt64)
    End Select
  End Function
  ''' <summary>
  ''' Int64 counterpart of WriteInt, with the same offset rule for Byte; it has no catch, so an
  ''' overflow reaches the caller without a trace entry.
  ''' </summary>
  Protected Shared Sub WriteLong(ByVal poWriter As BinaryWriter, ByVal plData As Int64, ByVal penSize As IntSize)
    Select Case (penSize)
      Case IntSize.Byte : poWriter.Write(CType((plData + mciByteOffset), Byte))
      Case IntSize.Short : poWriter.Write(CType(plData, Short))
      Case IntSize.Int : poWriter.Write(Convert.ToInt32(plData))
      Case IntSize.Long : poWriter.Write(plData)
    End Select
  End Sub
  ''' <summary>
  ''' Matches WriteLong width for width; the byte form subtracts the same 128 offset.
  ''' </summary>
  Protected Shared Function ReadLong(ByVal poReader As BinaryReader, ByVal penSize As IntSize) As Int64
    Select Case (penSize)
      Case IntSize.Byte : Return Convert.ToInt64(poReader.ReadByte) - mciByteOffset
      Case IntSize.Short : Return Convert.ToInt64(poReader.ReadInt16)
      Case IntSize.Int : Return Convert.ToInt64(poReader.ReadInt32)
      Case IntSize.Long : Return Convert.ToInt64(poReader.ReadInt64)
    End Select
  End Function
#End Region

#Region " Strings "
  ''' <summary>
  ''' Short string layout: one length byte, then the UTF-8 bytes; Nothing is written like an empty
  ''' string, as a single zero byte.
  ''' </summary>
  Protected Shared Sub WriteShortString(ByVal poWriter As BinaryWriter, psData As String)
    psData = IfNull(psData)
    Dim abData() As Byte = System.Text.Encoding.UTF8.GetBytes(psData)
    ' The cap applies to encoded bytes, not characters: a 300-byte string is written with length
    ' 255, and its last 45 bytes are dropped.
    Dim iLength As Int32 = Math.Min(abData.Length, Byte.MaxValue)
    poWriter.Write(CType(iLength, Byte))
    If (iLength > 0) Then
      poWriter.Write(abData, 0, iLength)
    End If
  End Sub
  ''' <summary>
  ''' Reads the length byte and that many bytes; a zero length gives an empty string, so Nothing and
  ''' empty both come back as empty.
  ''' </summary>
  Protected Shared Function ReadShortString(ByVal poReader As BinaryReader) As String
    Dim iLength As Int32 = poReader.ReadByte()
    If (iLength > 0) Then
      Dim abData() As Byte = poReader.ReadBytes(iLength)
      Return System.Text.Encoding.UTF8.GetString(abData)
    Else
      Return ""
    End If
  End Function

  ''' <summary>
  ''' Medium string layout: a two-byte unsigned length, then the UTF-8 bytes, capped at 65535 bytes
  ''' in the same way as the short form.
  ''' </summary>
  Protected Shared Sub WriteMediumString(ByVal poWriter As BinaryWriter, psData As String)
    psData = IfNull(psData)
    Dim abData() As Byte = System.Text.Encoding.UTF8.GetBytes(psData)
    Dim iLength As Int32 = Math.Min(abData.Length, UInt16.MaxValue)
    poWriter.Write(Convert.ToUInt16(iLength))
    If (iLength > 0) Then
      poWriter.Write(abData, 0, iLength)
    End If
  End Sub
  ''' <summary>
  ''' Mirror of WriteMediumString; a zero length returns an empty string.
  ''' </summary>
  Protected Shared Function ReadMediumString(ByVal poReader As BinaryReader) As String
    Dim iLength As Int32 = poReader.ReadUInt16()
    If (iLength > 0) Then
      Dim abData() As Byte = poReader.ReadBytes(iLength)
      Return System.Text.Encoding.UTF8.GetString(abData)
    Else
      Return ""
    End If
  End Function

  ''' <summary>
  ''' Long string layout: a four-byte unsigned length with no cap, then the UTF-8 bytes.
  ''' </summary>
  Protected Shared Sub WriteString(ByVal poWriter As BinaryWriter, psData As String)
    psData = IfNull(psData)
    Dim abData() As Byte = System.Text.Encoding.UTF8.GetBytes(psData)
    Dim iLength As Int32 = abData.Length
    poWriter.Write(Convert.ToUInt32(iLength))
    If (iLength > 0) Then
      poWriter.Write(abData, 0, iLength)
    End If
  End Sub
  ''' <summary>
  ''' Mirror of WriteString; the length is checked against the rest of the stream before the bytes
  ''' are read.
  ''' </summary>
  Protected Shared Function ReadString(ByVal poReader As BinaryReader) As String
    ' A stored length above Int32.MaxValue makes Convert.ToInt32 throw OverflowException before
    ' anything else is read.
    Dim iLength As Int32 = Convert.ToInt32(poReader.ReadUInt32())
    If (iLength > 0) Then
      ' Rejects a length larger than what is left in a seekable stream, so a corrupt length throws
      ' EndOfStreamException instead of ReadBytes returning fewer bytes.
      EnsureAvailable(poReader, iLength)
      Dim abData() As Byte = poReader.ReadBytes(iLength)
      Return System.Text.Encoding.UTF8.GetString(abData)
    Else
      Return ""
    End If
  End Function
#End Region

#Region " String Dictionary "
  ''' <summary>
  ''' Layout: an EncodingUtil 7-bit count, then the key and value of each pair in BinaryWriter's own
  ''' length-prefixed string format; Nothing is written as a count of 0.
  ''' </summary>
  Protected Shared Sub WriteStringDictionary(ByVal poWriter As BinaryWriter, ByVal poData As Dictionary(Of String, String))
    If poData Is Nothing Then
      EncodingUtil.Encode7BitInt(0, poWriter)
      Return
    End If
    EncodingUtil.Encode7BitInt(poData.Count, poWriter)
    For Each oItem As KeyValuePair(Of String, String) In poData
      ' BinaryWriter.Write(String) adds its own length prefix, so this format differs from the
      ' short, medium and long string helpers above and must be read with BinaryReader.ReadString.
      poWriter.Write(oItem.Key)
      poWriter.Write(oItem.Value)
    Next
  End Sub
  ''' <summary>
  ''' Always returns a dictionary: a count of 0, whether written from an empty dictionary or from
  ''' Nothing, reads back as an empty one.
  ''' </summary>
  Protected Shared Function ReadStringDictionary(ByVal poReader As BinaryReader) As Dictionary(Of String, String)
    Dim oData As New Dictionary(Of String, String)
    ' The count is turned into the loop's upper bound: a count of 3 gives bounds 0 to 2, and a
    ' count of 0 gives 0 to -1, so the loop body never runs.
    Dim iCount As Int32 = EncodingUtil.Decode7BitInt(poReader) - 1
    For i = 0 To iCount
      Dim sKey As String = poReader.ReadString()
      Dim sValue As String = poReader.ReadString
      ' Dictionary.Add throws ArgumentException on a repeated key, so data with duplicate keys
      ' fails to read.
      oData.Add(sKey, sValue)
    Next
    Return oData
  End Function

#End Region

  ''' <summary>
  ''' Swaps Nothing for the alternate, which is empty by default, and returns any other string as it
  ''' is; the string writers use it so that Nothing never reaches Encoding.GetBytes.
  ''' </summary>
  Protected Shared Function IfNull(psText As String, Optional psNullAlternate As String = "") As String
    If (psText Is Nothing) Then
      Return psNullAlternate
    Else
      Return psText
    End If
  End Function
#Region " Encodings "
  ''' <summary>
  ''' Thin wrappers over EncodingUtil, so subclasses call one set of names; each Write must be
  ''' paired with the Read of the same name.
  ''' </summary>
  Protected Shared Sub Write7BitInt(ByVal poWriter As BinaryWriter, ByVal piValue As Int32)
    EncodingUtil.Encode7BitInt(piValue, poWriter)
  End Sub
  Protected Shared Function Read7BitInt(ByVal poReader As BinaryReader) As Int32
    Return EncodingUtil.Decode7BitInt(poReader)
  End Function

  ''' <summary>
  ''' Nullable variants: EncodingUtil decides how Nothing is encoded, so a value written with
  ''' Write7BitIntN must be read with Read7BitIntN, not Read7BitInt.
  ''' </summary>
  Protected Shared Sub Write7BitIntN(ByVal poWriter As BinaryWriter, ByVal piValue As Int32?)
    EncodingUtil.Encode7BitIntN(piValue, poWriter)
  End Sub
  Protected Shared Function Read7BitIntN(ByVal poReader As BinaryReader) As Int32?
    Return EncodingUtil.Decode7BitIntN(poReader)
  End Function

  ''' <summary>
  ''' Int64 and UInt64 versions delegate to EncodingUtil in the same way, with the same pairing
  ''' rule.
  ''' </summary>
  Protected Shared Sub Write7BitLong(ByVal poWriter As BinaryWriter, ByVal piValue As Int64)
    EncodingUtil.Encode7BitLong(piValue, poWriter)
  End Sub
  Protected Shared Function Read7BitLong(ByVal poReader As BinaryReader) As Int64
    Return EncodingUtil.Decode7BitLong(poReader)
  End Function
  Protected Shared Sub Write7BitULong(ByVal poWriter As BinaryWriter, ByVal piValue As UInt64)
    EncodingUtil.Encode7BitULong(piValue, poWriter)
  End Sub
  Protected Shared Function Read7BitULong(ByVal poReader As BinaryReader) As UInt64
    Return EncodingUtil.Decode7BitULong(poReader)
  End Function


  ''' <summary>
  ''' Decimal and nullable decimal values pass straight to EncodingUtil's decimal encoders.
  ''' </summary>
  Protected Shared Sub Write7BitDecimal(ByVal poWriter As BinaryWriter, ByVal piValue As Decimal)
    EncodingUtil.EncodeDecimal(piValue, poWriter)
  End Sub
  Protected Shared Function Read7BitDecimal(ByVal poReader As BinaryReader) As Decimal
    Return EncodingUtil.DecodeDecimal(poReader)
  End Function
  Protected Shared Sub Write7BitDecimalN(ByVal poWriter As BinaryWriter, ByVal piValue As Decimal?)
    EncodingUtil.EncodeDecimalN(piValue, poWriter)
  End Sub
  Protected Shared Function Read7BitDecimalN(ByVal poReader As BinaryReader) As Decimal?
    Return EncodingUtil.DecodeDecimalN(poReader)
  End Function

  ''' <summary>
  ''' Price values use EncodingUtil's price encoders; this differs from WritePrice further down,
  ''' which stores text.
  ''' </summary>
  Protected Shared Sub Write7BitPrice(ByVal poWriter As BinaryWriter, ByVal piValue As Price)
    EncodingUtil.EncodePrice(piValue, poWriter)
  End Sub
  Protected Shared Function Read7BitPrice(ByVal poReader As BinaryReader) As Price
    Return EncodingUtil.DecodePrice(poReader)
  End Function
  Protected Shared Sub Write7BitPriceN(ByVal poWriter As BinaryWriter, ByVal piValue As Price?)
    EncodingUtil.EncodePriceN(piValue, poWriter)
  End Sub
  Protected Shared Function Read7BitPriceN(ByVal poReader As BinaryReader) As Price?
    Return EncodingUtil.DecodePriceN(poReader)
  End Function

  ''' <summary>
  ''' Stores only the tick count, so DateTimeKind is not kept: the reader gets a DateTime of kind
  ''' Unspecified.
  ''' </summary>
  Protected Shared Sub Write7BitDatetime(ByVal poWriter As BinaryWriter, ByVal piValue As DateTime)
    EncodingUtil.Encode7BitLong(piValue.Ticks, poWriter)
  End Sub
  Protected Shared Function Read7BitDatetime(ByVal poReader As BinaryReader) As DateTime
    Return New DateTime(EncodingUtil.Decode7BitLong(poReader))
  End Function

  ''' <summary>
  ''' Delta form: writes the value's ticks minus the reference's ticks. A value one second after the
  ''' reference is stored as 10000000 ticks, and a value before it gives a negative delta.
  ''' </summary>
  Protected Shared Sub Write7BitDatetime(ByVal poWriter As BinaryWriter, ByVal pValue As DateTime, ByVal pRef As DateTime)
    EncodingUtil.Encode7BitLong(pValue.Ticks - pRef.Ticks, poWriter)
  End Sub
  ''' <summary>
  ''' Adds the delta back to the reference, so the reader must supply the same reference the writer
  ''' used, or every time shifts by the difference.
  ''' </summary>
  Protected Shared Function Read7BitDatetime(ByVal poReader As BinaryReader, ByVal pRef As DateTime) As DateTime
    Return New DateTime(EncodingUtil.Decode7BitLong(poReader) + pRef.Ticks)
  End Function
#End Region

#Region " Arrays "
#Region " Int Arrays "
  ''' <summary>
  ''' Layout: a 7-bit count, then each element 7-bit encoded; Nothing is written as a count of 0 and
  ''' so reads back as an empty array, not Nothing.
  ''' </summary>
  Protected Shared Sub WriteIntArray(ByVal poWriter As BinaryWriter, ByVal parrValues() As Int32)
    If parrValues Is Nothing Then
      EncodingUtil.Encode7BitInt(0, poWriter)
      Return
    End If
    EncodingUtil.Encode7BitInt(parrValues.Length, poWriter)
    For i = 0 To parrValues.Length - 1
      EncodingUtil.Encode7BitInt(parrValues(i), poWriter)
    Next
  End Sub
  ''' <summary>
  ''' Reads the count, checks it against the remaining bytes before allocating, then decodes that
  ''' many elements.
  ''' </summary>
  Protected Shared Function ReadIntArray(ByVal poReader As BinaryReader) As Int32()
    Dim iCount As Int32 = EncodingUtil.Decode7BitInt(poReader)
    'Each encoded value takes at least one byte
    EnsureAvailable(poReader, iCount)
    ' With a count of 0 the bounds are 0 to -1, which VB creates as an empty array.
    Dim arr(iCount - 1) As Int32
    For i = 0 To iCount - 1
      arr(i) = EncodingUtil.Decode7BitInt(poReader)
    Next
    Return arr
  End Function
#End Region
#End Region

  ''' <summary>
  ''' Guard for length fields read from the data: a negative count always throws, and on a seekable
  ''' stream so does a count larger than the bytes left; on a stream that cannot seek, only the sign
  ''' is checked.
  ''' </summary>
  Private Shared Sub EnsureAvailable(ByVal poReader As BinaryReader, ByVal piCount As Int32)
    Dim oStream As Stream = poReader.BaseStream
    ' Example: at Position 90 of a 100-byte stream, 10 bytes are left, so a count of 11 throws and
    ' a count of 10 passes.
    If (piCount < 0) OrElse (oStream.CanSeek AndAlso piCount > oStream.Length - oStream.Position) Then
      Throw New EndOfStreamException($"Message::EnsureAvailable Length {piCount} exceeds the remaining data")
    End If
  End Sub

  ''' <summary>
  ''' Stored as the value's invariant text in a short string, so it shares the 255-byte limit.
  ''' </summary>
  Protected Shared Sub WritePercentOrNumber(ByVal poWriter As BinaryWriter, pData As PercentOrNumber)
    WriteShortString(poWriter, pData.ToInvariant)
  End Sub
  Protected Shared Function ReadPercentOrNumber(ByVal poReader As BinaryReader) As PercentOrNumber
    Return PercentOrNumber.FromInvariant(ReadShortString(poReader))
  End Function

  ''' <summary>
  ''' Text form of a nullable Price: written with Price.ToInvariant and read back through
  ''' Price.FromInvariant, and Price decides how Nothing is rendered.
  ''' </summary>
  Protected Shared Sub WritePrice(ByVal poWriter As BinaryWriter, ByVal pData As Price?)
    WriteShortString(poWriter, Price.ToInvariant(pData))
  End Sub
  Protected Shared Function ReadPrice(ByVal poReader As BinaryReader) As Price?
    Return Price.FromInvariant(ReadShortString(poReader))
  End Function

#Region " Volatility "
  ''' <summary>
  ''' Two-byte fixed-point form: the value is multiplied by 10000 and rounded by Convert.ToUInt16,
  ''' so 0.25 is stored as 2500. Nothing is stored as 0, and a value that rounds outside 0 to 65535
  ''' makes Convert.ToUInt16 throw OverflowException.
  ''' </summary>
  Protected Shared Sub WriteVolatility(ByVal poWriter As BinaryWriter, ByVal pData As Double?)
    If pData.HasValue Then
      Dim iValue As UInt16 = Convert.ToUInt16(pData.Value * 10000)
      poWriter.Write(iValue)
    Else
      poWriter.Write(Convert.ToUInt16(0))
    End If
  End Sub
  ''' <summary>
  ''' Zero always reads as Nothing, so a stored volatility of 0, or one small enough to round to 0,
  ''' comes back as Nothing rather than 0; 2500 reads as 0.25.
  ''' </summary>
  Protected Shared Function ReadVolatility(ByVal poReader As BinaryReader) As Double?
    Dim iValue As Int32 = poReader.ReadUInt16()
    If (iValue = 0) Then
      Return Nothing
    Else
      Return Convert.ToDouble(iValue) / 10000
    End If
  End Function
#End Region

  ''' <summary>
  ''' Layout: a flag byte, 1 when an eight-byte double follows and 0 for Nothing.
  ''' </summary>
  Protected Shared Sub WriteDoubleN(ByVal poWriter As BinaryWriter, ByVal pData As Double?)
    If pData.HasValue Then
      poWriter.Write(CByte(1))
      poWriter.Write(pData.Value)
    Else
      poWriter.Write(CByte(0))
    End If
  End Sub
  ''' <summary>
  ''' Any non-zero flag byte counts as present, and eight bytes are then read.
  ''' </summary>
  Protected Shared Function ReadDoubleN(ByVal poReader As BinaryReader) As Double?
    If poReader.ReadByte() <> 0 Then
      Return poReader.ReadDouble()
    Else
      Return Nothing
    End If
  End Function

#Region " VTT "
  ''' <summary>
  ''' Frequent strings are sent as single 7-bit codes 0 to 6, and anything else as code 7 followed
  ''' by a short string. VB treats Nothing as equal to the empty string, so Nothing is sent as code
  ''' 0 and reads back as empty.
  ''' </summary>
  Protected Shared Sub WriteVTT(ByVal poWriter As BinaryWriter, psVTT As String)
    Select Case (psVTT)
      Case "" : Write7BitInt(poWriter, 0)
      Case "5;P<-500=25;P>500=25;" : Write7BitInt(poWriter, 1)
			Case "0.5;P>5=1;" : Write7BitInt(poWriter, 2)
			Case "5;P<-500=10;P>500=10;" : Write7BitInt(poWriter, 3)
			Case "5;P<-300=25;P>300=25;" : Write7BitInt(poWriter, 4)
      Case "1;P>10=2;" : Write7BitInt(poWriter, 5)
      Case "0.25;P<-5=0.5;P>5=0.5;" : Write7BitInt(poWriter, 6)
      ' The literal fallback has WriteShortString's 255-byte limit.
      Case Else
        Write7BitInt(poWriter, 7)
        WriteShortString(poWriter, psVTT)
    End Select
  End Sub
  ''' <summary>
  ''' Must stay in step with WriteVTT's table: a code added on one side only would be read as the
  ''' literal fallback and consume a short string that is not there.
  ''' </summary>
  Protected Shared Function ReadVTT(ByVal poReader As BinaryReader) As String
    Select Case Read7BitInt(poReader)
      Case 0 : Return ""
      Case 1 : Return "5;P<-500=25;P>500=25;"
			Case 2 : Return "0.5;P>5=1;"
      Case 3 : Return "5;P<-500=10;P>500=10;"
      Case 4 : Return "5;P<-300=25;P>300=25;"
      Case 5 : Return "1;P>10=2;"
      Case 6 : Return "0.25;P<-5=0.5;P>5=0.5;"
      Case Else
        Return (ReadShortString(poReader))
    End Select
  End Function
#End Region

#Region " PriceCode "
  ''' <summary>
  ''' Same scheme as WriteVTT: codes 0 to 8 for the listed values, including Nothing written as code
  ''' 0, and code 9 plus a short string for any other text.
  ''' </summary>
  Protected Shared Sub WritePriceCode(ByVal poWriter As BinaryWriter, psPriceCode As String)
    Select Case (psPriceCode)
      Case "" : Write7BitInt(poWriter, 0)
      Case "MC" : Write7BitInt(poWriter, 1)
      Case "MF" : Write7BitInt(poWriter, 2)
      Case "MI" : Write7BitInt(poWriter, 3)
      Case "MA" : Write7BitInt(poWriter, 4)
      Case "MH" : Write7BitInt(poWriter, 5)
      Case "MJ" : Write7BitInt(poWriter, 6)
      Case "MG" : Write7BitInt(poWriter, 7)
      Case "ME" : Write7BitInt(poWriter, 8)

      Case Else
        Write7BitInt(poWriter, 9)
        WriteShortString(poWriter, psPriceCode)
    End Select
  End Sub
  ''' <summary>
  ''' Every code above 8 reads a short string, so the writer and reader tables must change together.
  ''' </summary>
  Protected Shared Function ReadPriceCode(ByVal poReader As BinaryReader) As String
    Select Case Read7BitInt(poReader)
      Case 0 : Return ""
      Case 1 : Return "MC"
      Case 2 : Return "MF"
      Case 3 : Return "MI"
      Case 4 : Return "MA"
      Case 5 : Return "MH"
      Case 6 : Return "MJ"
      Case 7 : Return "MG"
      Case 8 : Return "ME"
      Case Else
        Return (ReadShortString(poReader))
    End Select
  End Function
#End Region

#Region " ExchangeID "
  ''' <summary>
  ''' Listed identifiers map to codes 1 to 89, empty or Nothing to 0, and any other text goes out as
  ''' code 90 followed by a short string. Once data is written, renumbering an existing entry
  ''' changes how that data decodes.
  ''' </summary>
  Protected Shared Sub WriteExchangeID(ByVal poWriter As BinaryWriter, psExchangeID As String)
    Select Case (psExchangeID)
      Case "" : Write7BitInt(poWriter, 0)
      Case "CBOE_CFE" : Write7BitInt(poWriter, 1)
      Case "CME_Ag" : Write7BitInt(poWriter, 2)
      Case "CME_AgOp" : Write7BitInt(poWriter, 3)
      Case "CME_C" : Write7BitInt(poWriter, 4)
      Case "CME_CL" : Write7BitInt(poWriter, 5)
      Case "CME_CLOp" : Write7BitInt(poWriter, 6)
      Case "CME_CO" : Write7BitInt(poWriter, 7)
      Case "CME_COAL" : Write7BitInt(poWriter, 8)
      Case "CME_COALOp" : Write7BitInt(poWriter, 9)
      Case "CME_COOp" : Write7BitInt(poWriter, 10)
      Case "CME_COp" : Write7BitInt(poWriter, 11)
      Case "CME_E" : Write7BitInt(poWriter, 12)
      Case "CME_ELE" : Write7BitInt(poWriter, 13)
      Case "CME_ELEOp" : Write7BitInt(poWriter, 14)
      Case "CME_En" : Write7BitInt(poWriter, 15)
      Case "CME_EOp" : Write7BitInt(poWriter, 16)
      Case "CME_Eq" : Write7BitInt(poWriter, 17)
      Case "CME_EqOp" : Write7BitInt(poWriter, 18)
      Case "CME_F" : Write7BitInt(poWriter, 19)
      Case "CME_Fo" : Write7BitInt(poWriter, 20)
      Case "CME_FoOp" : Write7BitInt(poWriter, 21)
      Case "CME_FOp" : Write7BitInt(poWriter, 22)
      Case "CME_FRE" : Write7BitInt(poWriter, 23)
      Case "CME_FREOp" : Write7BitInt(poWriter, 24)
      Case "CME_FX" : Write7BitInt(poWriter, 25)
      Case "CME_FXS" : Write7BitInt(poWriter, 26)
      Case "CME_Ho" : Write7BitInt(poWriter, 27)
      Case "CME_HoOp" : Write7BitInt(poWriter, 28)
      Case "CME_In" : Write7BitInt(poWriter, 29)
      Case "CME_InOp" : Write7BitInt(poWriter, 30)
      Case "CME_K" : Write7BitInt(poWriter, 31)
      Case "CME_KOp" : Write7BitInt(poWriter, 32)
      Case "CME_NG" : Write7BitInt(poWriter, 33)
      Case "CME_NGOp" : Write7BitInt(poWriter, 34)
      Case "CME_NY" : Write7BitInt(poWriter, 35)
      Case "CME_NYOp" : Write7BitInt(poWriter, 36)
      Case "CME_O" : Write7BitInt(poWriter, 37)
      Case "CME_OOp" : Write7BitInt(poWriter, 38)
      Case "CME_PET" : Write7BitInt(poWriter, 39)
      Case "CME_PETOp" : Write7BitInt(poWriter, 40)
      Case "CME_REF" : Write7BitInt(poWriter, 41)
      Case "CME_REFOp" : Write7BitInt(poWriter, 42)
      Case "CME_TR" : Write7BitInt(poWriter, 43)
      Case "CME_We" : Write7BitInt(poWriter, 44)
      Case "E_AGR" : Write7BitInt(poWriter, 45)
      Case "E_BND" : Write7BitInt(poWriter, 46)
      Case "E_BNDOp" : Write7BitInt(poWriter, 47)
      Case "E_CRD" : Write7BitInt(poWriter, 48)
      Case "E_CUR" : Write7BitInt(poWriter, 49)
      Case "E_CUROp" : Write7BitInt(poWriter, 50)
      Case "E_ENE" : Write7BitInt(poWriter, 51)
      Case "E_FBDOp" : Write7BitInt(poWriter, 52)
      Case "E_FENOp" : Write7BitInt(poWriter, 53)
      Case "E_FITOp" : Write7BitInt(poWriter, 54)
      Case "E_FIXOp" : Write7BitInt(poWriter, 55)
      Case "E_INT" : Write7BitInt(poWriter, 56)
      Case "E_INTOp" : Write7BitInt(poWriter, 57)
      Case "E_INX" : Write7BitInt(poWriter, 58)
      Case "E_INXOp" : Write7BitInt(poWriter, 59)
      Case "E_IPS" : Write7BitInt(poWriter, 60)
      Case "E_MET" : Write7BitInt(poWriter, 61)
      Case "E_STK" : Write7BitInt(poWriter, 62)
      Case "E_VOL" : Write7BitInt(poWriter, 63)
      Case "ICE_C" : Write7BitInt(poWriter, 64)
      Case "ICE_CO" : Write7BitInt(poWriter, 65)
      Case "ICE_COOp" : Write7BitInt(poWriter, 66)
      Case "ICE_COp" : Write7BitInt(poWriter, 67)
      Case "ICE_CU" : Write7BitInt(poWriter, 68)
      Case "ICE_F" : Write7BitInt(poWriter, 69)
      Case "ICE_FOp" : Write7BitInt(poWriter, 70)
      Case "ICE_IC" : Write7BitInt(poWriter, 71)
      Case "ICE_ICOp" : Write7BitInt(poWriter, 72)
      Case "ICE_IN" : Write7BitInt(poWriter, 73)
      Case "ICE_INOp" : Write7BitInt(poWriter, 74)
      Case "ICE_M" : Write7BitInt(poWriter, 75)
      Case "ICE_MOp" : Write7BitInt(poWriter, 76)
			Case "ICE_W" : Write7BitInt(poWriter, 77)
			Case "ICE_WOp" : Write7BitInt(poWriter, 78)
      Case "L_C" : Write7BitInt(poWriter, 79)
      Case "L_J" : Write7BitInt(poWriter, 80)
      Case "L_P" : Write7BitInt(poWriter, 81)
      Case "L_Y" : Write7BitInt(poWriter, 82)
      Case "L_YOp" : Write7BitInt(poWriter, 83)

      Case "LME_IN" : Write7BitInt(poWriter, 84)
      Case "LME_ME" : Write7BitInt(poWriter, 85)
      Case "LME_PL" : Write7BitInt(poWriter, 86)
      Case "LME_PR" : Write7BitInt(poWriter, 87)

      Case "SGX_C" : Write7BitInt(poWriter, 88)
      Case "SGX_COp" : Write7BitInt(poWriter, 89)

      Case Else
        Write7BitInt(poWriter, 90)
        WriteShortString(poWriter, psExchangeID)
    End Select
  End Sub
  ''' <summary>
  ''' Mirror of WriteExchangeID; any code outside 0 to 89 reads a short string after it.
  ''' </summary>
  Protected Shared Function ReadExchangeID(ByVal poReader As BinaryReader) As String
    Select Case Read7BitInt(poReader)
      Case 0 : Return ""
      Case 1 : Return "CBOE_CFE"
      Case 2 : Return "CME_Ag"
      Case 3 : Return "CME_AgOp"
      Case 4 : Return "CME_C"
      Case 5 : Return "CME_CL"
      Case 6 : Return "CME_CLOp"
      Case 7 : Return "CME_CO"
      Case 8 : Return "CME_COAL"
      Case 9 : Return "CME_COALOp"
      Case 10 : Return "CME_COOp"
      Case 11 : Return "CME_COp"
      Case 12 : Return "CME_E"
      Case 13 : Return "CME_ELE"
      Case 14 : Return "CME_ELEOp"
      Case 15 : Return "CME_En"
      Case 16 : Return "CME_EOp"
      Case 17 : Return "CME_Eq"
      Case 18 : Return "CME_EqOp"
      Case 19 : Return "CME_F"
      Case 20 : Return "CME_Fo"
      Case 21 : Return "CME_FoOp"
      Case 22 : Return "CME_FOp"
      Case 23 : Return "CME_FRE"
      Case 24 : Return "CME_FREOp"
      Case 25 : Return "CME_FX"
      Case 26 : Return "CME_FXS"
      Case 27 : Return "CME_Ho"
      Case 28 : Return "CME_HoOp"
      Case 29 : Return "CME_In"
      Case 30 : Return "CME_InOp"
      Case 31 : Return "CME_K"
      Case 32 : Return "CME_KOp"
      Case 33 : Return "CME_NG"
      Case 34 : Return "CME_NGOp"
      Case 35 : Return "CME_NY"
      Case 36 : Return "CME_NYOp"
      Case 37 : Return "CME_O"
      Case 38 : Return "CME_OOp"
      Case 39 : Return "CME_PET"
      Case 40 : Return "CME_PETOp"
      Case 41 : Return "CME_REF"
      Case 42 : Return "CME_REFOp"
      Case 43 : Return "CME_TR"
      Case 44 : Return "CME_We"
      Case 45 : Return "E_AGR"
      Case 46 : Return "E_BND"
      Case 47 : Return "E_BNDOp"
      Case 48 : Return "E_CRD"
      Case 49 : Return "E_CUR"
      Case 50 : Return "E_CUROp"
      Case 51 : Return "E_ENE"
      Case 52 : Return "E_FBDOp"
      Case 53 : Return "E_FENOp"
      Case 54 : Return "E_FITOp"
      Case 55 : Return "E_FIXOp"
      Case 56 : Return "E_INT"
      Case 57 : Return "E_INTOp"
      Case 58 : Return "E_INX"
      Case 59 : Return "E_INXOp"
      Case 60 : Return "E_IPS"
      Case 61 : Return "E_MET"
      Case 62 : Return "E_STK"
      Case 63 : Return "E_VOL"
      Case 64 : Return "ICE_C"
      Case 65 : Return "ICE_CO"
      Case 66 : Return "ICE_COOp"
      Case 67 : Return "ICE_COp"
      Case 68 : Return "ICE_CU"
      Case 69 : Return "ICE_F"
      Case 70 : Return "ICE_FOp"
			Case 71 : Return "ICE_IC"
			Case 72 : Return "ICE_ICOp"
			Case 73 : Return "ICE_IN"
			Case 74 : Return "ICE_INOp"
			Case 75 : Return "ICE_M"
			Case 76 : Return "ICE_MOp"
			Case 77 : Return "ICE_W"
			Case 78 : Return "ICE_WOp"
      Case 79 : Return "L_C"
      Case 80 : Return "L_J"
      Case 81 : Return "L_P"
      Case 82 : Return "L_Y"
      Case 83 : Return "L_YOp"

      Case 84 : Return "LME_IN"
      Case 85 : Return "LME_ME"
      Case 86 : Return "LME_PL"
      Case 87 : Return "LME_PR"

      Case 88 : Return "SGX_C"
      Case 89 : Return "SGX_COp"

      Case Else
        Return (ReadShortString(poReader))
    End Select
  End Function
#End Region


#Region " MarketGroup "
  ''' <summary>
  ''' A string that parses as a positive integer is sent as that number alone; anything else goes as
  ''' 0 followed by a short string. For example, "12" becomes 12, "012" also becomes 12 and reads
  ''' back as "12", and "A", "0" and "-3" go as 0 plus their text.
  ''' </summary>
  Protected Shared Sub WriteMarketGroup(ByVal poWriter As BinaryWriter, psGroup As String)
    Dim iGroupID As Integer
    If Integer.TryParse(psGroup, iGroupID) AndAlso (iGroupID > 0) Then
      Write7BitInt(poWriter, iGroupID)
    Else
      Write7BitInt(poWriter, 0)
      WriteShortString(poWriter, psGroup)
    End If
  End Sub
  ''' <summary>
  ''' A positive number is returned as its decimal text; a 0 means the text follows.
  ''' </summary>
  Protected Shared Function ReadMarketGroup(ByVal poReader As BinaryReader) As String
    Dim iGroupID As Integer = Read7BitInt(poReader)
    If (iGroupID > 0) Then
      Return iGroupID.ToString
    Else
      Return (ReadShortString(poReader))
    End If
  End Function

#End Region

#End Region

#Region " TAG Data "
  ''' <summary>
  ''' Name-to-object store for local annotations on a message; keys use the dictionary's default
  ''' comparer, so tag names are case-sensitive.
  ''' </summary>
  Public Class TagDataCollection
    Private ReadOnly moTags As Dictionary(Of String, Object)
    ''' <summary>
    ''' Friend constructors: code outside the assembly reaches a collection only through
    ''' Message.TagData.
    ''' </summary>
    Friend Sub New()
      moTags = New Dictionary(Of String, Object)
    End Sub
    ''' <summary>
    ''' Copies each entry into a fresh dictionary; the values are the same object references as in
    ''' poSrc.
    ''' </summary>
    Friend Sub New(poSrc As TagDataCollection)
      moTags = New Dictionary(Of String, Object)
      For Each oItem As KeyValuePair(Of String, Object) In poSrc.moTags
        moTags(oItem.Key) = oItem.Value
      Next
		End Sub

    ''' <summary>
    ''' Reading a missing tag returns Nothing instead of throwing; setting a tag adds it or
    ''' overwrites the earlier value, and Nothing can be stored as a value.
    ''' </summary>
    Default Public Property Tag(ByVal psTag As String) As Object
      Get
        Dim oValue As Object = Nothing
        moTags.TryGetValue(psTag, oValue)
        Return oValue
      End Get
      Set(value As Object)
        moTags(psTag) = value
      End Set
    End Property

    ''' <summary>
    ''' Returns the stored value only when it is of type T; a missing tag, a Nothing value or a
    ''' value of another type yields the default. A tag holding a boxed Integer 5 read as Long
    ''' returns the default, because TypeOf does not widen.
    ''' </summary>
    Public Function GetTagValue(Of T)(ByVal psTagName As String, poDefaultValue As T) As T
      Dim oValue As Object = Nothing
      If moTags.TryGetValue(psTagName, oValue) AndAlso TypeOf oValue Is T Then
        Return DirectCast(oValue, T)
      Else
        Return poDefaultValue
      End If
    End Function

  End Class

#End Region

End Class
