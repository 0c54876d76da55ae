''' <summary>
''' Returns consolidated chart data for one contract and trade date as an opaque byte block, with
''' the request's ID, status, requesting application, cache generation date and response flags.
''' BuildMessageBytes writes the current layout in full. ParseMessageBytes reads the same prefix,
''' then reads CacheGenerationDate and Flags only for versions that carry them. BuildMessageXML
''' reports the block's length rather than its bytes.
''' </summary>
Public Class MsgChartConsolidatedData

    Inherits MsgChartDataResponseBase

#Region " Constants "
    ''' <summary>
    ''' Version 2 appended CacheGenerationDate to the end of the payload, so version 1 payloads end
    ''' before it. Version 3 appended Flags after it.
    ''' </summary>
    Const mciMessageVersion As Short = 3
#End Region

#Region " Public Message Data "
    Public ExchangeID As String
    Public ContractID As String
    Public TradeDate As Date
    Public RequestingApplication As ChartDataRequestApplication
    ''' <summary>
    ''' Opaque payload, length-prefixed on the wire; BuildMessageBytes reads its Length directly, so
    ''' it must not be Nothing.
    ''' </summary>
    Public ConsolidatedChartData() As Byte
#End Region

#Region " Constructor "
    Public Sub New()
        MyBase.New(MessageType.ChartConsolidatedData, MessageCategory.Misc, mciMessageVersion)
    End Sub
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ChartConsolidatedData, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
    End Sub
#End Region

#Region " Message Handling Methods "
    Protected Overrides Sub InitMessageData()

        RequestID = String.Empty
        Status = ChartRequestStatus.Unspecified
        Flags = ChartDataResponseFlags.None
        ExchangeID = String.Empty
        ContractID = String.Empty
        TradeDate = Date.MinValue
        RequestingApplication = ChartDataRequestApplication.Unspecified
        ConsolidatedChartData = New Byte() {}

    End Sub
    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim olMS As New IO.MemoryStream
        Dim olWriter As New IO.BinaryWriter(olMS, Text.Encoding.UTF8)

        ' Strings here use WriteShortString, so the reader must use ReadShortString; Status is
        ' IntSize.Int while RequestingApplication is IntSize.Byte.
        Message.WriteShortString(olWriter, RequestID)
        Message.WriteInt(olWriter, Status, IntSize.Int)
        Message.WriteShortString(olWriter, ExchangeID)
        Message.WriteShortString(olWriter, ContractID)
        olWriter.Write(TradeDate.Ticks)
        Message.WriteInt(olWriter, RequestingApplication, IntSize.Byte)
        ' The length goes before the bytes so the reader knows where the block ends; a 500-byte
        ' block writes 500, then the 500 bytes, then the cache date.
        Message.WriteInt(olWriter, ConsolidatedChartData.Length, IntSize.Int)
        olWriter.Write(ConsolidatedChartData)
        olWriter.Write(CacheGenerationDate.Ticks)
        olWriter.Write(Convert.ToInt32(Flags))

        Return olMS.ToArray

    End Function
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim olMS As New IO.MemoryStream(pbData)
        Dim olReader As New IO.BinaryReader(olMS, Text.Encoding.UTF8)

        RequestID = Message.ReadShortString(olReader)
        Status = Message.ReadInt(olReader, IntSize.Int)
        ExchangeID = Message.ReadShortString(olReader)
        ContractID = Message.ReadShortString(olReader)
        TradeDate = New Date(olReader.ReadInt64)
        RequestingApplication = Message.ReadInt(olReader, IntSize.Byte)
        Dim liLength As Integer
        liLength = Message.ReadInt(olReader, IntSize.Int)
        ' A length of 0 or less reads nothing and yields an empty array; a length beyond the
        ' remaining data gives a shorter array, since ReadBytes stops at the end of the stream.
        If liLength > 0 Then
            ConsolidatedChartData = olReader.ReadBytes(liLength)
        Else
            ConsolidatedChartData = New Byte() {}
        End If
        ' For a version 1 payload neither trailing field is read, so CacheGenerationDate and Flags
        ' keep the values they had before parsing.
        If MessageVersion > 1 Then
            CacheGenerationDate = New Date(olReader.ReadInt64)
        End If
        If MessageVersion > 2 Then
            Flags = olReader.ReadInt32
        End If

    End Sub
    Protected Overrides Function BuildMessageXML() As String

        Dim olDoc As New Xml.XmlDocument
        Dim olRoot As Xml.XmlNode

        'Create root node
        olRoot = olDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        olDoc.AppendChild(olRoot)

        XMLUtil.SaveAttribute(olRoot, "RequestID", RequestID.ToString)
        XMLUtil.SaveAttribute(olRoot, "Status", Status.ToString)
        XMLUtil.SaveAttribute(olRoot, "Flags", Flags.ToString)
        XMLUtil.SaveAttribute(olRoot, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(olRoot, "ContractID", ContractID)
        ' The trade date uses a fixed month/day/year pattern and drops the time of day.
        XMLUtil.SaveAttribute(olRoot, "TradeDateStart", TradeDate.ToString("MM/dd/yyyy"))
        XMLUtil.SaveAttribute(olRoot, "RequestingApplication", RequestingApplication.ToString)
        ' Only the byte count is shown, so the XML size does not grow with the payload.
        XMLUtil.SaveAttribute(olRoot, "ConsolidatedChartData.Length", ConsolidatedChartData.Length)
        XMLUtil.SaveAttribute(olRoot, "CacheGenerationDate", CacheGenerationDate)

        'Return
        Return olRoot.OuterXml

    End Function
#End Region

End Class
