' Request for batch chart data over a trade-date range and a session window, sent as a versioned
' binary layout with an XML summary. RequestID, ExchangeID, ContractID and MostRecentAllowedTime
' come from MsgChartDataRequestBase. MostRecentAllowedTime appears only in the XML and never in
' the binary layout. BuildMessageBytes and ParseMessageBytes use the same field order, and
' RequestingApplication is a single trailing byte added in version 2.
Imports System.IO
Imports System.Xml

Public Class MsgChartDataBatchRequest
    Inherits MsgChartDataRequestBase

    Private Const mciMessageVersion As Short = 2

    Public MarketID As String
    Public TradeDateStart As DateTime
    Public TradeDateEnd As DateTime
    Public SessionStartTime As DateTime
    Public SessionEndTime As DateTime

    ''' <summary>
    ''' JSON serialization with Newtonsoft uses the name "ChartDataType" for this field instead of
    ''' DataType.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("ChartDataType")>
    Public DataType As ChartDataType

    Public RequestingApplication As ChartDataRequestApplication

    Public Sub New()
        MyBase.New(MessageType.ChartDataBatchRequest, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.ChartDataBatchRequest, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' TradeDateStart, TradeDateEnd, DataType and MostRecentAllowedTime are left at their defaults
    ''' here.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        ExchangeID = ""
        ContractID = ""
        MarketID = ""
        RequestID = ""
        SessionStartTime = Nothing
        SessionEndTime = Nothing
        RequestingApplication = ChartDataRequestApplication.Unknown
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loMemory = New MemoryStream
        Dim loWriter As New BinaryWriter(loMemory, System.Text.Encoding.UTF8)

        WriteShortString(loWriter, RequestID)
        WriteShortString(loWriter, ExchangeID)
        WriteShortString(loWriter, ContractID)
        WriteShortString(loWriter, MarketID)
        loWriter.Write(TradeDateStart.Ticks)
        loWriter.Write(TradeDateEnd.Ticks)
        loWriter.Write(SessionStartTime.Ticks)
        loWriter.Write(SessionEndTime.Ticks)
        WriteInt(loWriter, Convert.ToInt32(DataType), IntSize.Int)
        ' One byte for the application code, matching the IntSize.Byte read under the version 2
        ' gate.
        WriteInt(loWriter, Convert.ToInt32(RequestingApplication), IntSize.Byte)

        Return loMemory.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim loMemory = New MemoryStream(pbData)
        Dim loReader As New BinaryReader(loMemory, System.Text.Encoding.UTF8)

        RequestID = ReadShortString(loReader)
        ExchangeID = ReadShortString(loReader)
        ContractID = ReadShortString(loReader)
        MarketID = ReadShortString(loReader)
        TradeDateStart = New DateTime(loReader.ReadInt64())
        TradeDateEnd = New DateTime(loReader.ReadInt64())
        SessionStartTime = New DateTime(loReader.ReadInt64())
        SessionEndTime = New DateTime(loReader.ReadInt64())
        DataType = Message.ReadInt(loReader, IntSize.Int)

        ' Bytes from a version 1 sender stop after DataType, so RequestingApplication keeps its
        ' prior value, which is Unknown after InitMessageData.
        If MessageVersion > 1 Then
            RequestingApplication = ReadInt(loReader, IntSize.Byte)
        End If
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim loXMLDoc As New XmlDocument()

        Dim loBaseNode = loXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        loXMLDoc.AppendChild(loBaseNode)

        XMLUtil.SaveAttribute(loBaseNode, "RequestID", RequestID)
        XMLUtil.SaveAttribute(loBaseNode, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(loBaseNode, "ContractID", ContractID)
        XMLUtil.SaveAttribute(loBaseNode, "MarketID", MarketID)
        ' Default ToString formats these dates using the current culture, so the XML text can
        ' differ between machines.
        XMLUtil.SaveAttribute(loBaseNode, "TradeDateStart", TradeDateStart.ToString)
        XMLUtil.SaveAttribute(loBaseNode, "TradeDateEnd", TradeDateEnd.ToString)
        XMLUtil.SaveAttribute(loBaseNode, "SessionStartTime", SessionStartTime.ToString)
        XMLUtil.SaveAttribute(loBaseNode, "SessionEndTime", SessionEndTime.ToString)
        XMLUtil.SaveAttribute(loBaseNode, "DataType", DataType.ToString)
        XMLUtil.SaveAttribute(loBaseNode, "MostRecentAllowedTime", MostRecentAllowedTime.ToString)
        XMLUtil.SaveAttribute(loBaseNode, "RequestingApplication", RequestingApplication.ToString)

        Return loBaseNode.OuterXml
    End Function


End Class
