' Reports a quote pull for a contract at an exchange. It carries the market reference, the reason,
' whether GTC orders are included, and the exchange's timestamp. The binary layout is fixed:
' length-prefixed UTF-8 strings, a raw Int32 expiry, a one-byte Boolean and the timestamp as Int64
' ticks. These are read back in the same order with no version checks.
Option Explicit On
Option Strict On
Imports System.IO

Public Class MsgExchangeQuotePull
  Inherits Message
  Private Const mciMessageVersion As Int16 = 1

  Public ExchangeID As String
  Public ContractID As String
  ''' <summary>
  ''' Carried as a plain Int32, with no conversion in either direction.
  ''' </summary>
  Public ExpiryDate As Int32
  Public MarketRef As String
  Public Reason As String
  Public PullGTCOrders As Boolean
  ''' <summary>
  ''' Round-trips through Ticks, so the instant survives but DateTimeKind does not: a parsed value
  ''' always has Kind Unspecified.
  ''' </summary>
  Public ExchangeTime As DateTime

  Public Sub New()
    MyBase.New(MessageType.ExchangeQuotePull, MessageCategory.Order, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
    MyBase.New(MessageType.ExchangeQuotePull, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData, True)
  End Sub

  Protected Overrides Sub InitMessageData()
    ExchangeID = ""
    ContractID = ""
    MarketRef = ""
    Reason = ""
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim loWriter As New BinaryWriter(loStream, System.Text.Encoding.UTF8)

    loWriter.Write(IfNull(ExchangeID, ""))
    loWriter.Write(IfNull(ContractID, ""))
    loWriter.Write(ExpiryDate)
    loWriter.Write(IfNull(MarketRef, ""))
    loWriter.Write(IfNull(Reason, ""))
    loWriter.Write(PullGTCOrders)
    loWriter.Write(ExchangeTime.Ticks)
    Return loStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim loStream As New MemoryStream(pbData)
    Dim loReader As New BinaryReader(loStream, System.Text.Encoding.UTF8)

    ' IDs are kept exactly as received; none is upper-cased on read.
    ExchangeID = loReader.ReadString
    ContractID = loReader.ReadString
    ExpiryDate = loReader.ReadInt32
    MarketRef = loReader.ReadString
    Reason = loReader.ReadString
    PullGTCOrders = loReader.ReadBoolean
    ExchangeTime = New DateTime(loReader.ReadInt64)

  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim loXMLDoc As New Xml.XmlDocument
    Dim loRoot As Xml.XmlNode = loXMLDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")

    loXMLDoc.AppendChild(loRoot)

    XMLUtil.SaveAttribute(loRoot, "ExchangeID", ExchangeID)
    XMLUtil.SaveAttribute(loRoot, "ContractID", ContractID)
    XMLUtil.SaveAttribute(loRoot, "ExpiryDate", ExpiryDate.ToString)
    XMLUtil.SaveAttribute(loRoot, "MarketRef", MarketRef)
    XMLUtil.SaveAttribute(loRoot, "Reason", Reason)
    XMLUtil.SaveAttribute(loRoot, "PullGTCOrders", PullGTCOrders.ToString)
    ' DateTime.ToString uses the current culture's format, so this attribute text varies with
    ' machine settings.
    XMLUtil.SaveAttribute(loRoot, "ExchangeTime", ExchangeTime.ToString)

    Return loRoot.OuterXml
  End Function
End Class
