''' <summary>
''' Reports cache generation timestamps per exchange and, from version 2, the earliest available
''' date per exchange and chart data type. Both lists go on the wire as a 32-bit count followed by
''' their entries, generations first. ParseMessageBytes reads the second list only when
''' MessageVersion is above 1, so version 1 payloads end after the generations. BuildMessageXML
''' renders each list under its own container element. The two nested classes each hold one entry of
''' a list.
''' </summary>
Public Class MsgChartCacheGeneration

    Inherits Message

#Region " Constants "
    ''' <summary>
    ''' Current version; at 2 and above the payload carries the EarliestDates section after the
    ''' generations.
    ''' </summary>
    Const mciMessageVersion As Short = 2
#End Region

#Region " Public Message Data "
    ''' <summary>
    ''' Entries are written and read back in list order.
    ''' </summary>
    Public ExchangeGenerations As List(Of ExchangeGeneration)
    ''' <summary>
    ''' EarliestDate is held as text, not a Date, and crosses the wire as a short string unchanged.
    ''' </summary>
    Public EarliestDates As List(Of ExchangeEarliestDate)
#End Region

#Region " Constructor "
    Public Sub New()
        MyBase.New(MessageType.ChartCacheGeneration, MessageCategory.Misc, mciMessageVersion)
    End Sub
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ChartCacheGeneration, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True)
    End Sub
#End Region

#Region " Message Handling Methods "
    Protected Overrides Sub InitMessageData()
        ExchangeGenerations = New List(Of ExchangeGeneration)
        EarliestDates = New List(Of ExchangeEarliestDate)
    End Sub
    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim olMS As New IO.MemoryStream
        Dim olWriter As New IO.BinaryWriter(olMS, Text.Encoding.UTF8)

        'Exchange generations
        olWriter.Write(ExchangeGenerations.Count)
        ' Each entry is the exchange ID via WriteShortString, then the generation's Ticks as an
        ' Int64.
        For Each lExchangeGeneration As ExchangeGeneration In ExchangeGenerations
            Message.WriteShortString(olWriter, lExchangeGeneration.ExchangeID)
            olWriter.Write(lExchangeGeneration.Generation.Ticks)
        Next

        'Earliest dates
        olWriter.Write(EarliestDates.Count)
        ' Each entry is the exchange ID, DataType with IntSize.Int, then the date text, in the
        ' order ParseMessageBytes reads them.
        For Each lEarliestDate As ExchangeEarliestDate In EarliestDates
            Message.WriteShortString(olWriter, lEarliestDate.ExchangeID)
            Message.WriteInt(olWriter, lEarliestDate.DataType, IntSize.Int)
            Message.WriteShortString(olWriter, lEarliestDate.EarliestDate)
        Next

        Return olMS.ToArray

    End Function
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim olMS As New IO.MemoryStream(pbData)
        Dim olReader As New IO.BinaryReader(olMS, Text.Encoding.UTF8)
        Dim liCount As Integer

        'Exchange generations
        liCount = olReader.ReadInt32
        ' The list is replaced, not appended to; a count of 0 or less skips the loop and leaves it
        ' empty.
        ExchangeGenerations = New List(Of ExchangeGeneration)
        For liLoop As Integer = 0 To liCount - 1
            Dim lsExchangeID As String
            Dim lzGeneration As Date
            lsExchangeID = Message.ReadShortString(olReader)
            lzGeneration = New Date(olReader.ReadInt64)
            ExchangeGenerations.Add(New ExchangeGeneration(lsExchangeID, lzGeneration))
        Next

        ' Version 1 payloads stop after the generations, so EarliestDates is not touched for them
        ' and keeps whatever it held before parsing.
        If MessageVersion > 1 Then

            'Earliest dates
            liCount = olReader.ReadInt32
            EarliestDates = New List(Of ExchangeEarliestDate)
            For liLoop As Integer = 0 To liCount - 1
                Dim lsExchangeID As String
                Dim loDataType As ChartDataType
                Dim lsEarliestDate As String
                lsExchangeID = Message.ReadShortString(olReader)
                ' The integer read is assigned to ChartDataType without a range check.
                loDataType = Message.ReadInt(olReader, IntSize.Int)
                lsEarliestDate = Message.ReadShortString(olReader)
                EarliestDates.Add(New ExchangeEarliestDate(lsExchangeID, loDataType, lsEarliestDate))
            Next

        End If

    End Sub
    Protected Overrides Function BuildMessageXML() As String

        Dim olDoc As New Xml.XmlDocument
        Dim olRoot As Xml.XmlNode
        Dim olExchangeGenerations As Xml.XmlNode
        Dim olEarliestDates As Xml.XmlNode

        'Create root node
        olRoot = olDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        olDoc.AppendChild(olRoot)

        'Write exchange generations
        olExchangeGenerations = olDoc.CreateNode(Xml.XmlNodeType.Element, "ExchangeGenerations", "")
        olRoot.AppendChild(olExchangeGenerations)
        For Each lExchangeGeneration As ExchangeGeneration In ExchangeGenerations
            Dim olExchangeGeneration As Xml.XmlNode
            olExchangeGeneration = olDoc.CreateNode(Xml.XmlNodeType.Element, "ExchangeGeneration", "")
            olExchangeGenerations.AppendChild(olExchangeGeneration)
            XMLUtil.SaveAttribute(olExchangeGeneration, "ExchangeID", lExchangeGeneration.ExchangeID)
            ' Generation is passed to SaveAttribute as a Date, so its text form comes from that
            ' helper.
            XMLUtil.SaveAttribute(olExchangeGeneration, "Generation", lExchangeGeneration.Generation)
        Next

        'Write earliest dates
        olEarliestDates = olDoc.CreateNode(Xml.XmlNodeType.Element, "EarliestDates", "")
        ' Both containers are created unconditionally, so an empty list still yields an empty
        ' element.
        olRoot.AppendChild(olEarliestDates)
        For Each lEarliestDate As ExchangeEarliestDate In EarliestDates
            Dim olNode As Xml.XmlNode
            olNode = olDoc.CreateNode(Xml.XmlNodeType.Element, "EarliestDate", "")
            olEarliestDates.AppendChild(olNode)
            XMLUtil.SaveAttribute(olNode, "ExchangeID", lEarliestDate.ExchangeID)
            XMLUtil.SaveAttribute(olNode, "DataType", lEarliestDate.DataType)
            XMLUtil.SaveAttribute(olNode, "EarliestDate", lEarliestDate.EarliestDate)
        Next

        'Return
        Return olRoot.OuterXml

    End Function
#End Region

#Region " Class ExchangeGeneration "
    ''' <summary>
    ''' Holds one exchange's cache generation timestamp.
    ''' </summary>
    Public Class ExchangeGeneration
        Public ExchangeID As String
        Public Generation As Date
        Public Sub New(ByVal psExchangeID As String, ByVal piGeneration As Date)
            ExchangeID = psExchangeID
            Generation = piGeneration
        End Sub
    End Class
#End Region

#Region " Class ExchangeEarliestDate "
    ''' <summary>
    ''' Holds one exchange's earliest date for one chart data type, kept as the string that travels
    ''' on the wire.
    ''' </summary>
    Public Class ExchangeEarliestDate
        Public ExchangeID As String
        Public DataType As ChartDataType
        Public EarliestDate As String
        Public Sub New(psExchangeID As String, piDataType As ChartDataType, psEarliestDate As String)
            ExchangeID = psExchangeID
            DataType = piDataType
            EarliestDate = psEarliestDate
        End Sub
    End Class
#End Region

End Class
