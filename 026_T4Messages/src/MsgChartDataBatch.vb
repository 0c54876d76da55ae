' Chart data response that carries many market and trade-date slices in one message. A header
' (request ID, status, IDs, date range, session window, data type, last trade time) is followed by
' the BatchData entries. Fields added in later versions come after that first pass as separate
' passes over BatchData: flags, then one TTV per entry, then one length-prefixed BinData per
' entry, then the requesting application byte and the cache date. ParseMessageBytes reads the
' entry count once and reuses it for every pass, so each pass must cover the same entries in the
' same order.
Imports System.IO
Imports System.Xml

Public Class MsgChartDataBatch
    Inherits MsgChartDataResponseBase

    ''' <summary>
    ''' Version 6 added CacheGenerationDate; each lower version number marks where an earlier field
    ''' block ends in the layout.
    ''' </summary>
    Private Const mciMessageVersion As Short = 6

    Public ExchangeID As String
    Public ContractID As String
    Public MarketID As String
    Public TradeDateStart As DateTime
    Public TradeDateEnd As DateTime
    Public SessionStartTime As DateTime
    Public SessionEndTime As DateTime
    Public DataType As ChartDataType
    Public LastTradeTime As Date

    Public RequestingApplication As ChartDataRequestApplication
    ''' <summary>
    ''' Position matters: TTV and BinData are written in separate passes and matched back to entries
    ''' only by index.
    ''' </summary>
    Public BatchData As List(Of MarketData)

    ''' <summary>
    ''' One market and trade-date slice. MarketID, TradeDate, DataFormat and Data go in the first
    ''' pass; TTV and BinData follow in later passes.
    ''' </summary>
    Public Class MarketData
        Public MarketID As String
        Public TradeDate As Date
        Public DataFormat As ChartDataFormat
        Public TTV As Integer
        Public Data As String
        Public BinData As Byte()
    End Class

    Public Sub New()

        MyBase.New(MessageType.ChartDataBatch, MessageCategory.Misc, mciMessageVersion)

    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())

        MyBase.New(MessageType.ChartDataBatch, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)

    End Sub

    Protected Overrides Sub InitMessageData()

        RequestID = ""
        Status = ChartRequestStatus.Success
        Flags = ChartDataResponseFlags.None
        ExchangeID = ""
        ContractID = ""
        MarketID = ""
        TradeDateStart = Nothing
        TradeDateEnd = Nothing
        SessionStartTime = Nothing
        SessionEndTime = Nothing
        LastTradeTime = Nothing

        ' A fresh empty list lets BuildMessageBytes write a count of zero instead of failing on
        ' Nothing.
        BatchData = New List(Of MarketData)

        RequestingApplication = ChartDataRequestApplication.Unknown
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loMemory = New MemoryStream
        Dim loWriter As New BinaryWriter(loMemory, System.Text.Encoding.UTF8)

        ' Header strings use the WriteShortString/ReadShortString pair. Entry Data instead uses
        ' BinaryWriter's own length-prefixed string, read back with ReadString.
        WriteShortString(loWriter, RequestID)
        ' Status comes right after RequestID in this layout, unlike MsgChartData, where it follows
        ' Data.
        WriteInt(loWriter, Convert.ToInt32(Status), IntSize.Int)

        WriteShortString(loWriter, ExchangeID)
        WriteShortString(loWriter, ContractID)
        WriteShortString(loWriter, MarketID)
        loWriter.Write(TradeDateStart.Ticks)
        loWriter.Write(TradeDateEnd.Ticks)
        loWriter.Write(SessionStartTime.Ticks)
        loWriter.Write(SessionEndTime.Ticks)
        WriteInt(loWriter, Convert.ToInt32(DataType), IntSize.Int)
        loWriter.Write(LastTradeTime.Ticks)
        ' Written as a 4-byte Integer, matching the ReadInt32 that sizes every later pass on the
        ' reading side.
        loWriter.Write(BatchData.Count)

        ' First pass: the version 1 fields of each entry.
        For lciCounter = 0 To BatchData.Count - 1
            Dim loBatchData = BatchData(lciCounter)
            WriteShortString(loWriter, loBatchData.MarketID)
            loWriter.Write(loBatchData.TradeDate.Ticks)
            WriteInt(loWriter, Convert.ToInt32(loBatchData.DataFormat), IntSize.Int)
            loWriter.Write(IfNull(loBatchData.Data, ""))
        Next

        ' Flags sits after the entries because it was added in version 2 and older readers stop
        ' before it.
        WriteInt(loWriter, Convert.ToInt32(Flags), IntSize.Int)

        ' Version 3 pass: one Int TTV per entry, in BatchData order.
        For lciCounter = 0 To BatchData.Count - 1
            Dim loBatchData = BatchData(lciCounter)
            WriteInt(loWriter, loBatchData.TTV, IntSize.Int)
        Next


        ' Version 4 pass: a length, then the raw bytes. An entry whose BinData is Nothing gets
        ' length 0 and no bytes. For example, a 3-byte entry followed by a Nothing entry gives 3,
        ' b, b, b, 0.
        For lciCounter = 0 To BatchData.Count - 1
            Dim loBatchData = BatchData(lciCounter)
            If loBatchData.BinData IsNot Nothing Then
                WriteInt(loWriter, loBatchData.BinData.Length, IntSize.Int)
                loWriter.Write(loBatchData.BinData)
            Else
                WriteInt(loWriter, 0, IntSize.Int)
            End If
        Next

        ' The requesting application goes out as a single byte (version 5).
        WriteInt(loWriter, Convert.ToInt32(RequestingApplication), IntSize.Byte)

        ' Version 6
        loWriter.Write(CacheGenerationDate.Ticks)

        Return loMemory.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim loMemory = New MemoryStream(pbData)
        Dim loReader As New BinaryReader(loMemory, System.Text.Encoding.UTF8)

        RequestID = ReadShortString(loReader)

        Status = ReadInt(loReader, IntSize.Int)

        ExchangeID = ReadShortString(loReader)
        ContractID = ReadShortString(loReader)
        MarketID = ReadShortString(loReader)
        TradeDateStart = New DateTime(loReader.ReadInt64())
        TradeDateEnd = New DateTime(loReader.ReadInt64())
        SessionStartTime = New DateTime(loReader.ReadInt64())
        SessionEndTime = New DateTime(loReader.ReadInt64())
        DataType = Message.ReadInt(loReader, IntSize.Int)
        LastTradeTime = New Date(loReader.ReadInt64)

        ' Parsing always starts a new list, so any earlier entries are discarded rather than
        ' appended to.
        BatchData = New List(Of MarketData)
        ' This count drives the first loop and is reused by the TTV and BinData passes below.
        Dim lciBatchDataCount = loReader.ReadInt32()

        For lciCounter = 0 To lciBatchDataCount - 1
            Dim loBatchData As New MarketData
            loBatchData.MarketID = ReadShortString(loReader)
            loBatchData.TradeDate = New Date(loReader.ReadInt64)
            loBatchData.DataFormat = Message.ReadInt(loReader, IntSize.Int)
            loBatchData.Data = loReader.ReadString()
            BatchData.Add(loBatchData)
        Next

        ' Each gate matches the version that added the block, in the same order BuildMessageBytes
        ' writes them.
        If MessageVersion > 1 Then
            Flags = ReadInt(loReader, IntSize.Int)
        End If

        If MessageVersion > 2 Then
            For lciCounter = 0 To lciBatchDataCount - 1
                BatchData(lciCounter).TTV = ReadInt(loReader, IntSize.Int)
            Next
        End If

        If MessageVersion > 3 Then
            For lciCounter = 0 To lciBatchDataCount - 1
                Dim loBatchData = BatchData(lciCounter)
                Dim lciBytes = ReadInt(loReader, IntSize.Int)

                ' A length of zero or less yields an empty array, so a Nothing BinData sent comes
                ' back as an empty array, not Nothing.
                If lciBytes > 0 Then
                    loBatchData.BinData = loReader.ReadBytes(lciBytes)
                Else
                    loBatchData.BinData = New Byte() {}
                End If
            Next
        End If

        If MessageVersion > 4 Then
            RequestingApplication = ReadInt(loReader, IntSize.Byte)
        End If

        If MessageVersion > 5 Then
            CacheGenerationDate = New Date(loReader.ReadInt64)
        End If

    End Sub

    ''' <summary>
    ''' The XML summarises the batch: each entry gets a MarketData child with its ID, date, TTV,
    ''' format and BinData length, but neither Data nor the binary content.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim loXMLDoc As New XmlDocument()

        Dim loParent As XmlNode = loXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        loXMLDoc.AppendChild(loParent)


        XMLUtil.SaveAttribute(loParent, "RequestID", RequestID.ToString)
        XMLUtil.SaveAttribute(loParent, "Status", Status.ToString)
        XMLUtil.SaveAttribute(loParent, "Flags", Flags.ToString)
        XMLUtil.SaveAttribute(loParent, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(loParent, "ContractID", ContractID)
        XMLUtil.SaveAttribute(loParent, "MarketID", MarketID)
        XMLUtil.SaveAttribute(loParent, "TradeDateStart", TradeDateStart.ToString("MM/dd/yyyy"))
        XMLUtil.SaveAttribute(loParent, "TradeDateEnd", TradeDateEnd.ToString("MM/dd/yyyy"))
        XMLUtil.SaveAttribute(loParent, "SessionStartTime", SessionStartTime.ToString("HH:mm"))
        XMLUtil.SaveAttribute(loParent, "SessionEndTime", SessionEndTime.ToString("HH:mm"))
        XMLUtil.SaveAttribute(loParent, "DataType", DataType.ToString)
        XMLUtil.SaveAttribute(loParent, "LastTradeTime", LastTradeTime.ToString("MM/dd/yyyy HH:mm:ss.fff"))
        XMLUtil.SaveAttribute(loParent, "RequestingApplication", RequestingApplication.ToString)

        XMLUtil.SaveAttribute(loParent, "CacheGenerationDate", CacheGenerationDate)

        For lciCounter = 0 To BatchData.Count - 1
            Dim loBatchData = BatchData(lciCounter)
            Dim loNode = loXMLDoc.CreateNode(XmlNodeType.Element, "MarketData", "")
            loParent.AppendChild(loNode)

            XMLUtil.SaveAttribute(loNode, "MarketID", loBatchData.MarketID)
            XMLUtil.SaveAttribute(loNode, "TradeDate", loBatchData.TradeDate.ToString("MM/dd/yyyy"))
            XMLUtil.SaveAttribute(loNode, "TTV", loBatchData.TTV)
            XMLUtil.SaveAttribute(loNode, "DataFormat", loBatchData.DataFormat.ToString)
            ' Nothing and an empty array are both reported as length "0".
            If loBatchData.BinData IsNot Nothing Then
                XMLUtil.SaveAttribute(loNode, "BinDataLen", loBatchData.BinData.Length.ToString)
            Else
                XMLUtil.SaveAttribute(loNode, "BinDataLen", "0")
            End If
        Next

        Return loParent.OuterXml
    End Function

End Class
