''' <summary>
''' Carries a request for aggregated chart data: instrument IDs, continuation and rollover settings,
''' bar type and size, extra key/value settings, a trade-date and session range, and the requesting
''' application. InitMessageData fills defaults. BuildMessageBytes and ParseMessageBytes write and
''' read every field in one fixed order. BuildMessageXML renders the same values as attributes on a
''' single root element. RequestID, ExchangeID and ContractID are inherited and come first in both
''' the byte and XML forms.
''' </summary>
Public Class MsgChartAggregatedDataRequest

    Inherits MsgChartDataRequestBase

#Region " Constants "
    ''' <summary>
    ''' Current wire version, stamped by the parameterless constructor; ParseMessageBytes reads one
    ''' layout and never tests MessageVersion.
    ''' </summary>
    Const mciMessageVersion As Short = 1
#End Region

#Region " Public Message Data "
    Public MarketID As String
    Public ContinuationType As ContinuationType
    Public RolloverThreshold As Integer
    Public ForwardMonths As Integer
    Public ContractMonths As ContractMonths
    Public ChartType As ChartType
    Public BarInterval As BarInterval
    Public BarPeriod As Integer
    Public ResetInterval As ChartResetInterval
    ''' <summary>
    ''' Extra key/value settings, written with WriteStringDictionary between the numeric settings
    ''' and the dates; InitMessageData sets it to a new empty dictionary.
    ''' </summary>
    Public ExConfig As Dictionary(Of String, String)
    ''' <summary>
    ''' The four Date fields travel as Int64 Ticks; Date.MinValue is 0 ticks and reads back as
    ''' Date.MinValue, but a date's Kind is not carried.
    ''' </summary>
    Public TradeDateStart As Date
    Public TradeDateEnd As Date
    Public SessionStartTime As Date
    Public SessionEndTime As Date
    Public RequestingApplication As ChartDataRequestApplication
#End Region

#Region " Constructor "
    Public Sub New()
        MyBase.New(MessageType.ChartAggregatedDataRequest, MessageCategory.Misc, mciMessageVersion)
    End Sub
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ChartAggregatedDataRequest, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
    End Sub
#End Region

#Region " Message Handling Methods "
    Protected Overrides Sub InitMessageData()

        ' Empty strings rather than Nothing matter here, because BuildMessageBytes hands each ID
        ' straight to BinaryWriter.Write(String), which throws on Nothing.
        RequestID = String.Empty
        ExchangeID = String.Empty
        ContractID = String.Empty
        MarketID = String.Empty
        ContinuationType = ContinuationType.NoRollover
        RolloverThreshold = 0
        ForwardMonths = 0
        ContractMonths = ContractMonths.All
        ChartType = ChartType.Price
        BarInterval = BarInterval.Daily
        BarPeriod = 1
        ResetInterval = ChartResetInterval.None
        ExConfig = New Dictionary(Of String, String)
        TradeDateStart = Date.MinValue
        TradeDateEnd = Date.MinValue
        SessionStartTime = Date.MinValue
        SessionEndTime = Date.MinValue
        RequestingApplication = ChartDataRequestApplication.Unspecified

    End Sub
    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim olMS As New IO.MemoryStream
        Dim olWriter As New IO.BinaryWriter(olMS, Text.Encoding.UTF8)

        ' IDs are length-prefixed UTF-8 strings from BinaryWriter, not the WriteShortString form
        ' other chart messages use, so only ReadString can read them back.
        olWriter.Write(RequestID)
        olWriter.Write(ExchangeID)
        olWriter.Write(ContractID)
        olWriter.Write(MarketID)
        ' Every enum and count from here uses IntSize.Byte except BarPeriod, which uses
        ' IntSize.Int; ParseMessageBytes must read the same sizes in this exact order or every
        ' later field shifts.
        Message.WriteInt(olWriter, ContinuationType, IntSize.Byte)
        Message.WriteInt(olWriter, RolloverThreshold, IntSize.Byte)
        Message.WriteInt(olWriter, ForwardMonths, IntSize.Byte)
        Message.WriteInt(olWriter, ContractMonths, IntSize.Byte)
        Message.WriteInt(olWriter, ChartType, IntSize.Byte)
        Message.WriteInt(olWriter, BarInterval, IntSize.Byte)
        Message.WriteInt(olWriter, BarPeriod, IntSize.Int)
        Message.WriteInt(olWriter, ResetInterval, IntSize.Byte)
        Message.WriteStringDictionary(olWriter, ExConfig)
        olWriter.Write(TradeDateStart.Ticks)
        olWriter.Write(TradeDateEnd.Ticks)
        olWriter.Write(SessionStartTime.Ticks)
        olWriter.Write(SessionEndTime.Ticks)
        Message.WriteInt(olWriter, RequestingApplication, IntSize.Byte)

        Return olMS.ToArray

    End Function
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim olMS As New IO.MemoryStream(pbData)
        Dim olReader As New IO.BinaryReader(olMS, Text.Encoding.UTF8)

        ' Mirrors BuildMessageBytes field for field; a payload shorter than that layout raises
        ' EndOfStreamException part way, with the fields before it already overwritten.
        RequestID = olReader.ReadString
        ExchangeID = olReader.ReadString
        ContractID = olReader.ReadString
        MarketID = olReader.ReadString
        ' Integers from ReadInt go straight into the enum fields with no range check, so an
        ' unknown code is kept as an undefined enum value.
        ContinuationType = Message.ReadInt(olReader, IntSize.Byte)
        RolloverThreshold = Message.ReadInt(olReader, IntSize.Byte)
        ForwardMonths = Message.ReadInt(olReader, IntSize.Byte)
        ContractMonths = Message.ReadInt(olReader, IntSize.Byte)
        ChartType = Message.ReadInt(olReader, IntSize.Byte)
        BarInterval = Message.ReadInt(olReader, IntSize.Byte)
        BarPeriod = Message.ReadInt(olReader, IntSize.Int)
        ResetInterval = Message.ReadInt(olReader, IntSize.Byte)
        ExConfig = Message.ReadStringDictionary(olReader)
        TradeDateStart = New Date(olReader.ReadInt64)
        TradeDateEnd = New Date(olReader.ReadInt64)
        SessionStartTime = New Date(olReader.ReadInt64)
        SessionEndTime = New Date(olReader.ReadInt64)
        RequestingApplication = Message.ReadInt(olReader, IntSize.Byte)

    End Sub
    Protected Overrides Function BuildMessageXML() As String

        Dim olDoc As New Xml.XmlDocument
        Dim olRoot As Xml.XmlNode
        Dim olExConfig As Xml.XmlNode

        'Create root node
        olRoot = olDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        olDoc.AppendChild(olRoot)

        'Request header info
        XMLUtil.SaveAttribute(olRoot, "RequestID", RequestID)

        'Items to load
        XMLUtil.SaveAttribute(olRoot, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(olRoot, "ContractID", ContractID)
        XMLUtil.SaveAttribute(olRoot, "MarketID", MarketID)
        XMLUtil.SaveAttribute(olRoot, "ContinuationType", ContinuationType)
        XMLUtil.SaveAttribute(olRoot, "RolloverThreshold", RolloverThreshold)
        XMLUtil.SaveAttribute(olRoot, "ForwardMonths", ForwardMonths)
        XMLUtil.SaveAttribute(olRoot, "ContractMonths", ContractMonths)
        XMLUtil.SaveAttribute(olRoot, "ChartType", ChartType)
        XMLUtil.SaveAttribute(olRoot, "BarInterval", BarInterval)
        XMLUtil.SaveAttribute(olRoot, "BarPeriod", BarPeriod)
        XMLUtil.SaveAttribute(olRoot, "ResetInterval", ResetInterval)
        ' Default Date.ToString is used, so the attribute text varies with the current culture.
        XMLUtil.SaveAttribute(olRoot, "TradeDateStart", TradeDateStart.ToString)
        XMLUtil.SaveAttribute(olRoot, "TradeDateEnd", TradeDateEnd.ToString)
        XMLUtil.SaveAttribute(olRoot, "SessionStartTime", SessionStartTime.ToString)
        XMLUtil.SaveAttribute(olRoot, "SessionEndTime", SessionEndTime.ToString)
        ' MostRecentAllowedTime is inherited and appears in the XML only; the byte layout above
        ' does not carry it.
        XMLUtil.SaveAttribute(olRoot, "MostRecentAllowedTime", MostRecentAllowedTime.ToString)
        XMLUtil.SaveAttribute(olRoot, "RequestingApplication", RequestingApplication.ToString)

        'Exchange specific config
        olExConfig = olDoc.CreateNode(Xml.XmlNodeType.Element, "InstructionExtra", "")
        ' Each ExConfig pair becomes an ExConfig child with Key and Value attributes inside one
        ' InstructionExtra element, which is written even when the dictionary is empty.
        olRoot.AppendChild(olExConfig)
        For Each liEx As KeyValuePair(Of String, String) In ExConfig
            Dim olNode As Xml.XmlNode = olDoc.CreateNode(Xml.XmlNodeType.Element, "ExConfig", "")
            olExConfig.AppendChild(olNode)
            XMLUtil.SaveAttribute(olNode, "Key", liEx.Key)
            XMLUtil.SaveAttribute(olNode, "Value", liEx.Value)
        Next

        'Return
        Return olRoot.OuterXml

    End Function
#End Region

End Class
