' Carries one order-leg report row, including price and exchange trade details, as twelve
' free-text fields, and renders it either as a delimited UTF-16 record or as a single XML element.
' Fields start empty through InitMessageData when the parameterless constructor is used, or take
' the caller's values from the field constructor. BuildMessageBytes and BuildMessageXML both emit
' the fields in declaration order. A change to the field list therefore has to be made in both of
' them, as well as in InitMessageData and the field constructor.
Imports Microsoft.VisualBasic.Strings
Imports System.Text
Imports System.Xml

''' <summary>
''' Message containing Order Leg Reports.
''' </summary>
Public Class MsgWTOrderLegReport
   Inherits WTMessage

   ''' <summary>
   ''' Also passed as the latest version when building from received bytes. In that case the byte
   ''' constructor's piMessageVersion is the version read.
   ''' </summary>
   Private Const mciMessageVersion As Short = 2

   ' Message contents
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

   ''' <summary>
   ''' Constructor.
   ''' </summary>
   Public Sub New()

      MyBase.New(MessageType.WTOrderLegReport, mciMessageVersion)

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
                  ByVal sPrice As String,
                  ByVal sPriceType As String,
                  ByVal sExchangeTime As String,
                  ByVal sExchangeTradeID As String,
                  ByVal sUsername As String,
                  ByVal sAccountID As String,
                  ByVal sUniqueID As String)

      ' There is no InitMessageData call here, so Nothing arguments stay Nothing and are written
      ' as empty fields by StringBuilder.Append.
      MyBase.New(MessageType.WTOrderLegReport, mciMessageVersion)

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

   End Sub 'New

   ''' <summary>
   ''' Constuctor.
   ''' </summary>
   ''' <param name="pbData">Message data - from socket.</param>
   ''' <remarks>Creates message and calls virtual method ParseMessageBytes()
   ''' to parse the message.</remarks>
   Public Sub New(ByVal piMessageVersion As Short,
                  ByVal pbData As Byte())
      ' Routed through WTMessage's protected constructor, which uses MessageCategory.Order rather
      ' than the Misc category used by the other constructors.
      MyBase.New(MessageType.WTOrderLegReport, piMessageVersion, mciMessageVersion, pbData)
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
      Me.Price = ""
      Me.PriceType = ""
      Me.ExchangeTime = ""
      Me.ExchangeTradeID = ""
      Me.Username = ""
      Me.AccountID = ""
      Me.UniqueID = ""
   End Sub


   Protected Overrides Function BuildMessageBytes() As Byte()
      Dim stbMsg As New System.Text.StringBuilder

      ' Price and Volume travel as text exactly as given, with no number formatting. Values are
      ' not escaped, so a © or line break inside one would break the field split.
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
      stbMsg.Append(Me.Price)
      stbMsg.Append(WTMessage.m_sDeliminator)
      stbMsg.Append(Me.PriceType)
      stbMsg.Append(WTMessage.m_sDeliminator)
      stbMsg.Append(Me.ExchangeTime)
      stbMsg.Append(WTMessage.m_sDeliminator)
      stbMsg.Append(Me.ExchangeTradeID)
      stbMsg.Append(WTMessage.m_sDeliminator)
      stbMsg.Append(Me.Username)
      stbMsg.Append(WTMessage.m_sDeliminator)
      stbMsg.Append(Me.AccountID)
      stbMsg.Append(WTMessage.m_sDeliminator)
      stbMsg.Append(Me.UniqueID)
      ' Twelve fields need eleven separators before the CRLF. With only Price "101.5" set, the
      ' record is 5 + 11 + 2 = 18 characters.
      stbMsg.Append(WTMessage.m_sTerminator)

      ' Encoding.Unicode gives two bytes per character, so that example is 36 bytes.
      Return System.Text.Encoding.Unicode.GetBytes(stbMsg.ToString)
   End Function

   Protected Overrides Function BuildMessageXML() As String
      Dim xmlDocument As New XmlDocument
      Dim xmlNode As XmlNode

      ' The element is named after the MessageType member, here WTOrderLegReport.
      xmlNode = xmlDocument.CreateNode(XmlNodeType.Element, MyBase.MessageType.ToString, "")
      xmlDocument.AppendChild(xmlNode)

      XMLUtil.SaveAttribute(xmlNode, "SubmitTime", Me.SubmitTime)
      XMLUtil.SaveAttribute(xmlNode, "Account", Me.Account)
      XMLUtil.SaveAttribute(xmlNode, "Market", Me.Market)
      XMLUtil.SaveAttribute(xmlNode, "BuySell", Me.BuySell)
      XMLUtil.SaveAttribute(xmlNode, "Volume", Me.Volume)
      XMLUtil.SaveAttribute(xmlNode, "Price", Me.Price)
      XMLUtil.SaveAttribute(xmlNode, "PriceType", Me.PriceType)
      XMLUtil.SaveAttribute(xmlNode, "ExchangeTime", Me.ExchangeTime)
      XMLUtil.SaveAttribute(xmlNode, "ExchangeTradeID", Me.ExchangeTradeID)
      XMLUtil.SaveAttribute(xmlNode, "Username", Me.Username)
      XMLUtil.SaveAttribute(xmlNode, "AccountID", Me.AccountID)
      XMLUtil.SaveAttribute(xmlNode, "UniqueID", Me.UniqueID)

      ' Returns just this element's markup.
      Return xmlNode.OuterXml
   End Function

   Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
      Throw New Exception("Not implemented")
   End Sub

End Class 'MsgWTOrderLegReport
