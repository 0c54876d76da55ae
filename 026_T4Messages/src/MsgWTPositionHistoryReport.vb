' Carries one position-history row as seven free-text fields (account and market lookups, RPL,
' overnight, pit, buys and sells), and renders it as a delimited UTF-16 record or as a single XML
' element. The parameterless constructor empties every field through InitMessageData. The field
' constructor copies its arguments without that step.
Imports Microsoft.VisualBasic.Strings
Imports System.Text
Imports System.Xml

''' <summary>
''' Message containing Position History Report.
''' </summary>
Public Class MsgWTPositionHistoryReport
   Inherits WTMessage

   ''' <summary>
   ''' The version used when building, and the latest version when reading received bytes.
   ''' </summary>
   Private Const mciMessageVersion As Short = 2

   ' Message contents
   Public AccountLookup As String
   Public MarketLookup As String
   Public RPL As String
   Public Overnight As String
   Public Pit As String
   Public Buys As String
   Public Sells As String

   ''' <summary>
   ''' Constructor.
   ''' </summary>
   Public Sub New()

      MyBase.New(MessageType.WTPositionHistoryReport, mciMessageVersion)

      InitMessageData()

   End Sub 'New


   ''' <summary>
   ''' Constructor.
   ''' </summary>
   Public Sub New(ByVal sAccountLookup As String,
                  ByVal sMarketLookup As String,
                  ByVal sRPL As String,
                  ByVal sOvernight As String,
                  ByVal sPit As String,
                  ByVal sBuys As String,
                  ByVal sSells As String)

      MyBase.New(MessageType.WTPositionHistoryReport, mciMessageVersion)

      ' Nothing arguments are kept as Nothing, and Append treats them as empty when the bytes are
      ' built.
      Me.AccountLookup = sAccountLookup
      Me.MarketLookup = sMarketLookup
      Me.RPL = sRPL
      Me.Overnight = sOvernight
      Me.Pit = sPit
      Me.Buys = sBuys
      Me.Sells = sSells

   End Sub 'New

   ''' <summary>
   ''' Constuctor.
   ''' </summary>
   ''' <param name="pbData">Message data - from socket.</param>
   ''' <remarks>Creates message and calls virtual method ParseMessageBytes()
   ''' to parse the message.</remarks>
   Public Sub New(ByVal piMessageVersion As Short,
                  ByVal pbData As Byte())
      ' Uses WTMessage's protected byte constructor, which sets MessageCategory.Order instead of
      ' Misc.
      MyBase.New(MessageType.WTPositionHistoryReport, piMessageVersion, mciMessageVersion, pbData)
   End Sub

   ''' <summary>
   ''' Initialize message content structures.
   ''' </summary>
   Protected Overrides Sub InitMessageData()
      Me.AccountLookup = ""
      Me.MarketLookup = ""
      Me.RPL = ""
      Me.Overnight = ""
      Me.Pit = ""
      Me.Buys = ""
      Me.Sells = ""
   End Sub


   Protected Overrides Function BuildMessageBytes() As Byte()
      Dim stbMsg As New System.Text.StringBuilder

      ' Values are written as given, so one that contains © or CRLF would break the field split.
      stbMsg.Append(Me.AccountLookup)
      stbMsg.Append(WTMessage.m_sDeliminator)
      stbMsg.Append(Me.MarketLookup)
      stbMsg.Append(WTMessage.m_sDeliminator)
      stbMsg.Append(Me.RPL)
      stbMsg.Append(WTMessage.m_sDeliminator)
      stbMsg.Append(Me.Overnight)
      stbMsg.Append(WTMessage.m_sDeliminator)
      stbMsg.Append(Me.Pit)
      stbMsg.Append(WTMessage.m_sDeliminator)
      stbMsg.Append(Me.Buys)
      stbMsg.Append(WTMessage.m_sDeliminator)
      stbMsg.Append(Me.Sells)
      ' Seven fields need six separators. With every field empty, the record is 6 + 2 = 8
      ' characters, which is 16 bytes in UTF-16.
      stbMsg.Append(WTMessage.m_sTerminator)

      Return System.Text.Encoding.Unicode.GetBytes(stbMsg.ToString)
   End Function

   Protected Overrides Function BuildMessageXML() As String
      Dim xmlDocument As New XmlDocument
      Dim xmlNode As XmlNode

      ' The element is named WTPositionHistoryReport from the enum, with one attribute per field
      ' in wire order.
      xmlNode = xmlDocument.CreateNode(XmlNodeType.Element, MyBase.MessageType.ToString, "")
      xmlDocument.AppendChild(xmlNode)

      XMLUtil.SaveAttribute(xmlNode, "AccountLookup", Me.AccountLookup)
      XMLUtil.SaveAttribute(xmlNode, "MarketLookup", Me.MarketLookup)
      XMLUtil.SaveAttribute(xmlNode, "RPL", Me.RPL)
      XMLUtil.SaveAttribute(xmlNode, "Overnight", Me.Overnight)
      XMLUtil.SaveAttribute(xmlNode, "Pit", Me.Pit)
      XMLUtil.SaveAttribute(xmlNode, "Buys", Me.Buys)
      XMLUtil.SaveAttribute(xmlNode, "Sells", Me.Sells)

      Return xmlNode.OuterXml
   End Function

   Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
      Throw New Exception("Not implemented")
   End Sub

End Class 'MsgWTPositionHistoryReport
