' Builds outbound messages, each a WTMessage subclass that keeps its payload in public fields and
' renders it in two forms: BuildMessageBytes joins the fields in a fixed order with a "©"
' separator, appends the inherited m_sTerminator and encodes the text as UTF-16, while
' BuildMessageXML writes the same fields as attributes of one element named after the message
' type. Classes with fields have a default constructor that resets them through InitMessageData
' and a value constructor that assigns them directly. Every class also has a byte constructor that
' hands the received version, its own current version and the raw data to the base.
' ParseMessageBytes throws in every class, so these types only produce output and never rebuild
' themselves from bytes. The order-book item and update messages share one positional layout, so
' their slots must stay aligned.
Option Explicit On
Imports System.Text
Imports Newtonsoft.Json
Imports System.Xml
Imports T4.Serialization
Imports T4.Transport

#Region "General Updates"
''' <summary>
''' Carries three status values; the byte form encodes both flags as digits, and the XML form writes
''' them as Boolean text.
''' </summary>
Public Class MsgWTHeartbeat
  Inherits WTMessage

  ''' <summary>
  ''' Each class passes its own constant like this to the base as the current version; the byte
  ''' constructor passes it alongside the version that arrived with the data.
  ''' </summary>
  Private Const mciMessageVersion As Short = 2

  Public IsSiteAvailable As Boolean
  Public IsDisconnected As Boolean
  ''' <summary>
  ''' Sent as its underlying number in both forms, because CStr on an enum yields the numeric text
  ''' rather than the member name.
  ''' </summary>
  Public LogoutReason As T4.LoginResult

  ''' <summary>
  ''' The default constructor must call InitMessageData itself so that LogoutReason starts at -1
  ''' rather than the enum's zero value.
  ''' </summary>
  Public Sub New()
    MyBase.New(MessageType.WTHeartbeat, mciMessageVersion)
    Call InitMessageData()
  End Sub

  ''' <summary>
  ''' InitMessageData is not called here, which is harmless because all three fields are assigned.
  ''' </summary>
  Public Sub New(ByVal bSiteAvailable As Boolean, ByVal bDisconnected As Boolean, eLogoutReason As LoginResult)
    MyBase.New(MessageType.WTHeartbeat, mciMessageVersion)
    Me.IsSiteAvailable = bSiteAvailable
    Me.IsDisconnected = bDisconnected
    Me.LogoutReason = eLogoutReason
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
    MyBase.New(MessageType.WTHeartbeat, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Defaults: both flags False and LogoutReason -1; with these values the byte form is "0©1©-1"
  ''' plus the terminator.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    Me.IsSiteAvailable = False
    Me.IsDisconnected = False
    Me.LogoutReason = -1
  End Sub

  ''' <summary>
  ''' Example: available True, disconnected False, reason 3 gives "1©1©3" followed by m_sTerminator,
  ''' then UTF-16 bytes.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim sb As New StringBuilder

    ' IIf evaluates both branches and returns Object; CStr then turns the chosen 1 or 0 into "1"
    ' or "0".
    sb.Append(CStr(IIf(Me.IsSiteAvailable, 1, 0)))
    sb.Append("©")
    ' The disconnected flag goes out inverted, 0 when disconnected. Nothing here reads the byte
    ' form (ParseMessageBytes throws), so it stays as the web client receives it.
    sb.Append(CStr(IIf(Me.IsDisconnected, 0, 1)))
    sb.Append("©")
    ' LogoutReason is the last slot, so no separator follows it; the terminator comes next.
    sb.Append(CStr(Me.LogoutReason))

    sb.Append(m_sTerminator)

    ' UnicodeEncoding.Unicode is little-endian UTF-16 with no byte-order mark, so every character,
    ' "©" included, takes two bytes.
    Return System.Text.UnicodeEncoding.Unicode.GetBytes(sb.ToString)
  End Function

  ''' <summary>
  ''' The XmlDocument only hosts the element; only the element's OuterXml string is returned, and
  ''' the document is dropped.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xmlDoc As New XmlDocument
    Dim root As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
    xmlDoc.AppendChild(root)

    ' CStr on a Boolean yields "True" or "False", so the XML form carries words where the byte
    ' form carries 1 and 0.
    XMLUtil.SaveAttribute(root, "IsSiteAvailable", CStr(Me.IsSiteAvailable))
    ' Unlike the byte form, the XML form writes IsDisconnected as it stands, not inverted.
    XMLUtil.SaveAttribute(root, "IsDisconnected", CStr(Me.IsDisconnected))
    XMLUtil.SaveAttribute(root, "LogoutReason", CStr(Me.LogoutReason))

    Return root.OuterXml
  End Function
  ''' <summary>
  ''' Throws for any input, so building this message from received bytes cannot fill in its fields.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Throw New Exception("Not implemented")
  End Sub
End Class

''' <summary>
''' Carries a server name and an update number as two "©"-separated slots.
''' </summary>
Public Class MsgWTUpdates
  Inherits WTMessage

  Private Const mciMessageVersion As Short = 3000

  Public ServerName As String
  Public UpdateID As Integer

  Public Sub New()
    MyBase.New(MessageType.WTUpdateCollection, mciMessageVersion)
    Call InitMessageData()
  End Sub

  ''' <summary>
  ''' The value constructor takes the ID first, but both output forms put ServerName before
  ''' UpdateID.
  ''' </summary>
  Public Sub New(ByVal iUpdateID As Integer, ByVal sServerName As String)
    MyBase.New(MessageType.WTUpdateCollection, mciMessageVersion)
    Me.ServerName = sServerName
    Me.UpdateID = iUpdateID
  End Sub
  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
    MyBase.New(MessageType.WTUpdateCollection, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    ServerName = ""
    UpdateID = 0
  End Sub

  ''' <summary>
  ''' Example: ServerName "A" and UpdateID 42 give "A©42" plus the terminator; the default state
  ''' gives "©0".
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim sb As New System.Text.StringBuilder

    ' Values are appended unescaped, so a ServerName containing "©" or the terminator would shift
    ' every later slot for a reader that splits on them.
    sb.Append((ServerName))
    sb.Append("©")
    ' The Integer overload of Append writes plain decimal digits, with a leading "-" for negative
    ' values.
    sb.Append((UpdateID))

    sb.Append(m_sTerminator)

    Return System.Text.UnicodeEncoding.Unicode.GetBytes(sb.ToString)
  End Function

  Protected Overrides Function BuildMessageXML() As String
    Dim xmlDoc As New XmlDocument
    Dim root As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
    xmlDoc.AppendChild(root)

    XMLUtil.SaveAttribute(root, "ServerName", ServerName)
    XMLUtil.SaveAttribute(root, "UpdateID", UpdateID)

    Return root.OuterXml
  End Function
  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Throw New Exception("Not implemented")
  End Sub
End Class
#End Region

#Region "T4 General WT"
''' <summary>
''' Carries one free-text notice as its whole payload, with no separator.
''' </summary>
Public Class MsgWTAccountNotify
  Inherits WTMessage

  Private Const mciMessageVersion As Short = 2

  Public Message As String

  Public Sub New()
    MyBase.New(MessageType.WTAccountNotify, mciMessageVersion)
    Call InitMessageData()
  End Sub

  Public Sub New(ByVal sMessage As String)
    MyBase.New(MessageType.WTAccountNotify, mciMessageVersion)
    Me.Message = sMessage
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
    MyBase.New(MessageType.WTAccountNotify, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    Me.Message = ""
  End Sub

  ''' <summary>
  ''' Example: Message "Hi" becomes "Hi" plus the terminator, four bytes before the terminator's
  ''' bytes.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim sb As New StringBuilder

    sb.Append(Me.Message)

    sb.Append(m_sTerminator)

    Return System.Text.UnicodeEncoding.Unicode.GetBytes(sb.ToString)
  End Function

  Protected Overrides Function BuildMessageXML() As String
    Dim xmlDoc As New XmlDocument
    Dim root As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
    xmlDoc.AppendChild(root)

    XMLUtil.SaveAttribute(root, "Message", Me.Message)

    Return root.OuterXml
  End Function
  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Throw New Exception("Not implemented")
  End Sub
End Class

''' <summary>
''' Carries one market identifier as its only slot.
''' </summary>
Public Class MsgWTDayChangeNotify
  Inherits WTMessage
  Private Const mciMessageVersion As Short = 2

  Public MarketID As String

  Public Sub New()
    MyBase.New(MessageType.WTDayChangeNotify, mciMessageVersion)
    Call InitMessageData()
  End Sub

  Public Sub New(ByVal sMarketID As String)
    MyBase.New(MessageType.WTDayChangeNotify, mciMessageVersion)
    Me.MarketID = sMarketID
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
    MyBase.New(MessageType.WTDayChangeNotify, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    MarketID = ""
  End Sub
  ''' <summary>
  ''' Default state sends only the terminator, because MarketID starts as "".
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim sb As New StringBuilder

    sb.Append(MarketID)

    sb.Append(m_sTerminator)

    Return System.Text.UnicodeEncoding.Unicode.GetBytes(sb.ToString)
  End Function

  Protected Overrides Function BuildMessageXML() As String
    Dim xmlDoc As New XmlDocument
    Dim root As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
    xmlDoc.AppendChild(root)

    XMLUtil.SaveAttribute(root, "MarketID", MarketID)
    Return root.OuterXml
  End Function
  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Throw New Exception("Not implemented")
  End Sub
End Class
#End Region

#Region "OrderBook Updates"
''' <summary>
''' A marker message with no payload; the type alone conveys its meaning.
''' </summary>
Public Class MsgWTOrderBookFinished
  Inherits WTMessage

  Private Const mciMessageVersion As Short = 2

  Public Sub New()
    MyBase.New(MessageType.WTOrderBookFinished, mciMessageVersion)
  End Sub
  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
    MyBase.New(MessageType.WTOrderBookFinished, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' The body is just m_sTerminator, encoded to UTF-16 like the other messages.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim sb As New Text.StringBuilder

    sb.Append(m_sTerminator)

    Return System.Text.UnicodeEncoding.Unicode.GetBytes(sb.ToString)
  End Function

  ''' <summary>
  ''' With no attributes added, the result is an empty element named after the message type, such as
  ''' "&lt;WTOrderBookFinished /&gt;".
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xmlDoc As New XmlDocument
    Dim root As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
    xmlDoc.AppendChild(root)

    Return root.OuterXml
  End Function
  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Throw New Exception("Not implemented")
  End Sub
End Class

''' <summary>
''' Describes one order-book row; all values are kept as ready-formatted strings, and nothing here
''' parses or checks them.
''' </summary>
Public Class MsgWTOrderBookItem
  Inherits WTMessage

  Private Const mciMessageVersion As Short = 2

  ''' <summary>
  ''' Slots 1–15 in the byte form follow this declaration order from IDLookup to AccountIDLookup.
  ''' </summary>
  Public IDLookup As String
  Public DescriptionLookup As String
  Public BuySell As String
  Public TotalFillVolume As String
  Public CurrentVolume As String
  Public CurrentLimitPrice As String
  Public Status As String
  Public SubmitTime As String
  Public UniqueIDLookup As String
  Public OrderType As String
  Public AggregateTrade As String
  Public AccountLookup As String
  Public CurrentStopPrice As String
  Public PriceTypeLookup As String
  Public AccountIDLookup As String
  Public CurrentMaxShow As String
  ''' <summary>
  ''' Not set by the value constructor, so after that constructor it is Nothing, and Append(Nothing)
  ''' adds an empty slot.
  ''' </summary>
  Public ThrottleThreshold As String

  Public Sub New()
    MyBase.New(MessageType.WTOrderBookItem, mciMessageVersion)
    Call InitMessageData()
  End Sub

  ''' <summary>
  ''' The limit and stop parameters are stored unchanged into CurrentLimitPrice and
  ''' CurrentStopPrice; InitMessageData is not called, so ThrottleThreshold is left unset.
  ''' </summary>
  Public Sub New(ByVal sIDLookup As String, ByVal sDescriptionLookup As String, ByVal sBuySell As String, ByVal sTotalFillVolume As String, ByVal sCurrentVolume As String, ByVal sCurrentLimitTicks As String, ByVal sStatus As String, ByVal sSubmitTime As String, ByVal sUniqueIDLookup As String, ByVal sOrderType As String, ByVal sAggregateTrade As String, ByVal sAccountLookup As String, ByVal sCurrentStopTicks As String, ByVal sPriceTypeLookup As String, ByVal sAccountIDLookup As String, ByVal sCurrentMakShow As String)
    MyBase.New(MessageType.WTOrderBookItem, mciMessageVersion)
    Me.IDLookup = sIDLookup
    Me.DescriptionLookup = sDescriptionLookup
    Me.BuySell = sBuySell
    Me.TotalFillVolume = sTotalFillVolume
    Me.CurrentVolume = sCurrentVolume
    Me.CurrentLimitPrice = sCurrentLimitTicks
    Me.Status = sStatus
    Me.SubmitTime = sSubmitTime
    Me.UniqueIDLookup = sUniqueIDLookup
    Me.OrderType = sOrderType
    Me.AggregateTrade = sAggregateTrade
    Me.AccountLookup = sAccountLookup
    Me.CurrentStopPrice = sCurrentStopTicks
    Me.PriceTypeLookup = sPriceTypeLookup
    Me.AccountIDLookup = sAccountIDLookup
    Me.CurrentMaxShow = sCurrentMakShow
  End Sub
  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
    MyBase.New(MessageType.WTOrderBookItem, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Fields used as quantities or prices default to "0" and text fields to "", so a default item
  ''' sends "0" in those slots.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    IDLookup = ""
    DescriptionLookup = ""
    BuySell = ""
    TotalFillVolume = "0"
    CurrentVolume = "0"
    CurrentLimitPrice = "0"
    Status = ""
    SubmitTime = ""
    UniqueIDLookup = ""
    OrderType = ""
    AggregateTrade = ""
    AccountLookup = ""
    CurrentStopPrice = "0"
    PriceTypeLookup = ""
    AccountIDLookup = ""
    CurrentMaxShow = "0"
    ThrottleThreshold = "0"
  End Sub

  ''' <summary>
  ''' Writes 18 slots with 17 separators: the 15 fields, a constant "1" in slot 16, then
  ''' CurrentMaxShow and ThrottleThreshold.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim sb As New Text.StringBuilder

    sb.Append(Me.IDLookup)
    sb.Append("©")
    sb.Append(Me.DescriptionLookup)
    sb.Append("©")
    sb.Append(Me.BuySell)
    sb.Append("©")
    sb.Append(Me.TotalFillVolume)
    sb.Append("©")
    sb.Append(Me.CurrentVolume)
    sb.Append("©")
    sb.Append(Me.CurrentLimitPrice)
    sb.Append("©")
    sb.Append(Me.Status)
    sb.Append("©")
    sb.Append(Me.SubmitTime)
    sb.Append("©")
    sb.Append(Me.UniqueIDLookup)
    sb.Append("©")
    sb.Append(Me.OrderType)
    sb.Append("©")
    sb.Append(Me.AggregateTrade)
    sb.Append("©")
    sb.Append(Me.AccountLookup)
    sb.Append("©")
    sb.Append(Me.CurrentStopPrice)
    sb.Append("©")
    sb.Append(Me.PriceTypeLookup)
    sb.Append("©")
    sb.Append(Me.AccountIDLookup)
    sb.Append("©")
    ' Slot 16 always holds "1"; MsgWTOrderBookUpdate puts its PlaySound value in this same slot.
    sb.Append("1")
    sb.Append("©")
    sb.Append(Me.CurrentMaxShow)
    sb.Append("©")
    ' ThrottleThreshold is the final slot and gets no trailing separator.
    sb.Append(Me.ThrottleThreshold)

    sb.Append(m_sTerminator)

    Return System.Text.UnicodeEncoding.Unicode.GetBytes(sb.ToString)
  End Function

  ''' <summary>
  ''' The XML form has 17 attributes and omits the constant "1" that the byte form puts in slot 16.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xmlDoc As New XmlDocument
    Dim root As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
    xmlDoc.AppendChild(root)

    XMLUtil.SaveAttribute(root, "IDLookup", Me.IDLookup)
    XMLUtil.SaveAttribute(root, "DescriptionLookup", Me.DescriptionLookup)
    XMLUtil.SaveAttribute(root, "BuySell", Me.BuySell)
    XMLUtil.SaveAttribute(root, "TotalFillVolume", Me.TotalFillVolume)
    XMLUtil.SaveAttribute(root, "CurrentVolume", Me.CurrentVolume)
    XMLUtil.SaveAttribute(root, "CurrentLimitPrice", Me.CurrentLimitPrice)
    XMLUtil.SaveAttribute(root, "Status", Me.Status)
    XMLUtil.SaveAttribute(root, "SubmitTime", Me.SubmitTime)
    XMLUtil.SaveAttribute(root, "UniqueIDLookup", Me.UniqueIDLookup)
    XMLUtil.SaveAttribute(root, "OrderType", Me.OrderType)
    XMLUtil.SaveAttribute(root, "AggregateTrade", Me.AggregateTrade)
    XMLUtil.SaveAttribute(root, "AccountLookup", Me.AccountLookup)
    XMLUtil.SaveAttribute(root, "CurrentStopPrice", Me.CurrentStopPrice)
    XMLUtil.SaveAttribute(root, "PriceTypeLookup", Me.PriceTypeLookup)
    XMLUtil.SaveAttribute(root, "AccountIDLookup", Me.AccountIDLookup)
    XMLUtil.SaveAttribute(root, "CurrentMaxShow", Me.CurrentMaxShow)
    XMLUtil.SaveAttribute(root, "ThrottleThreshold", Me.ThrottleThreshold)

    Return root.OuterXml
  End Function
  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Throw New Exception("Not implemented")
  End Sub
End Class

''' <summary>
''' Names the order-book row to drop by its key, sent as the only slot.
''' </summary>
Public Class MsgWTOrderBookRemove
  Inherits WTMessage

  Private Const mciMessageVersion As Short = 2

  Public Key As String

  Public Sub New()
    MyBase.New(MessageType.WTOrderBookRemove, mciMessageVersion)
    Call InitMessageData()
  End Sub
  Public Sub New(ByVal sKey As String)
    MyBase.New(MessageType.WTOrderBookRemove, mciMessageVersion)
    Me.Key = sKey
  End Sub
  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
    MyBase.New(MessageType.WTOrderBookRemove, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    Me.Key = ""
  End Sub

  ''' <summary>
  ''' Example: Key "X1" gives "X1" plus the terminator.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim sb As New Text.StringBuilder

    sb.Append(Me.Key)

    sb.Append(m_sTerminator)

    Return System.Text.UnicodeEncoding.Unicode.GetBytes(sb.ToString)
  End Function

  Protected Overrides Function BuildMessageXML() As String
    Dim xmlDoc As New XmlDocument
    Dim root As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
    xmlDoc.AppendChild(root)

    XMLUtil.SaveAttribute(root, "Key", Me.Key)

    Return root.OuterXml
  End Function
  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Throw New Exception("Not implemented")
  End Sub
End Class

''' <summary>
''' Sends changed values for an existing order-book row in the same 18-slot layout as
''' MsgWTOrderBookItem, with the identifying first three slots left empty.
''' </summary>
Public Class MsgWTOrderBookUpdate
  Inherits WTMessage

  Private Const mciMessageVersion As Short = 2

  Public TotalFillVolume As String
  Public CurrentVolume As String
  Public CurrentLimitPrice As String
  Public Status As String
  Public SubmitTime As String
  Public UniqueIDLookup As String
  Public OrderType As String
  Public AggregateTrade As String
  Public AccountLookup As String
  Public CurrentStopPrice As String
  Public PriceTypeLookup As String
  Public AccountIDLookup As String
  Public PlaySound As String
  Public CurrentMaxShow As String
  Public ThrottleThreshold As String
  Public Sub New()
    MyBase.New(MessageType.WTOrderBookUpdate, mciMessageVersion)
    Call InitMessageData()
  End Sub

  ''' <summary>
  ''' Prefixes such as i and d do not match the String types; every value is stored as given.
  ''' ThrottleThreshold is not assigned here and stays Nothing.
  ''' </summary>
  Public Sub New(ByVal iTotalFillVolume As String, ByVal iCurrentVolume As String, ByVal dCurrentLimitPrice As String, ByVal sStatus As String, ByVal sSubmitTime As String, ByVal sUniqueIDLookup As String, ByVal sOrderType As String, ByVal sAggregateTrade As String, ByVal sAccountLookup As String, ByVal dCurrentStopPrice As String, ByVal sPriceTypeLookup As String, ByVal sAccountIDLookup As String, ByVal sPlaySound As String, ByVal iCurrentMakShow As String)
    MyBase.New(MessageType.WTOrderBookUpdate, mciMessageVersion)
    Me.TotalFillVolume = iTotalFillVolume
    Me.CurrentVolume = iCurrentVolume
    Me.CurrentLimitPrice = dCurrentLimitPrice
    Me.Status = sStatus
    Me.SubmitTime = sSubmitTime
    Me.UniqueIDLookup = sUniqueIDLookup
    Me.OrderType = sOrderType
    Me.AggregateTrade = sAggregateTrade
    Me.AccountLookup = sAccountLookup
    Me.CurrentStopPrice = dCurrentStopPrice
    Me.PriceTypeLookup = sPriceTypeLookup
    Me.AccountIDLookup = sAccountIDLookup
    Me.PlaySound = sPlaySound
    Me.CurrentMaxShow = iCurrentMakShow
  End Sub
  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
    MyBase.New(MessageType.WTOrderBookUpdate, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Unlike MsgWTOrderBookItem, volume and price fields default to ""; only PlaySound and
  ''' ThrottleThreshold start at "0".
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    TotalFillVolume = ""
    CurrentVolume = ""
    CurrentLimitPrice = ""
    Status = ""
    SubmitTime = ""
    UniqueIDLookup = ""
    OrderType = ""
    AggregateTrade = ""
    AccountLookup = ""
    CurrentStopPrice = ""
    PriceTypeLookup = ""
    AccountIDLookup = ""
    PlaySound = "0"
    CurrentMaxShow = ""
    ThrottleThreshold = "0"
  End Sub

  ''' <summary>
  ''' Slots line up with MsgWTOrderBookItem: TotalFillVolume is slot 4 in both, and PlaySound takes
  ''' slot 16 where the item sends "1".
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim sb As New Text.StringBuilder

    ' These three empty slots stand where the item message sends IDLookup, DescriptionLookup and
    ' BuySell; removing them would shift every later slot.
    sb.Append("")
    sb.Append("©")
    sb.Append("")
    sb.Append("©")
    sb.Append("")
    sb.Append("©")
    sb.Append(Me.TotalFillVolume)
    sb.Append("©")
    sb.Append(Me.CurrentVolume)
    sb.Append("©")
    sb.Append(Me.CurrentLimitPrice)
    sb.Append("©")
    sb.Append(Me.Status)
    sb.Append("©")
    sb.Append(Me.SubmitTime)
    sb.Append("©")
    sb.Append(Me.UniqueIDLookup)
    sb.Append("©")
    sb.Append(Me.OrderType)
    sb.Append("©")
    sb.Append(Me.AggregateTrade)
    sb.Append("©")
    sb.Append(Me.AccountLookup)
    sb.Append("©")
    sb.Append(Me.CurrentStopPrice)
    sb.Append("©")
    sb.Append(Me.PriceTypeLookup)
    sb.Append("©")
    sb.Append(Me.AccountIDLookup)
    sb.Append("©")
    ' Default "0"; whatever string the caller passed goes out unchanged.
    sb.Append(Me.PlaySound)
    sb.Append("©")
    sb.Append(Me.CurrentMaxShow)
    sb.Append("©")
    sb.Append(Me.ThrottleThreshold)

    sb.Append(m_sTerminator)

    Return System.Text.UnicodeEncoding.Unicode.GetBytes(sb.ToString)
  End Function

  ''' <summary>
  ''' The XML form lists only this class's 15 fields and has no placeholders for the three empty
  ''' leading slots.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xmlDoc As New XmlDocument
    Dim root As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
    xmlDoc.AppendChild(root)

    XMLUtil.SaveAttribute(root, "TotalFillVolume", Me.TotalFillVolume)
    XMLUtil.SaveAttribute(root, "CurrentVolume", Me.CurrentVolume)
    XMLUtil.SaveAttribute(root, "CurrentLimitPrice", Me.CurrentLimitPrice)
    XMLUtil.SaveAttribute(root, "Status", Me.Status)
    XMLUtil.SaveAttribute(root, "SubmitTime", Me.SubmitTime)
    XMLUtil.SaveAttribute(root, "UniqueIDLookup", Me.UniqueIDLookup)
    XMLUtil.SaveAttribute(root, "OrderType", Me.OrderType)
    XMLUtil.SaveAttribute(root, "AggregateTrade", Me.AggregateTrade)
    XMLUtil.SaveAttribute(root, "AccountLookup", Me.AccountLookup)
    XMLUtil.SaveAttribute(root, "CurrentStopPrice", Me.CurrentStopPrice)
    XMLUtil.SaveAttribute(root, "PriceTypeLookup", Me.PriceTypeLookup)
    XMLUtil.SaveAttribute(root, "AccountIDLookup", Me.AccountIDLookup)
    XMLUtil.SaveAttribute(root, "PlaySound", Me.PlaySound)
    XMLUtil.SaveAttribute(root, "CurrentMaxShow", Me.CurrentMaxShow)
    XMLUtil.SaveAttribute(root, "ThrottleThreshold", Me.ThrottleThreshold)

    Return root.OuterXml
  End Function
  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Throw New Exception("Not implemented")
  End Sub
End Class
#End Region

#Region "T4 Chart Updates"
''' <summary>
''' A marker message with no payload: the byte form is only the terminator, and the XML form is an
''' empty element.
''' </summary>
Public Class MsgWTBadReportDate
  Inherits WTMessage

  Private Const mciMessageVersion As Short = 2

  Public Sub New()
    MyBase.New(MessageType.WTBadReportDate, mciMessageVersion)
  End Sub
  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
    MyBase.New(MessageType.WTBadReportDate, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim sb As New Text.StringBuilder

    sb.Append(m_sTerminator)

    Return System.Text.UnicodeEncoding.Unicode.GetBytes(sb.ToString)
  End Function

  Protected Overrides Function BuildMessageXML() As String
    Dim xmlDoc As New XmlDocument
    Dim root As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
    xmlDoc.AppendChild(root)

    Return root.OuterXml
  End Function
  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Throw New Exception("Not implemented")
  End Sub
End Class

''' <summary>
''' A marker message with no payload, built the same way as MsgWTBadReportDate.
''' </summary>
Public Class MsgWTHistoryFailed
  Inherits WTMessage

  Private Const mciMessageVersion As Short = 2

  Public Sub New()
    MyBase.New(MessageType.WTHistoryFailed, mciMessageVersion)
  End Sub
  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
    MyBase.New(MessageType.WTHistoryFailed, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim sb As New Text.StringBuilder

    sb.Append(m_sTerminator)

    Return System.Text.UnicodeEncoding.Unicode.GetBytes(sb.ToString)
  End Function

  Protected Overrides Function BuildMessageXML() As String
    Dim xmlDoc As New XmlDocument
    Dim root As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
    xmlDoc.AppendChild(root)

    Return root.OuterXml
  End Function
  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Throw New Exception("Not implemented")
  End Sub
End Class

''' <summary>
''' A marker message with no payload; only the type separates it from MsgWTHistoryFailed.
''' </summary>
Public Class MsgWTHistoryReady
  Inherits WTMessage

  Private Const mciMessageVersion As Short = 2

  Public Sub New()
    MyBase.New(MessageType.WTHistoryReady, mciMessageVersion)
  End Sub
  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
    MyBase.New(MessageType.WTHistoryReady, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim sb As New Text.StringBuilder

    sb.Append(m_sTerminator)

    Return System.Text.UnicodeEncoding.Unicode.GetBytes(sb.ToString)
  End Function

  Protected Overrides Function BuildMessageXML() As String
    Dim xmlDoc As New XmlDocument
    Dim root As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
    xmlDoc.AppendChild(root)

    Return root.OuterXml
  End Function
  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Throw New Exception("Not implemented")
  End Sub
End Class
#End Region

#Region "Fill Reports"
''' <summary>
''' Reports one fill as 12 string slots, in the order the fields are declared.
''' </summary>
Public Class MsgWTOrderFillReport
  Inherits WTMessage

  Private Const mciMessageVersion As Short = 2

  Public SubmitTime As String
  Public Account As String
  Public Market As String
  Public BuySell As String
  Public Volume As String
  Public Price As String
  Public PriceType As String
  Public ExchangeTime As String
  Public ExchangeTradeID As String
  Public Username As String
  Public AccountID As String
  Public UniqueID As String

  Public Sub New()
    MyBase.New(MessageType.WTOrderFillReport, mciMessageVersion)
    Call InitMessageData()
  End Sub

  ''' <summary>
  ''' Parameters map one-to-one onto the fields in declaration order, and InitMessageData is not
  ''' called because every field is assigned.
  ''' </summary>
  Public Sub New(ByVal sSubmitTime As String, ByVal sAccount As String, ByVal sMarket As String, ByVal sBuySell As String, ByVal sVolume As String, ByVal sPrice As String, ByVal sPriceType As String, ByVal sExchangeTime As String, ByVal sExchangeTradeID As String, ByVal sUsername As String, ByVal sAccountID As String, ByVal sUniqueID As String)
    MyBase.New(MessageType.WTOrderFillReport, mciMessageVersion)
    Me.SubmitTime = sSubmitTime
    Me.Account = sAccount
    Me.Market = sMarket
    Me.BuySell = sBuySell
    Me.Volume = sVolume
    Me.Price = sPrice
    Me.PriceType = sPriceType
    Me.ExchangeTime = sExchangeTime
    Me.ExchangeTradeID = sExchangeTradeID
    Me.Username = sUsername
    Me.AccountID = sAccountID
    Me.UniqueID = sUniqueID
  End Sub
  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
    MyBase.New(MessageType.WTOrderFillReport, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    SubmitTime = ""
    Account = ""
    Market = ""
    BuySell = ""
    Volume = ""
    Price = ""
    PriceType = ""
    ExchangeTime = ""
    ExchangeTradeID = ""
    Username = ""
    AccountID = ""
    UniqueID = ""
  End Sub

  ''' <summary>
  ''' Writes 12 slots with 11 separators; a default report sends eleven "©" characters and then the
  ''' terminator.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim sb As New Text.StringBuilder

    sb.Append(Me.SubmitTime)
    sb.Append("©")
    sb.Append(Me.Account)
    sb.Append("©")
    sb.Append(Me.Market)
    sb.Append("©")
    sb.Append(Me.BuySell)
    sb.Append("©")
    sb.Append(Me.Volume)
    sb.Append("©")
    sb.Append(Me.Price)
    sb.Append("©")
    sb.Append(Me.PriceType)
    sb.Append("©")
    sb.Append(Me.ExchangeTime)
    sb.Append("©")
    sb.Append(Me.ExchangeTradeID)
    sb.Append("©")
    sb.Append(Me.Username)
    sb.Append("©")
    sb.Append(Me.AccountID)
    sb.Append("©")
    ' UniqueID is the last slot, so the terminator follows it directly.
    sb.Append(Me.UniqueID)

    sb.Append(m_sTerminator)

    Return System.Text.UnicodeEncoding.Unicode.GetBytes(sb.ToString)
  End Function

  ''' <summary>
  ''' Attribute names match the field names, one attribute per slot of the byte form.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xmlDoc As New XmlDocument
    Dim root As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
    xmlDoc.AppendChild(root)

    XMLUtil.SaveAttribute(root, "SubmitTime", Me.SubmitTime)
    XMLUtil.SaveAttribute(root, "Account", Me.Account)
    XMLUtil.SaveAttribute(root, "Market", Me.Market)
    XMLUtil.SaveAttribute(root, "BuySell", Me.BuySell)
    XMLUtil.SaveAttribute(root, "Volume", Me.Volume)
    XMLUtil.SaveAttribute(root, "Price", Me.Price)
    XMLUtil.SaveAttribute(root, "PriceType", Me.PriceType)
    XMLUtil.SaveAttribute(root, "ExchangeTime", Me.ExchangeTime)
    XMLUtil.SaveAttribute(root, "ExchangeTradeID", Me.ExchangeTradeID)
    XMLUtil.SaveAttribute(root, "Username", Me.Username)
    XMLUtil.SaveAttribute(root, "AccountID", Me.AccountID)
    XMLUtil.SaveAttribute(root, "UniqueID", Me.UniqueID)

    Return root.OuterXml
  End Function
  ''' <summary>
  ''' Throws for any input, as in every class in this file.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Throw New Exception("Not implemented")
  End Sub
End Class
#End Region
