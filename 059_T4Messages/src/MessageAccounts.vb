' Defines account-related messages. Each one builds a binary payload, parses it back and renders
' an XML view by overriding the base message's BuildMessageBytes, ParseMessageBytes and
' BuildMessageXML hooks. MsgAccountSnapshot carries one account's header fields followed by a list
' of contained messages handled by its MessageArray base. MsgAccountSubscribe carries a set of
' account ids with last-update stamps. MsgAccountUpdate2 carries balances, margins and deltas,
' with a Changed flag raised by its setters, and the two token messages carry a user id, token and
' expiry. In every class the parse routine must read fields in exactly the order the build routine
' writes them, and versioned classes read newer fields only when the incoming MessageVersion is
' high enough.
Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' Holds one account's header fields; the contained messages live in the MessageArray base, whose
''' bytes and XML are appended after this header.
''' </summary>
Public Class MsgAccountSnapshot
  Inherits MessageArray

  Public AccountID As String
  Public LastUpdateRequested As Long
  Public LastUpdateSupplied As Long
  Public Status As AccountStatus
  Public DueToConnection As Boolean


  ''' <summary>
  ''' Outgoing constructor; unlike the other classes in this file it passes no version constant to
  ''' the base.
  ''' </summary>
  Public Sub New()
    MyBase.New(MessageType.AccountSnapshot, MessageCategory.Order)
  End Sub

  ''' <summary>
  ''' Incoming constructor: hands the received version and raw payload bytes to the base class for
  ''' decoding.
  ''' </summary>
  Public Sub New(piMessageVersion As Int16, pbData() As Byte)
    MyBase.New(MessageType.AccountSnapshot, MessageCategory.Order, piMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Copy constructor that copies the header field by field and rebuilds the contained list.
  ''' Obsolete with False only raises a compiler warning at call sites, not an error.
  ''' </summary>
  <Obsolete("Not needed when all servers are running 4.7.14", False)> _
  Public Sub New(poMessage As MsgAccountSnapshot)
    MyBase.New(MessageType.AccountSnapshot, MessageCategory.Order)
    AccountID = poMessage.AccountID
    LastUpdateRequested = poMessage.LastUpdateRequested
    LastUpdateSupplied = poMessage.LastUpdateSupplied
    Status = poMessage.Status
    DueToConnection = poMessage.DueToConnection
    ' Each older order-update message is wrapped in its D counterpart. The suffix-2 kinds are
    ' first unwrapped through their Update member, so both forms end up as the same D type: for
    ' example an OrderUpdateTrade2 item becomes a MsgOrderUpdateTradeD built from its Update. Any
    ' other message type is passed to Add unchanged.
    For Each o As Message In poMessage
      Select Case o.MessageType
        Case Messages.MessageType.OrderUpdate
          Add(New MsgOrderUpdateD(CType(o, MsgOrderUpdate)))
        Case Messages.MessageType.OrderUpdate2
          Add(New MsgOrderUpdateD(CType(o, MsgOrderUpdate2).Update))
        Case Messages.MessageType.OrderUpdateFailed
          Add(New MsgOrderUpdateFailedD(CType(o, MsgOrderUpdateFailed)))
        Case Messages.MessageType.OrderUpdateFailed2
          Add(New MsgOrderUpdateFailedD(CType(o, MsgOrderUpdateFailed2).Update))
        Case Messages.MessageType.OrderUpdateStatus
          Add(New MsgOrderUpdateStatusD(CType(o, MsgOrderUpdateStatus)))
        Case Messages.MessageType.OrderUpdateStatus2
          Add(New MsgOrderUpdateStatusD(CType(o, MsgOrderUpdateStatus2).Update))
        Case Messages.MessageType.OrderUpdateTrade
          Add(New MsgOrderUpdateTradeD(CType(o, MsgOrderUpdateTrade)))
        Case Messages.MessageType.OrderUpdateTrade2
          Add(New MsgOrderUpdateTradeD(CType(o, MsgOrderUpdateTrade2).Update))
        Case Messages.MessageType.OrderUpdateTradeLeg
          Add(New MsgOrderUpdateTradeLegD(CType(o, MsgOrderUpdateTradeLeg)))
        Case Messages.MessageType.OrderUpdateTradeLeg2
          Add(New MsgOrderUpdateTradeLegD(CType(o, MsgOrderUpdateTradeLeg2).Update))
        Case Messages.MessageType.OrderUpdateMulti
          Add(New MsgOrderUpdateMultiD(CType(o, MsgOrderUpdateMulti)))
        Case Messages.MessageType.OrderUpdateMulti2
          Add(New MsgOrderUpdateMultiD(CType(o, MsgOrderUpdateMulti2).Update))
        Case Else
          Add(o)
      End Select
    Next
  End Sub

  ''' <summary>
  ''' Resets the base list state, then gives AccountID an empty-string starting value instead of
  ''' Nothing.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    MyBase.BaseInitMessageData()

    AccountID = ""
  End Sub

  ''' <summary>
  ''' Header fields go first in this fixed order, and BaseBuildMessageBytes then appends the
  ''' contained messages to the same writer, so ParseMessageBytes must read the header in this exact
  ''' order before passing the reader on.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim oMemStream As New MemoryStream
    Dim oBufWriter As New BinaryWriter(oMemStream, Encoding.UTF8)

    WriteShortString(oBufWriter, AccountID)
    oBufWriter.Write(LastUpdateRequested)
    oBufWriter.Write(LastUpdateSupplied)
    ' Status travels as a single byte (IntSize.Byte); ParseMessageBytes reads it with the same
    ' size, so the two calls must stay matched.
    WriteInt(oBufWriter, CInt(Status), IntSize.Byte)
    WriteBoolean(oBufWriter, DueToConnection)

    MyBase.BaseBuildMessageBytes(oBufWriter)

    Return oMemStream.ToArray
  End Function

  ''' <summary>
  ''' Mirrors BuildMessageBytes field by field. The reader is left just after DueToConnection, which
  ''' is where BaseParseMessageBytes starts reading the contained list.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Dim oMemoryStream As MemoryStream
    Dim oBufReader As BinaryReader

    oMemoryStream = New MemoryStream(pbData)
    oBufReader = New BinaryReader(oMemoryStream, Encoding.UTF8)

    AccountID = ReadShortString(oBufReader)
    LastUpdateRequested = oBufReader.ReadInt64
    LastUpdateSupplied = oBufReader.ReadInt64
    Status = CType(ReadInt(oBufReader, IntSize.Byte), AccountStatus)
    DueToConnection = ReadBoolean(oBufReader)

    MyBase.BaseParseMessageBytes(oBufReader)
  End Sub

  ''' <summary>
  ''' Header values become attributes of a root element named after the message type, with Status
  ''' written as its enum name. ListToXML then adds the contained messages under that node.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim oDoc As New XmlDocument
    Dim oNode As XmlNode

    oNode = oDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
    oDoc.AppendChild(oNode)

    XMLUtil.SaveAttribute(oNode, "AccountID", AccountID)
    XMLUtil.SaveAttribute(oNode, "LastUpdateRequested", LastUpdateRequested.ToString)
    XMLUtil.SaveAttribute(oNode, "LastUpdateSupplied", LastUpdateSupplied.ToString)
    XMLUtil.SaveAttribute(oNode, "Status", Status.ToString)
    XMLUtil.SaveAttribute(oNode, "DueToConnection", DueToConnection.ToString)

    MyBase.ListToXML(oNode)

    Return oNode.OuterXml
  End Function

End Class
''' <summary>
''' Requests a subscription mode for a set of accounts, each with the last-update stamp the
''' requester already holds, plus two flags.
''' </summary>
Public Class MsgAccountSubscribe
  Inherits Message

  ''' <summary>
  ''' Current layout version. By the checks in ParseMessageBytes, version 3 added DueToConnection
  ''' and version 4 added CacheAccount.
  ''' </summary>
  Private Const mciMessageVersion As Short = 4

  ''' <summary>
  ''' Keyed by account id, so an id appears at most once. It is created by InitMessageData and
  ''' replaced by ParseMessageBytes, and Add and Count rely on it existing.
  ''' </summary>
  Private moList As Dictionary(Of String, Account)

#Region " Public properties "

  Public Subscribe As AccountBuffer
  Public DueToConnection As Boolean
  Public CacheAccount As Boolean

#End Region

#Region " Constructors "

  Public Sub New()
    MyBase.New(MessageType.AccountSubscribe, MessageCategory.Account, mciMessageVersion)
  End Sub

  Public Sub New(piMessageVersion As Int16, pbData() As Byte)
    MyBase.New(MessageType.AccountSubscribe, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub

#End Region

  ''' <summary>
  ''' Duplicate ids are ignored and keep their first stamp: Add("A", 5) then Add("A", 9) leaves
  ''' Count at 1 with LastUpdate 5. A Nothing id throws from the dictionary.
  ''' </summary>
  Public Sub Add(psAccountID As String, plLastUpdate As Long)
    If Not moList.ContainsKey(psAccountID) Then moList.Add(psAccountID, New Account(psAccountID, plLastUpdate))
  End Sub

  Public ReadOnly Property Count As Integer
    Get
      Return moList.Count
    End Get
  End Property

  ''' <summary>
  ''' Lets callers For Each over the message; it yields Account objects, not ids.
  ''' </summary>
  Public Function GetEnumerator() As IEnumerator
    Return moList.Values.GetEnumerator
  End Function

#Region " Message handling "

  Protected Overrides Sub InitMessageData()
    moList = New Dictionary(Of String, Account)
  End Sub

  ''' <summary>
  ''' Layout: Subscribe as Int32, account count as Int32, then per account a length-prefixed string
  ''' and an Int64 stamp, and finally the two flags. A Nothing id is written as an empty string.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim oMemStream As New MemoryStream
    Dim oBufWriter As New BinaryWriter(oMemStream, Encoding.UTF8)

    oBufWriter.Write(CInt(Subscribe))
    oBufWriter.Write(moList.Count)
    For Each o In moList.Values
      oBufWriter.Write(IfNull(o.AccountID, ""))
      oBufWriter.Write(o.LastUpdate)
    Next

    WriteBoolean(oBufWriter, DueToConnection)

    WriteBoolean(oBufWriter, CacheAccount)

    Return oMemStream.ToArray
  End Function

  ''' <summary>
  ''' Reads the layout written by BuildMessageBytes, but only reads the trailing flags when the
  ''' sender's version includes them.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Dim oMemoryStream As MemoryStream
    Dim oBufReader As BinaryReader

    oMemoryStream = New MemoryStream(pbData)
    oBufReader = New BinaryReader(oMemoryStream, Encoding.UTF8)

    ' A fresh dictionary is created so that ids parsed here are not merged with any added earlier.
    moList = New Dictionary(Of String, Account)
    Subscribe = CType(oBufReader.ReadInt32, AccountBuffer)
    Dim sAccountID As String
    Dim lLastUpdate As Long
    ' The count is read once as the loop bound, so a zero count gives 0 To -1 and no iterations.
    ' Duplicate ids in the payload are still read, which keeps the stream aligned, but Add drops
    ' them.
    For i = 0 To oBufReader.ReadInt32 - 1
      sAccountID = oBufReader.ReadString
      lLastUpdate = oBufReader.ReadInt64
      Add(sAccountID, lLastUpdate)
    Next
    ' Older senders do not write these flags. Version 2 or lower defaults DueToConnection to True,
    ' and version 3 or lower defaults CacheAccount to False; a version 3 message therefore reads
    ' DueToConnection but not CacheAccount.
    If MessageVersion > 2 Then
      DueToConnection = ReadBoolean(oBufReader)
    Else
      DueToConnection = True
    End If
    If MessageVersion > 3 Then
      CacheAccount = ReadBoolean(oBufReader)
    Else
      CacheAccount = False
    End If
  End Sub

  ''' <summary>
  ''' Flags and the count go on the root element, and each account becomes a child Account element
  ''' carrying its id and stamp.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim oDoc As New XmlDocument
    Dim oNode As XmlNode

    oNode = oDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
    oDoc.AppendChild(oNode)

    XMLUtil.SaveAttribute(oNode, "Subscribe", Subscribe.ToString)
    XMLUtil.SaveAttribute(oNode, "DueToConnection", DueToConnection.ToString)
    XMLUtil.SaveAttribute(oNode, "CacheAccount", CacheAccount.ToString)
    XMLUtil.SaveAttribute(oNode, "Count", moList.Count.ToString)

    Dim oItem As XmlNode
    For Each o In moList.Values
      oItem = oDoc.CreateNode(XmlNodeType.Element, "Account", "")
      oNode.AppendChild(oItem)
      XMLUtil.SaveAttribute(oItem, "AccountID", o.AccountID)
      XMLUtil.SaveAttribute(oItem, "LastUpdate", o.LastUpdate.ToString)
    Next

    Return oNode.OuterXml
  End Function

  ''' <summary>
  ''' Immutable id and stamp pair. The Friend constructor means only code in this assembly creates
  ''' instances, which in this file happens through Add.
  ''' </summary>
  Public Class Account
    Public ReadOnly AccountID As String
    Public ReadOnly LastUpdate As Long
    Friend Sub New(psAccountID As String, plLastUpdate As Long)
      AccountID = psAccountID
      LastUpdate = plLastUpdate
    End Sub
  End Class

#End Region

End Class
''' <summary>
''' Full account figures with a Changed flag. The setters raise the flag on any real change, and the
''' constructors and ParseMessageBytes clear it.
''' </summary>
Public Class MsgAccountUpdate2
  Inherits Message

  ''' <summary>
  ''' Current layout version. ParseMessageBytes adds one block of fields per version step, up to
  ''' DayMargin at version 14.
  ''' </summary>
  Private Const mciMessageVersion As Short = 14

#Region " Public properties "

  Public AccountID As String

  Private menStatus As AccountStatus
  Private mdblBalance As Double
  Private mdblRPL As Double
  Private mdblOvernightUPL As Double
  Private mdblMargin As Double
  Private mdblFullMargin As Double
  Private mdblDayMargin As Double
  Private mdblMP As Double
  ''' <summary>
  ''' Public field backing Premium; assigning it directly skips the Changed check that the Premium
  ''' setter performs.
  ''' </summary>
  Public mdblPremium As Double
  Private mdblLongMP As Double
  Private mdblShortMP As Double
  Private mdblFeesAndCommissions As Double
  Private mdblPrevMargin As Double

  Private mdecImportedNetLiq As Decimal
  Private mdImportedNetLiqDate As DateTime
  Private mdecPrevImportedNetLiq As Decimal
  Private mdPrevImportedNetLiqDate As DateTime

  ''' <summary>
  ''' Raised by the setters below and cleared by the constructors and ParseMessageBytes. Nothing in
  ''' this class clears it after a caller has read it.
  ''' </summary>
  Public Changed As Boolean

  ''' <summary>
  ''' Each setter here assigns the value and raises Changed only when it differs, so writing an
  ''' equal value leaves Changed as it was. For the Double properties, assigning NaN always counts
  ''' as a change because NaN never compares equal.
  ''' </summary>
  Public Property Status As AccountStatus
    Get
      Return menStatus
    End Get
    Set(pValue As AccountStatus)
      If menStatus <> pValue Then
        menStatus = pValue
        Changed = True
      End If
    End Set
  End Property

  Public Property Balance As Double
    Get
      Return mdblBalance
    End Get
    Set(pValue As Double)
      If mdblBalance <> pValue Then
        mdblBalance = pValue
        Changed = True
      End If
    End Set
  End Property

  Public Property RPL As Double
    Get
      Return mdblRPL
    End Get
    Set(pValue As Double)
      If mdblRPL <> pValue Then
        mdblRPL = pValue
        Changed = True
      End If
    End Set
  End Property

  Public Property OvernightUPL As Double
    Get
      Return mdblOvernightUPL
    End Get
    Set(pValue As Double)
      If mdblOvernightUPL <> pValue Then
        mdblOvernightUPL = pValue
        Changed = True
      End If
    End Set
  End Property

  Public Property Margin As Double
    Get
      Return mdblMargin
    End Get
    Set(pValue As Double)
      If mdblMargin <> pValue Then
        mdblMargin = pValue
        Changed = True
      End If
    End Set
  End Property

  Public Property FullMargin As Double
    Get
      Return mdblFullMargin
    End Get
    Set(pValue As Double)
      If mdblFullMargin <> pValue Then
        mdblFullMargin = pValue
        Changed = True
      End If
    End Set
  End Property

  Public Property DayMargin As Double
    Get
      Return mdblDayMargin
    End Get
    Set(pValue As Double)
      If mdblDayMargin <> pValue Then
        mdblDayMargin = pValue
        Changed = True
      End If
    End Set
  End Property

  Public Property PrevMargin As Double
    Get
      Return mdblPrevMargin
    End Get
    Set(pValue As Double)
      If mdblPrevMargin <> pValue Then
        mdblPrevMargin = pValue
        Changed = True
      End If
    End Set
  End Property

  Public Property MP As Double
    Get
      Return mdblMP
    End Get
    Set(pValue As Double)
      If mdblMP <> pValue Then
        mdblMP = pValue
        Changed = True
      End If
    End Set
  End Property

  Public Property LongMP As Double
    Get
      Return mdblLongMP
    End Get
    Set(pValue As Double)
      If mdblLongMP <> pValue Then
        mdblLongMP = pValue
        Changed = True
      End If
    End Set
  End Property

  Public Property ShortMP As Double
    Get
      Return mdblShortMP
    End Get
    Set(pValue As Double)
      If mdblShortMP <> pValue Then
        mdblShortMP = pValue
        Changed = True
      End If
    End Set
  End Property

  Public Property Premium As Double
    Get
      Return mdblPremium
    End Get
    Set(pValue As Double)
      If mdblPremium <> pValue Then
        mdblPremium = pValue
        Changed = True
      End If
    End Set
  End Property

  Public Property FeesAndCommissions As Double
    Get
      Return mdblFeesAndCommissions
    End Get
    Set(pValue As Double)
      If mdblFeesAndCommissions <> pValue Then
        mdblFeesAndCommissions = pValue
        Changed = True
      End If
    End Set
  End Property

  ''' <summary>
  ''' Decimal comparison is by value, so replacing 1.0 with 1.00 is treated as no change.
  ''' </summary>
  Public Property ImportedNetLiq As Decimal
    Get
      Return mdecImportedNetLiq
    End Get
    Set(value As Decimal)
      If mdecImportedNetLiq <> value Then
        mdecImportedNetLiq = value
        Changed = True
      End If
    End Set
  End Property

  ''' <summary>
  ''' DateTime comparison uses ticks only and ignores Kind, so the same instant with a different
  ''' Kind does not raise Changed.
  ''' </summary>
  Public Property ImportedNetLiqDate As DateTime
    Get
      Return mdImportedNetLiqDate
    End Get
    Set(value As DateTime)
      If mdImportedNetLiqDate <> value Then
        mdImportedNetLiqDate = value
        Changed = True
      End If
    End Set
  End Property

  Public Property PrevImportedNetLiq As Decimal
    Get
      Return mdecPrevImportedNetLiq
    End Get
    Set(value As Decimal)
      If mdecPrevImportedNetLiq <> value Then
        mdecPrevImportedNetLiq = value
        Changed = True
      End If
    End Set
  End Property

  Public Property PrevImportedNetLiqDate As DateTime
    Get
      Return mdPrevImportedNetLiqDate
    End Get
    Set(value As DateTime)
      If mdPrevImportedNetLiqDate <> value Then
        mdPrevImportedNetLiqDate = value
        Changed = True
      End If
    End Set
  End Property

  ' Open Delta plus largeest outstanding: Used by risk management
  Public ReadOnly Property Delta As Decimal
    Get
      ' Returns whichever of filled-plus-working-long or filled-plus-working-short has the larger
      ' magnitude. For example, filled 10, long 5 and short -20 give 15 and -10, so the result is
      ' 15. On a tie the short side is returned. Delta is not serialized.
      Dim decDeltaL As Decimal = mdecFilledDelta + mdecWorkingLongDelta
      Dim decDeltaS As Decimal = mdecFilledDelta + mdecWorkingShortDelta
      If Math.Abs(decDeltaL) > Math.Abs(decDeltaS) Then
        Return decDeltaL
      Else
        Return decDeltaS
      End If
    End Get
  End Property

#End Region

  ' CM#6686 added account-by-portfolio
  Private mdecFilledDelta As Decimal
  Private mdecWorkingLongDelta As Decimal
  Private mdecWorkingShortDelta As Decimal
  Private mdByPortfolioTime As DateTime
  Private mdByPortfolioFullTime As DateTime
  Private mdByPortfolioDayTime As DateTime

#Region " XCM-Roadmap - 1135 - Update account with SPAN Fields "

  ''' <summary>
  ''' Gets / sets the account's Delta from all open positions.
  ''' </summary>
  ''' <value>A <see cref="Decimal" /> containing the calculated value.</value>
  ''' <returns>A <see cref="Decimal" /> containing the Delta value.</returns>
  Public Property FilledDelta As Decimal
    Get
      Return mdecFilledDelta
    End Get
    Set(value As Decimal)
      ' Equals on Decimal compares numeric value, matching the <> checks used by the other
      ' setters.
      If mdecFilledDelta.Equals(value) = False Then
        mdecFilledDelta = value
        Me.Changed = True
      End If
    End Set
  End Property

  ''' <summary>
  ''' Gets the account's WorkingLongDelta of from all open positions.
  ''' </summary>
  ''' <value>A <see cref="Decimal" /> containing the calculated value.</value>
  ''' <returns>A <see cref="Decimal" /> containing the Delta value.</returns>
  Public Property WorkingLongDelta As Decimal
    Get
      Return mdecWorkingLongDelta
    End Get
    Set(value As Decimal)
      If mdecWorkingLongDelta.Equals(value) = False Then
        mdecWorkingLongDelta = value
        Me.Changed = True
      End If
    End Set
  End Property

  ''' <summary>
  ''' Gets the account's WorkingShortDelta of from all open positions.
  ''' </summary>
  ''' <value>A <see cref="Decimal" /> containing the calculated value.</value>
  ''' <returns>A <see cref="Decimal" /> containing the Delta value.</returns>
  Public Property WorkingShortDelta As Decimal
    Get
      Return mdecWorkingShortDelta
    End Get
    Set(value As Decimal)
      If mdecWorkingShortDelta.Equals(value) = False Then
        mdecWorkingShortDelta = value
        Me.Changed = True
      End If
    End Set
  End Property
#End Region

  ''' <summary>
  ''' These portfolio timestamps are serialized with Write7BitDatetime, not as raw ticks like the
  ''' imported net-liquidation dates.
  ''' </summary>
  Public Property ByPortfolioTime As DateTime
    Get
      Return mdByPortfolioTime
    End Get
    Set(value As DateTime)
      If mdByPortfolioTime <> value Then
        mdByPortfolioTime = value
        Changed = True
      End If
    End Set
  End Property

  Public Property ByPortfolioFullTime As DateTime
    Get
      Return mdByPortfolioFullTime
    End Get
    Set(value As DateTime)
      If mdByPortfolioFullTime <> value Then
        mdByPortfolioFullTime = value
        Changed = True
      End If
    End Set
  End Property

  Public Property ByPortfolioDayTime As DateTime
    Get
      Return mdByPortfolioDayTime
    End Get
    Set(value As DateTime)
      If mdByPortfolioDayTime <> value Then
        mdByPortfolioDayTime = value
        Changed = True
      End If
    End Set
  End Property

#Region " Constructors "

  ''' <summary>
  ''' Changed is cleared after the base constructor so that a new message starts out unchanged.
  ''' </summary>
  Public Sub New()
    MyBase.New(MessageType.AccountUpdate2, MessageCategory.Account, mciMessageVersion)
    Changed = False
  End Sub

  ''' <summary>
  ''' Changed is cleared again here; ParseMessageBytes also clears it at its end.
  ''' </summary>
  Public Sub New(piMessageVersion As Int16, pbData() As Byte)
    MyBase.New(MessageType.AccountUpdate2, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True, False)
    Changed = False
  End Sub

#End Region

#Region " Message handling "

  ''' <summary>
  ''' Only AccountID gets an explicit starting value; the other fields keep their type defaults.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    AccountID = ""
  End Sub

  ''' <summary>
  ''' Always writes the full version-14 layout, in the same order ParseMessageBytes reads it, so
  ''' every field and placeholder must stay in position for readers of any version.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim foMemStream As New MemoryStream
    Dim foBufWriter As New BinaryWriter(foMemStream, Encoding.UTF8)

    WriteShortString(foBufWriter, AccountID)
    WriteInt(foBufWriter, CInt(menStatus), IntSize.Byte)
    foBufWriter.Write(mdblBalance)
    foBufWriter.Write(mdblRPL)
    foBufWriter.Write(mdblOvernightUPL)
    foBufWriter.Write(mdblMargin)
    foBufWriter.Write(mdblMP)
    foBufWriter.Write(mdblPremium)
    foBufWriter.Write(mdblFeesAndCommissions)
    foBufWriter.Write(mdblLongMP)
    foBufWriter.Write(mdblShortMP)
    foBufWriter.Write(mdblPrevMargin)
    foBufWriter.Write(mdecImportedNetLiq)
    ' Dates here travel as raw Int64 ticks; Kind is not written, and ParseMessageBytes rebuilds
    ' them with an unspecified Kind.
    foBufWriter.Write(mdImportedNetLiqDate.Ticks)
    foBufWriter.Write(mdecPrevImportedNetLiq)
    foBufWriter.Write(mdPrevImportedNetLiqDate.Ticks)

    Write7BitDecimalN(foBufWriter, mdecFilledDelta)

    ' Three empty nullable placeholders. With FilledDelta they form the four decimals that version
    ' 8 and 9 readers expect, read back as one value and three discards.
    Write7BitDecimalN(foBufWriter, Nothing)
    Write7BitDecimalN(foBufWriter, Nothing)
    Write7BitDecimalN(foBufWriter, Nothing)

    Write7BitDecimalN(foBufWriter, mdecWorkingLongDelta)
    Write7BitDecimalN(foBufWriter, mdecWorkingShortDelta)

    Write7BitDatetime(foBufWriter, mdByPortfolioTime)
    ' Nineteen empty nullable double placeholders: version 11 readers discard seventeen of them
    ' and version 12 readers discard two more.
    WriteDoubleN(foBufWriter, Nothing)
    WriteDoubleN(foBufWriter, Nothing)
    WriteDoubleN(foBufWriter, Nothing)
    WriteDoubleN(foBufWriter, Nothing)
    WriteDoubleN(foBufWriter, Nothing)
    WriteDoubleN(foBufWriter, Nothing)
    WriteDoubleN(foBufWriter, Nothing)
    WriteDoubleN(foBufWriter, Nothing)
    WriteDoubleN(foBufWriter, Nothing)
    WriteDoubleN(foBufWriter, Nothing)
    WriteDoubleN(foBufWriter, Nothing)
    WriteDoubleN(foBufWriter, Nothing)
    WriteDoubleN(foBufWriter, Nothing)
    WriteDoubleN(foBufWriter, Nothing)
    WriteDoubleN(foBufWriter, Nothing)
    WriteDoubleN(foBufWriter, Nothing)
    WriteDoubleN(foBufWriter, Nothing)
    WriteDoubleN(foBufWriter, Nothing)
    WriteDoubleN(foBufWriter, Nothing)

    ' Appended last because version 13 added FullMargin with its time and version 14 added
    ' DayMargin with its time.
    foBufWriter.Write(mdblFullMargin)
    Write7BitDatetime(foBufWriter, mdByPortfolioFullTime)
    foBufWriter.Write(mdblDayMargin)
    Write7BitDatetime(foBufWriter, mdByPortfolioDayTime)

    Return foMemStream.ToArray
  End Function

  ''' <summary>
  ''' Reads fields in write order and stops at the block matching the sender's MessageVersion, so
  ''' older payloads are never read past their end.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Dim foMemoryStream As New MemoryStream(pbData)
    Dim foBufReader As New BinaryReader(foMemoryStream, Encoding.UTF8)

    AccountID = ReadShortString(foBufReader)
    menStatus = CType(ReadInt(foBufReader, IntSize.Byte), AccountStatus)
    mdblBalance = foBufReader.ReadDouble
    mdblRPL = foBufReader.ReadDouble
    mdblOvernightUPL = foBufReader.ReadDouble
    mdblMargin = foBufReader.ReadDouble

    ' Each step adds fields at the end of the layout. A version 5 payload, for example, fills MP
    ' through ShortMP but leaves PrevMargin at 0.
    If MessageVersion > 1 Then
      mdblMP = foBufReader.ReadDouble
    Else
      mdblMP = 0
    End If

    If MessageVersion > 2 Then
      mdblPremium = foBufReader.ReadDouble
    Else
      mdblPremium = 0
    End If
    If MessageVersion > 3 Then
      mdblFeesAndCommissions = foBufReader.ReadDouble
    Else
      mdblFeesAndCommissions = 0
    End If
    If MessageVersion > 4 Then
      mdblLongMP = foBufReader.ReadDouble
      mdblShortMP = foBufReader.ReadDouble
    Else
      mdblLongMP = 0
      mdblShortMP = 0
    End If
    If MessageVersion > 5 Then
      mdblPrevMargin = foBufReader.ReadDouble
    Else
      mdblPrevMargin = 0
    End If
    ' For version 6 or lower this block is skipped and the four imported values are not assigned
    ' at all, unlike the blocks above that reset to 0.
    If MessageVersion > 6 Then
      mdecImportedNetLiq = foBufReader.ReadDecimal
      mdImportedNetLiqDate = New DateTime(foBufReader.ReadInt64)
      mdecPrevImportedNetLiq = foBufReader.ReadDecimal
      mdPrevImportedNetLiqDate = New DateTime(foBufReader.ReadInt64)
    End If
    ' Values read by Read7BitDecimalN but not assigned are the placeholders; they must still be
    ' consumed so that later fields line up.
    If MessageVersion > 7 Then
      mdecFilledDelta = Read7BitDecimalN(foBufReader).GetValueOrDefault
      Read7BitDecimalN(foBufReader)
    End If
    If MessageVersion > 8 Then
      Read7BitDecimalN(foBufReader)
      Read7BitDecimalN(foBufReader)
    End If
    If MessageVersion > 9 Then
      mdecWorkingLongDelta = Read7BitDecimalN(foBufReader).GetValueOrDefault
      mdecWorkingShortDelta = Read7BitDecimalN(foBufReader).GetValueOrDefault
    End If
    ' One timestamp and seventeen discarded placeholders; with the two read at version 12, this
    ' matches the nineteen written by BuildMessageBytes.
    If MessageVersion > 10 Then
      mdByPortfolioTime = Read7BitDatetime(foBufReader)
      ReadDoubleN(foBufReader)
      ReadDoubleN(foBufReader)
      ReadDoubleN(foBufReader)
      ReadDoubleN(foBufReader)
      ReadDoubleN(foBufReader)
      ReadDoubleN(foBufReader)
      ReadDoubleN(foBufReader)
      ReadDoubleN(foBufReader)
      ReadDoubleN(foBufReader)
      ReadDoubleN(foBufReader)
      ReadDoubleN(foBufReader)
      ReadDoubleN(foBufReader)
      ReadDoubleN(foBufReader)
      ReadDoubleN(foBufReader)
      ReadDoubleN(foBufReader)
      ReadDoubleN(foBufReader)
      ReadDoubleN(foBufReader)
    End If
    If MessageVersion > 11 Then
      ReadDoubleN(foBufReader)
      ReadDoubleN(foBufReader)
    End If
    ' For version 12 or lower FullMargin and its time stay unassigned; the same holds for
    ' DayMargin below version 14.
    If MessageVersion > 12 Then
      mdblFullMargin = foBufReader.ReadDouble
      mdByPortfolioFullTime = Read7BitDatetime(foBufReader)
    End If
    If MessageVersion > 13 Then
      mdblDayMargin = foBufReader.ReadDouble
      mdByPortfolioDayTime = Read7BitDatetime(foBufReader)
    End If

    ' Parsing writes the backing fields directly, and Changed is cleared so that a parsed message
    ' reports no pending change.
    Changed = False

  End Sub

  ''' <summary>
  ''' Unlike the snapshot XML, Status is written as its integer value here. Every stored figure
  ''' becomes an attribute, but the derived Delta is left out.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim oDoc As New XmlDocument
    Dim oNode As XmlNode

    oNode = oDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
    oDoc.AppendChild(oNode)

    XMLUtil.SaveAttribute(oNode, "AccountID", AccountID)
    XMLUtil.SaveAttribute(oNode, "Status", CInt(menStatus))
    XMLUtil.SaveAttribute(oNode, "Balance", mdblBalance)
    XMLUtil.SaveAttribute(oNode, "RPL", mdblRPL)
    XMLUtil.SaveAttribute(oNode, "OvernightUPL", mdblOvernightUPL)
    XMLUtil.SaveAttribute(oNode, "Margin", mdblMargin)
    XMLUtil.SaveAttribute(oNode, "FullMargin", mdblFullMargin)
    XMLUtil.SaveAttribute(oNode, "DayMargin", mdblDayMargin)
    XMLUtil.SaveAttribute(oNode, "PrevMargin", mdblPrevMargin)
    XMLUtil.SaveAttribute(oNode, "MP", mdblMP)
    XMLUtil.SaveAttribute(oNode, "LongMP", mdblLongMP)
    XMLUtil.SaveAttribute(oNode, "ShortMP", mdblShortMP)
    XMLUtil.SaveAttribute(oNode, "Premium", mdblPremium)
    XMLUtil.SaveAttribute(oNode, "FeesAndCommissions", mdblFeesAndCommissions)
    XMLUtil.SaveAttribute(oNode, "ImportedNetLiq", mdecImportedNetLiq)
    XMLUtil.SaveAttribute(oNode, "ImportedNetLiqDate", mdImportedNetLiqDate)
    XMLUtil.SaveAttribute(oNode, "PrevImportedNetLiq", mdecPrevImportedNetLiq)
    XMLUtil.SaveAttribute(oNode, "PrevImportedNetLiqDate", mdPrevImportedNetLiqDate)
    XMLUtil.SaveAttribute(oNode, "FilledDelta", mdecFilledDelta)
    XMLUtil.SaveAttribute(oNode, "WorkingLongDelta", mdecWorkingLongDelta)
    XMLUtil.SaveAttribute(oNode, "WorkingShortDelta", mdecWorkingShortDelta)
    XMLUtil.SaveAttribute(oNode, "ByPortfolioTime", mdByPortfolioTime)
    XMLUtil.SaveAttribute(oNode, "ByPortfolioFullTime", mdByPortfolioFullTime)
    XMLUtil.SaveAttribute(oNode, "ByPortfolioDayTime", mdByPortfolioDayTime)

    Return oNode.OuterXml
  End Function

#End Region

End Class
''' <summary>
''' Requests an authentication token for one user id.
''' </summary>
Public Class MsgAuthenticationTokenRequest
  Inherits Message

  Private Const mciMessageVersion As Short = 1

  Public UserID As String

  Public Sub New()
    MyBase.New(MessageType.AuthenticationTokenRequest, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(piMessageVersion As Int16, pbData() As Byte)
    MyBase.New(MessageType.AuthenticationTokenRequest, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub

  Protected Overrides Sub InitMessageData()
    UserID = ""
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim oMemStream As New MemoryStream
    Dim oBufWriter As New BinaryWriter(oMemStream, Encoding.UTF8)
    ' BinaryWriter.Write(String) writes a length-prefixed string and throws on Nothing, so a
    ' Nothing UserID is replaced by an empty string.
    oBufWriter.Write(IfNull(UserID, ""))
    Return oMemStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Dim oMemStream As New MemoryStream(pbData)
    Dim oBufReader As New BinaryReader(oMemStream, Encoding.UTF8)
    UserID = oBufReader.ReadString
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim oDoc As New XmlDocument
    Dim oNode As XmlNode

    oNode = oDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
    oDoc.AppendChild(oNode)

    XMLUtil.SaveAttribute(oNode, "UserID", UserID)

    Return oNode.OuterXml
  End Function
End Class
''' <summary>
''' Returns a token and its UTC expiry for a user, or a failure reason; each string is
''' length-prefixed on the wire.
''' </summary>
Public Class MsgAuthenticationTokenResponse
  Inherits Message

  Private Const mciMessageVersion As Short = 1

  Public UserID As String
  Public Token As String
  Public ExpiresUTC As Date
  Public FailureReason As String

  Public Sub New()
    MyBase.New(MessageType.AuthenticationTokenResponse, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(piMessageVersion As Int16, pbData() As Byte)
    MyBase.New(MessageType.AuthenticationTokenResponse, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub

  Protected Overrides Sub InitMessageData()
    UserID = ""
    Token = ""
    FailureReason = ""
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim oMemStream As New MemoryStream
    Dim oBufWriter As New BinaryWriter(oMemStream, Encoding.UTF8)
    oBufWriter.Write(IfNull(UserID, ""))
    oBufWriter.Write(IfNull(Token, ""))
    ' Only ticks are written, so the Kind of ExpiresUTC is lost; the reader assumes UTC.
    oBufWriter.Write(ExpiresUTC.Ticks)
    oBufWriter.Write(IfNull(FailureReason, ""))
    Return oMemStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Dim oMemStream As New MemoryStream(pbData)
    Dim oBufReader As New BinaryReader(oMemStream, Encoding.UTF8)
    UserID = oBufReader.ReadString
    Token = oBufReader.ReadString
    ' Rebuilt with DateTimeKind.Utc whatever Kind the sender's value had, so the sender must
    ' supply a UTC time.
    ExpiresUTC = New DateTime(oBufReader.ReadInt64, DateTimeKind.Utc)
    FailureReason = oBufReader.ReadString
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim oDoc As New XmlDocument
    Dim oNode As XmlNode

    oNode = oDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
    oDoc.AppendChild(oNode)

    XMLUtil.SaveAttribute(oNode, "UserID", UserID)
    XMLUtil.SaveAttribute(oNode, "Token", Token)
    ' The round-trip "O" format ends with Z once the value has Utc kind, as it does after parsing;
    ' a locally set value keeps whatever Kind it was given.
    XMLUtil.SaveAttribute(oNode, "ExpiresUTC", ExpiresUTC.ToString("O"))
    XMLUtil.SaveAttribute(oNode, "FailureReason", FailureReason)

    Return oNode.OuterXml
  End Function
End Class
