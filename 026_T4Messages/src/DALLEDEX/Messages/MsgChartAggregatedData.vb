' Carries a chart data response whose payload is a byte block, together with the trade-date range,
' the last trade time and the active market. It extends MsgChartDataResponseBase, which supplies
' RequestID, Status, StatusMessage and Flags. BuildMessageBytes writes those fields first and then
' this class's fields, and ParseMessageBytes reads them in the identical order.
Imports T4.Messages
Imports System.IO
Imports System.Text
Imports System.Xml

Namespace Global.T4.Messages
  Public Class MsgChartAggregatedData
    Inherits MsgChartDataResponseBase

    ''' <summary>
    ''' The current layout version, passed to the base by both constructors; the second constructor
    ''' also passes the version received with the bytes.
    ''' </summary>
    Private Const mciMessageVersion As Int16 = 1
    Public TradeDateStart As Date
    Public TradeDateEnd As Date
    Public LastTradeTime As Date
    Public ActiveMarket As String = ""
    Public Data() As Byte

    Public Sub New()
      MyBase.New(MessageType.ChartAggregatedData, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
      MyBase.New(MessageType.ChartAggregatedData, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Resets the base's RequestID and StatusMessage as well as this class's fields, leaving Data
    ''' as an empty array rather than Nothing.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
      RequestID = ""
      StatusMessage = ""
      TradeDateStart = Date.MinValue
      TradeDateEnd = Date.MinValue
      LastTradeTime = Date.MinValue
      ActiveMarket = ""
      Data = New Byte() {}
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
      Dim lmsMessage As New MemoryStream()
      Dim lbwWriter As New BinaryWriter(lmsMessage, Encoding.UTF8)

      Message.WriteShortString(lbwWriter, RequestID)
      Message.WriteInt(lbwWriter, Convert.ToInt32(Status), Message.IntSize.Int)
      ' StatusMessage uses BinaryWriter's own length-prefixed UTF-8 string format, unlike
      ' RequestID and ActiveMarket, which go through Message.WriteShortString, so ReadString must
      ' read it back.
      lbwWriter.Write(StatusMessage)
      Message.WriteInt(lbwWriter, Convert.ToInt32(Flags), Message.IntSize.Int)
      ' Dates travel as Int64 Ticks, and New DateTime(ticks) restores the value but not its Kind.
      lbwWriter.Write(TradeDateStart.Ticks)
      lbwWriter.Write(TradeDateEnd.Ticks)
      lbwWriter.Write(LastTradeTime.Ticks)
      Message.WriteShortString(lbwWriter, ActiveMarket)
      ' This is a length prefix followed by the raw bytes, so an empty Data writes 0 and nothing
      ' after it.
      Message.WriteInt(lbwWriter, Data.Length, Message.IntSize.Int)
      lbwWriter.Write(Data)

      Return lmsMessage.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
      Dim lmsMessage As New MemoryStream(pbData)
      Dim lbrReader As New BinaryReader(lmsMessage, Encoding.UTF8)

      RequestID = Message.ReadShortString(lbrReader)
      Status = CType(Message.ReadInt(lbrReader, Message.IntSize.Int), ChartRequestStatus)
      StatusMessage = lbrReader.ReadString()
      Flags = CType(Message.ReadInt(lbrReader, Message.IntSize.Int), ChartDataResponseFlags)
      TradeDateStart = New DateTime(lbrReader.ReadInt64())
      TradeDateEnd = New DateTime(lbrReader.ReadInt64())
      LastTradeTime = New DateTime(lbrReader.ReadInt64())
      ActiveMarket = Message.ReadShortString(lbrReader)
      Dim liDataLen As Integer = Message.ReadInt(lbrReader, Message.IntSize.Int)
      ' A zero or negative length yields an empty array, so Data is never Nothing after parsing;
      ' ReadBytes returns fewer bytes than requested if the stream ends early.
      If liDataLen > 0 Then
        Data = lbrReader.ReadBytes(liDataLen)
      Else
        Data = New Byte() {}
      End If
    End Sub

    Protected Overrides Function BuildMessageXML() As String
      Dim ldoXMLDoc As New XmlDocument
      Dim lbnBaseNode = ldoXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
      ldoXMLDoc.AppendChild(lbnBaseNode)

      XMLUtil.SaveAttribute(lbnBaseNode, "RequestID", RequestID.ToString)
      XMLUtil.SaveAttribute(lbnBaseNode, "Status", Status.ToString)
      XMLUtil.SaveAttribute(lbnBaseNode, "StatusMessage", StatusMessage.ToString)
      XMLUtil.SaveAttribute(lbnBaseNode, "Flags", Flags.ToString)
      ' The trade dates are shown to the day only, and LastTradeTime to the millisecond. Data is
      ' summarised by its length, for example 0 for the empty default.
      XMLUtil.SaveAttribute(lbnBaseNode, "TradeDateStart", TradeDateStart.ToString("MM/dd/yyyy"))
      XMLUtil.SaveAttribute(lbnBaseNode, "TradeDateEnd", TradeDateEnd.ToString("MM/dd/yyyy"))
      XMLUtil.SaveAttribute(lbnBaseNode, "LastTradeTime", LastTradeTime.ToString("MM/dd/yyyy HH:mm:ss.fff"))
      XMLUtil.SaveAttribute(lbnBaseNode, "ActiveMarket", ActiveMarket.ToString)
      XMLUtil.SaveAttribute(lbnBaseNode, "Data Len (bytes)", Data.Length)

      Return lbnBaseNode.OuterXml
    End Function
  End Class

End Namespace
