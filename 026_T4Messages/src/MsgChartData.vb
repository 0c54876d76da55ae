' Chart data response for one market and trade date, turned into a versioned binary layout and
' into an XML summary. InitMessageData resets the fields. BuildMessageBytes writes every field in
' a fixed order, and ParseMessageBytes reads them back in that same order. ParseMessageBytes reads
' each later field only when the sender's MessageVersion is high enough, so the write order and
' the version gates must stay in step. A new field belongs after CacheGenerationDate, behind a new
' version gate.
Imports System.IO
Imports System.Xml

<Obsolete("This class not needed when T4API.40.dll is not needed.", False)>
Public Class MsgChartData
    Inherits MsgChartDataResponseBase

    ''' <summary>
    ''' Latest layout this class writes; the highest gate in ParseMessageBytes (CacheGenerationDate,
    ''' version &gt; 4) matches it.
    ''' </summary>
    Private Const mciMessageVersion As Short = 5

    Public MarketID As String
    Public TradeDate As Date
    Public StartTime As Date
    Public EndTime As Date
    Public DataType As ChartDataType
    Public DataFormat As ChartDataFormat
    Public Data As String

    Public LastTradeTime As Date

    Public Sub New()
        MyBase.New(MessageType.ChartData, MessageCategory.Misc, mciMessageVersion)
    End Sub

    ''' <summary>
    ''' Used for received bytes; piMessageVersion becomes the MessageVersion that decides which
    ''' trailing fields ParseMessageBytes reads.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.ChartData, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' TradeDate, DataType and DataFormat are not reset here and keep their default values.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MarketID = ""
        RequestID = ""
        Data = ""
        Status = ChartRequestStatus.Success
        Flags = 0
        StartTime = Nothing
        EndTime = Nothing
        LastTradeTime = Nothing
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim loMemory = New MemoryStream
        Dim loWriter As New BinaryWriter(loMemory, System.Text.Encoding.UTF8)

        ' BinaryWriter.Write(String) throws on Nothing, so each string goes through IfNull with an
        ' empty default first.
        loWriter.Write(IfNull(MarketID, ""))
        ' Dates travel as raw Int64 ticks; DateTime.Kind is not stored, and the reader rebuilds
        ' each date with New DateTime(ticks).
        loWriter.Write(TradeDate.Ticks)
        loWriter.Write(IfNull(RequestID, ""))
        loWriter.Write(Convert.ToInt32(DataType))
        loWriter.Write(Convert.ToInt32(DataFormat))
        loWriter.Write(IfNull(Data, ""))
        loWriter.Write(Convert.ToInt32(Status))

        ' These three ticks values form the version 3 block read under the MessageVersion > 2
        ' gate.
        loWriter.Write(StartTime.Ticks)
        loWriter.Write(EndTime.Ticks)
        loWriter.Write(LastTradeTime.Ticks)

        loWriter.Write(Convert.ToInt32(Flags))

        loWriter.Write(CacheGenerationDate.Ticks)

        Return loMemory.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim loMemory = New MemoryStream(pbData)
        Dim loReader As New BinaryReader(loMemory, System.Text.Encoding.UTF8)

        MarketID = loReader.ReadString
        TradeDate = New DateTime(loReader.ReadInt64)
        RequestID = loReader.ReadString

        ' Int32 values are assigned straight to the enum fields; no range check is made on the
        ' received number.
        DataType = loReader.ReadInt32
        DataFormat = loReader.ReadInt32
        Data = loReader.ReadString

        ' Status was added in version 2; bytes from a version 1 sender carry none, so success is
        ' assumed.
        If MessageVersion > 1 Then
            Status = loReader.ReadInt32
        Else
            Status = ChartRequestStatus.Success
        End If

        If MessageVersion > 2 Then
            StartTime = New DateTime(loReader.ReadInt64())
            EndTime = New DateTime(loReader.ReadInt64())
            LastTradeTime = New DateTime(loReader.ReadInt64())
        Else
            ' Before version 3 there are no times, so all three are reset to DateTime's default
            ' value.
            StartTime = Nothing
            EndTime = Nothing
            LastTradeTime = Nothing
        End If

        ' Without this version 4 field, Flags keeps whatever value it already had.
        If MessageVersion > 3 Then Flags = loReader.ReadInt32

        If MessageVersion > 4 Then CacheGenerationDate = New Date(loReader.ReadInt64)
    End Sub

    ''' <summary>
    ''' Only Data's length goes into the XML, not its content. StartTime and EndTime show only hours
    ''' and minutes, so their date parts are dropped.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim loXMLDoc As New XmlDocument()

        Dim loBaseNode = loXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        loXMLDoc.AppendChild(loBaseNode)

        XMLUtil.SaveAttribute(loBaseNode, "MarketID", MarketID)
        XMLUtil.SaveAttribute(loBaseNode, "TradeDate", TradeDate.ToString)
        XMLUtil.SaveAttribute(loBaseNode, "StartTime", StartTime.ToString("HH:mm"))
        XMLUtil.SaveAttribute(loBaseNode, "EndTime", EndTime.ToString("HH:mm"))
        XMLUtil.SaveAttribute(loBaseNode, "RequestID", RequestID)
        XMLUtil.SaveAttribute(loBaseNode, "Status", Status.ToString)
        XMLUtil.SaveAttribute(loBaseNode, "Flags", Flags.ToString)
        XMLUtil.SaveAttribute(loBaseNode, "LastTradeTime", LastTradeTime.ToString("MM/dd/yyyy HH:mm:ss"))
        XMLUtil.SaveAttribute(loBaseNode, "DataLength", Data.Length.ToString)
        XMLUtil.SaveAttribute(loBaseNode, "DataType", DataType.ToString)
        XMLUtil.SaveAttribute(loBaseNode, "DataFormat", DataFormat.ToString)
        XMLUtil.SaveAttribute(loBaseNode, "CacheGenerationDate", CacheGenerationDate)

        Return loBaseNode.OuterXml
    End Function

End Class
