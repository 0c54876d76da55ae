' Carries one order-history report row as fourteen free-text fields and renders it for the wire or
' as XML. A row is filled either by the parameterless constructor, which sets every field to an
' empty string through InitMessageData, or by the field constructor, which copies each argument as
' given. BuildMessageBytes joins the fields in declaration order with WTMessage.m_sDeliminator and
' ends with m_sTerminator. BuildMessageXML writes the same fields as attributes of one element
' named after the message type.
Imports Microsoft.VisualBasic.Strings
Imports System.Text
Imports System.Xml

''' <summary>
''' Message containing Order History Reports.
''' </summary>
Public Class MsgWTOrderHistoryReport
   Inherits WTMessage

   ''' <summary>
   ''' Sent as the version on built messages, and as the latest version when a message is
   ''' constructed from bytes.
   ''' </summary>
   Private Const mciMessageVersion As Short = 2

   ' Message contents
   Public SubmitTime As String
   Public Account As String
   Public Market As String
   Public BuySell As String
   Public Volume As String
   Public OrderType As String
   Public Status As String
   Public Activation As String
   Public ExecutingLoginID As String
   Public ExchangeLoginID As String
   Public Username As String
   Public UserAddress As String
   Public AccountID As String
   Public UniqueID As String

   ''' <summary>
   ''' Constructor.
   ''' </summary>
   Public Sub New()

      MyBase.New(MessageType.WTOrderHistoryReport, mciMessageVersion)

      InitMessageData()

   End Sub 'New


   ''' <summary>
   ''' Constructor.
   ''' </summary>
   Public Sub New(ByVal sSubmitTime As String,
                  ByVal sAccount As String,
                  ByVal sMarket As String,
                  ByVal sBuySell As String,
                  ByVal sVolume As String,
                  ByVal sOrderType As String,
                  ByVal sStatus As String,
                  ByVal sActivation As String,
                  ByVal sExecutingLoginID As String,
                  ByVal sExchangeLoginID As String,
                  ByVal sUsername As String,
                  ByVal sUserAddress As String,
                  ByVal sAccountID As String,
                  ByVal sUniqueID As String)

      ' Unlike the parameterless constructor, this one skips InitMessageData, so a Nothing
      ' argument stays Nothing. StringBuilder.Append writes nothing for it, so it serializes like
      ' an empty string.
      MyBase.New(MessageType.WTOrderHistoryReport, mciMessageVersion)

      Me.SubmitTime = sSubmitTime
      Me.Account = sAccount
      Me.Market = sMarket
      Me.BuySell = sBuySell
      Me.Volume = sVolume
      Me.OrderType = sOrderType
      Me.Status = sStatus
      Me.Activation = sActivation
      Me.ExecutingLoginID = sExecutingLoginID
      Me.ExchangeLoginID = sExchangeLoginID
      Me.Username = sUsername
      Me.UserAddress = sUserAddress
      Me.AccountID = sAccountID
      Me.UniqueID = sUniqueID

   End Sub 'New

   ''' <summary>
   ''' Constuctor.
   ''' </summary>
   ''' <param name="pbData">Message data - from socket.</param>
   ''' <remarks>Creates message and calls virtual method ParseMessageBytes()
   ''' to parse the message.</remarks>
   Public Sub New(ByVal piMessageVersion As Short,
                  ByVal pbData As Byte())
      ' Goes through WTMessage's protected byte constructor, which files the message under
      ' MessageCategory.Order, whereas the other constructors reach the Misc category.
      MyBase.New(MessageType.WTOrderHistoryReport, piMessageVersion, mciMessageVersion, pbData)
   End Sub

   ''' <summary>
   ''' Initialize message content structures.
   ''' </summary>
   Protected Overrides Sub InitMessageData()
      Me.SubmitTime = ""
      Me.Account = ""
      Me.Market = ""
      Me.BuySell = ""
      Me.Volume = ""
      Me.OrderType = ""
      Me.Status = ""
      Me.Activation = ""
      Me.ExecutingLoginID = ""
      Me.ExchangeLoginID = ""
      Me.Username = ""
      Me.UserAddress = ""
      Me.AccountID = ""
      Me.UniqueID = ""
   End Sub


   Protected Overrides Function BuildMessageBytes() As Byte()
      Dim stbMsg As New System.Text.StringBuilder

      ' Field order here is the wire order. Values are not escaped, so a field containing © or a
      ' line break would shift every later field when the record is split.
      stbMsg.Append(Me.SubmitTime)
      stbMsg.Append(WTMessage.m_sDeliminator)
      stbMsg.Append(Me.Account)
      stbMsg.Append(WTMessage.m_sDeliminator)
      stbMsg.Append(Me.Market)
      stbMsg.Append(WTMessage.m_sDeliminator)
      stbMsg.Append(Me.BuySell)
      stbMsg.Append(WTMessage.m_sDeliminator)
      stbMsg.Append(Me.Volume)
      stbMsg.Append(WTMessage.m_sDeliminator)
      stbMsg.Append(Me.OrderType)
      stbMsg.Append(WTMessage.m_sDeliminator)
      stbMsg.Append(Me.Status)
      stbMsg.Append(WTMessage.m_sDeliminator)
      stbMsg.Append(Me.Activation)
      stbMsg.Append(WTMessage.m_sDeliminator)
      stbMsg.Append(Me.ExecutingLoginID)
      stbMsg.Append(WTMessage.m_sDeliminator)
      stbMsg.Append(Me.ExchangeLoginID)
      stbMsg.Append(WTMessage.m_sDeliminator)
      stbMsg.Append(Me.Username)
      stbMsg.Append(WTMessage.m_sDeliminator)
      stbMsg.Append(Me.UserAddress)
      stbMsg.Append(WTMessage.m_sDeliminator)
      stbMsg.Append(Me.AccountID)
      stbMsg.Append(WTMessage.m_sDeliminator)
      stbMsg.Append(Me.UniqueID)
      ' Fourteen fields give thirteen separators. For example, SubmitTime "09:30" and Account "A1"
      ' with the rest empty make 5 + 2 + 13 + 2 = 22 characters.
      stbMsg.Append(WTMessage.m_sTerminator)

      ' UTF-16 little-endian uses two bytes per character and adds no byte-order mark, so the
      ' 22-character example becomes 44 bytes.
      Return System.Text.Encoding.Unicode.GetBytes(stbMsg.ToString)
   End Function

   Protected Overrides Function BuildMessageXML() As String
      Dim xmlDocument As New XmlDocument
      Dim xmlNode As XmlNode

      ' The element name is the enum member's name, WTOrderHistoryReport, with no namespace.
      xmlNode = xmlDocument.CreateNode(XmlNodeType.Element, MyBase.MessageType.ToString, "")
      xmlDocument.AppendChild(xmlNode)

      XMLUtil.SaveAttribute(xmlNode, "SubmitTime", Me.SubmitTime)
      XMLUtil.SaveAttribute(xmlNode, "Account", Me.Account)
      XMLUtil.SaveAttribute(xmlNode, "Market", Me.Market)
      XMLUtil.SaveAttribute(xmlNode, "BuySell", Me.BuySell)
      XMLUtil.SaveAttribute(xmlNode, "Volume", Me.Volume)
      XMLUtil.SaveAttribute(xmlNode, "OrderType", Me.OrderType)
      XMLUtil.SaveAttribute(xmlNode, "Status", Me.Status)
      XMLUtil.SaveAttribute(xmlNode, "Activation", Me.Activation)
      XMLUtil.SaveAttribute(xmlNode, "ExecutingLoginID", Me.ExecutingLoginID)
      XMLUtil.SaveAttribute(xmlNode, "ExchangeLoginID", Me.ExchangeLoginID)
      XMLUtil.SaveAttribute(xmlNode, "Username", Me.Username)
      XMLUtil.SaveAttribute(xmlNode, "UserAddress", Me.UserAddress)
      XMLUtil.SaveAttribute(xmlNode, "AccountID", Me.AccountID)
      XMLUtil.SaveAttribute(xmlNode, "UniqueID", Me.UniqueID)

      ' Only the element's markup is returned, without an XML declaration.
      Return xmlNode.OuterXml
   End Function

   Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
      Throw New Exception("Not implemented")
   End Sub

End Class 'MsgWTOrderHistoryReport
