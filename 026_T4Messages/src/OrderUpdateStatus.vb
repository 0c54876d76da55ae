' Defines three messages: a status update on an order in the D form, a trade update in the
' MsgOrderUpdateBase layout, and a wrapper that sends such a trade update under its own message
' type. MsgOrderUpdateStatusD writes its fields through the short-string, 7-bit and one-byte
' helpers, then its nullable prices, then a string dictionary and a length-prefixed string;
' ParseMessageBytes must read them back in exactly that order. MsgOrderUpdateTrade uses fixed-size
' BinaryWriter values and reads later fields only when MessageVersion allows. MsgOrderUpdateTrade2
' holds a MsgOrderUpdateTrade and serializes it through the shared MsgOrderUpdateBase helpers,
' using short strings in place of BinaryWriter strings.
Imports System.IO
Imports System.Text
Imports System.Xml
Public Class MsgOrderUpdateStatusD
    Inherits MsgOrderUpdateBaseD

    '------------------------------------------------------------------------------------------------------------------------
    Private Const mciMessageVersion As Short = 1
    '------------------------------------------------------------------------------------------------------------------------

    '------------------------------------------------------------------------------------------------------------------------------------
    'Shared data
    '------------------------------------------------------------------------------------------------------------------------------------
    Public ExchangeOrderID As String, CurrentVolume As Integer, CurrentLimitPrice As Price?, CurrentStopPrice As Price?, PriceType As PriceType, TimeType As TimeType
    Public WorkingVolume As Integer, ExecutingLoginID As String, ActivationType As ActivationType, TrailPrice As Price?, CurrentMaxShow As Integer
    Public UserID As String, UserName As String, UserAddress As String, SessionID As String, AppID As String, AppName As String
    Public RoutingUserID As String, RoutingUserName As String
    Public NewVolume As Integer, NewLimitPrice As Price?, NewStopPrice As Price?, NewMaxShow As Integer, Tag As String, TagClOrdId As String, TagOrigClOrdId As String, SMPID As String
    Public ExchangeLoginID As String, ExchangeLocation As String, ATSRegulatoryID As String, MaxVolume As Integer, SequenceOrder As Integer, AuthorizedTraderID As String
    ''' <summary>
    ''' Written with WriteStringDictionary and emitted in XML as Detail children; InitMessageData
    ''' sets it to a new empty dictionary.
    ''' </summary>
    Public InstructionExtra As Dictionary(Of String, String)
    ''' <summary>
    ''' Sent as a single byte, like PriceType, TimeType and ActivationType.
    ''' </summary>
    Public AppType As ApplicationType
    Public ActivationDetails As String
    '------------------------------------------------------------------------------------------------------------------------------------

    Public Sub New()
        MyBase.New(MessageType.OrderUpdateStatusD, mciMessageVersion)
    End Sub
    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.OrderUpdateStatusD, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Converts a MsgOrderUpdateStatus: CopyFrom takes the base fields, then each status field is
    ''' assigned one by one, so a field added to either class is not carried over unless it is also
    ''' added to this list.
    ''' </summary>
    <Obsolete("Not needed when all clients are running 4.7.14")>
    Public Sub New(poMessage As MsgOrderUpdateStatus)
        MyBase.New(MessageType.OrderUpdateStatusD, mciMessageVersion)
        CopyFrom(poMessage)
        ExchangeOrderID = poMessage.ExchangeOrderID
        CurrentVolume = poMessage.CurrentVolume
        ' Nullable prices pass across as they are, so a price absent in the source stays absent
        ' here.
        CurrentLimitPrice = poMessage.CurrentLimitPrice
        CurrentStopPrice = poMessage.CurrentStopPrice
        PriceType = poMessage.PriceType
        TimeType = poMessage.TimeType
        WorkingVolume = poMessage.WorkingVolume
        ExecutingLoginID = poMessage.ExecutingLoginID
        ActivationType = poMessage.ActivationType
        TrailPrice = poMessage.TrailPrice
        CurrentMaxShow = poMessage.CurrentMaxShow
        UserID = poMessage.UserID
        UserName = poMessage.UserName
        UserAddress = poMessage.UserAddress
        SessionID = poMessage.SessionID
        AppID = poMessage.AppID
        AppName = poMessage.AppName
        RoutingUserID = poMessage.RoutingUserID
        RoutingUserName = poMessage.RoutingUserName
        NewVolume = poMessage.NewVolume
        NewLimitPrice = poMessage.NewLimitPrice
        NewStopPrice = poMessage.NewStopPrice
        NewMaxShow = poMessage.NewMaxShow
        Tag = poMessage.Tag
        TagClOrdId = poMessage.TagClOrdId
        TagOrigClOrdId = poMessage.TagOrigClOrdId
        SMPID = poMessage.SMPID
        ExchangeLoginID = poMessage.ExchangeLoginID
        ExchangeLocation = poMessage.ExchangeLocation
        ATSRegulatoryID = poMessage.ATSRegulatoryID
        MaxVolume = poMessage.MaxVolume
        SequenceOrder = poMessage.SequenceOrder
        AuthorizedTraderID = poMessage.AuthorizedTraderID
        ' This assigns the dictionary reference, so both messages then share one dictionary and a
        ' change made through either shows in the other.
        InstructionExtra = poMessage.InstructionExtra
        AppType = poMessage.AppType
        ActivationDetails = poMessage.ActivationDetails
    End Sub

    ''' <summary>
    ''' Every string field starts as an empty string and InstructionExtra as an empty dictionary, so
    ''' a freshly made message has no Nothing strings and a dictionary that the writer and the XML
    ''' loop can walk.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        ExchangeOrderID = ""
        ExecutingLoginID = ""
        UserID = ""
        UserName = ""
        UserAddress = ""
        SessionID = ""
        AppID = ""
        AppName = ""
        RoutingUserID = ""
        RoutingUserName = ""
        Tag = ""
        TagClOrdId = ""
        TagOrigClOrdId = ""
        SMPID = ""
        ExchangeLoginID = ""
        ExchangeLocation = ""
        ATSRegulatoryID = ""
        AuthorizedTraderID = ""
        InstructionExtra = New Dictionary(Of String, String)()
        ActivationDetails = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemoryStream As New MemoryStream
        Dim oBinaryWriter As New BinaryWriter(oMemoryStream, Encoding.UTF8)

        ' Base fields come first; after them the layout is purely positional, so any field added,
        ' removed or moved here must be mirrored at the same spot in ParseMessageBytes, or every
        ' later field is read from the wrong bytes.
        BaseBuildMessageBytes(oBinaryWriter)
        WriteShortString(oBinaryWriter, ExchangeOrderID)
        Write7BitInt(oBinaryWriter, CurrentVolume)
        ' Enums are cast to Int32 and written with IntSize.Byte; the parser reads them with the
        ' same IntSize.Byte and casts them back to their enum types.
        WriteInt(oBinaryWriter, CType(PriceType, Int32), IntSize.Byte)
        WriteInt(oBinaryWriter, CType(TimeType, Int32), IntSize.Byte)
        Write7BitInt(oBinaryWriter, WorkingVolume)
        WriteShortString(oBinaryWriter, ExecutingLoginID)
        WriteShortString(oBinaryWriter, UserID)
        WriteShortString(oBinaryWriter, UserName)
        WriteShortString(oBinaryWriter, UserAddress)
        WriteShortString(oBinaryWriter, SessionID)
        WriteShortString(oBinaryWriter, AppID)
        WriteShortString(oBinaryWriter, AppName)
        WriteInt(oBinaryWriter, CType(ActivationType, Int32), IntSize.Byte)
        Write7BitInt(oBinaryWriter, CurrentMaxShow)
        WriteShortString(oBinaryWriter, RoutingUserID)
        WriteShortString(oBinaryWriter, RoutingUserName)
        Write7BitInt(oBinaryWriter, NewVolume)
        Write7BitInt(oBinaryWriter, NewMaxShow)
        WriteShortString(oBinaryWriter, Tag)
        WriteShortString(oBinaryWriter, TagClOrdId)
        WriteShortString(oBinaryWriter, TagOrigClOrdId)
        WriteShortString(oBinaryWriter, SMPID)
        Write7BitInt(oBinaryWriter, SequenceOrder)
        WriteShortString(oBinaryWriter, ExchangeLoginID)
        WriteShortString(oBinaryWriter, ExchangeLocation)
        WriteShortString(oBinaryWriter, ATSRegulatoryID)
        Write7BitInt(oBinaryWriter, MaxVolume)
        WriteShortString(oBinaryWriter, AuthorizedTraderID)
        WriteInt(oBinaryWriter, CType(AppType, Int32), IntSize.Byte)
        ' The five nullable prices follow all the scalar fields in the order current limit,
        ' current stop, new limit, new stop, trail; the parser reads them in that same order.
        Write7BitPriceN(oBinaryWriter, CurrentLimitPrice)
        Write7BitPriceN(oBinaryWriter, CurrentStopPrice)
        Write7BitPriceN(oBinaryWriter, NewLimitPrice)
        Write7BitPriceN(oBinaryWriter, NewStopPrice)
        Write7BitPriceN(oBinaryWriter, TrailPrice)
        ' The dictionary goes out through WriteStringDictionary and comes back through
        ' ReadStringDictionary, one position before the final string.
        WriteStringDictionary(oBinaryWriter, InstructionExtra)
        ' ActivationDetails alone uses BinaryWriter.Write(String), a length-prefixed UTF-8 string,
        ' and is read back with ReadString as the last field of the payload.
        oBinaryWriter.Write(ActivationDetails)
        Return oMemoryStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim oMemoryStream As New MemoryStream(pbData)
        Dim oBinaryReader As New BinaryReader(oMemoryStream, Encoding.UTF8)

        BaseParseMessageBytes(oBinaryReader)
        ExchangeOrderID = ReadShortString(oBinaryReader)
        CurrentVolume = Read7BitInt(oBinaryReader)
        ' Each one-byte enum is read as an integer and cast back with CType, which accepts any
        ' number even when the enum defines no member for it.
        PriceType = CType(ReadInt(oBinaryReader, IntSize.Byte), PriceType)
        TimeType = CType(ReadInt(oBinaryReader, IntSize.Byte), TimeType)
        WorkingVolume = Read7BitInt(oBinaryReader)
        ExecutingLoginID = ReadShortString(oBinaryReader)
        ' UserID, SessionID and AppID are upper-cased with UCase on read only, while
        ' BuildMessageBytes sends them as they are; a UserID of "abc" written and parsed back
        ' comes out as "ABC", whereas names and addresses keep their case.
        UserID = UCase(ReadShortString(oBinaryReader))
        UserName = ReadShortString(oBinaryReader)
        UserAddress = ReadShortString(oBinaryReader)
        SessionID = UCase(ReadShortString(oBinaryReader))
        AppID = UCase(ReadShortString(oBinaryReader))
        AppName = ReadShortString(oBinaryReader)
        ActivationType = CType(ReadInt(oBinaryReader, IntSize.Byte), ActivationType)
        CurrentMaxShow = Read7BitInt(oBinaryReader)
        RoutingUserID = ReadShortString(oBinaryReader)
        RoutingUserName = ReadShortString(oBinaryReader)
        NewVolume = Read7BitInt(oBinaryReader)
        NewMaxShow = Read7BitInt(oBinaryReader)
        Tag = ReadShortString(oBinaryReader)
        TagClOrdId = ReadShortString(oBinaryReader)
        TagOrigClOrdId = ReadShortString(oBinaryReader)
        SMPID = ReadShortString(oBinaryReader)
        SequenceOrder = Read7BitInt(oBinaryReader)
        ExchangeLoginID = ReadShortString(oBinaryReader)
        ExchangeLocation = ReadShortString(oBinaryReader)
        ATSRegulatoryID = ReadShortString(oBinaryReader)
        MaxVolume = Read7BitInt(oBinaryReader)
        AuthorizedTraderID = ReadShortString(oBinaryReader)

        ' AppType is read here, after AuthorizedTraderID and before the prices, matching its write
        ' position.
        AppType = CType(ReadInt(oBinaryReader, IntSize.Byte), ApplicationType)

        CurrentLimitPrice = Read7BitPriceN(oBinaryReader)
        CurrentStopPrice = Read7BitPriceN(oBinaryReader)
        NewLimitPrice = Read7BitPriceN(oBinaryReader)
        NewStopPrice = Read7BitPriceN(oBinaryReader)
        TrailPrice = Read7BitPriceN(oBinaryReader)
        ' The dictionary read from the payload replaces the one InitMessageData created.
        InstructionExtra = ReadStringDictionary(oBinaryReader)
        ActivationDetails = oBinaryReader.ReadString
    End Sub

    ''' <summary>
    ''' XML puts every scalar field as an attribute of one element named after MessageType, followed
    ''' by a child element holding the dictionary.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oDocument As New XmlDocument, oElement As XmlNode, oGroup As XmlNode, oChild As XmlNode

        oElement = oDocument.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oDocument.AppendChild(oElement)
        BaseToXML(oElement)
        XMLUtil.SaveAttribute(oElement, "ExchangeOrderID", ExchangeOrderID)
        XMLUtil.SaveAttribute(oElement, "CurrentVolume", CurrentVolume)
        XMLUtil.SaveAttribute(oElement, "CurrentLimitPrice", CurrentLimitPrice)
        XMLUtil.SaveAttribute(oElement, "CurrentStopPrice", CurrentStopPrice)
        XMLUtil.SaveAttribute(oElement, "NewVolume", NewVolume)
        XMLUtil.SaveAttribute(oElement, "NewLimitPrice", NewLimitPrice)
        XMLUtil.SaveAttribute(oElement, "NewStopPrice", NewStopPrice)
        ' Enums appear in XML as their numeric values via CInt, not as names.
        XMLUtil.SaveAttribute(oElement, "PriceType", CInt(PriceType))
        XMLUtil.SaveAttribute(oElement, "TimeType", CInt(TimeType))
        XMLUtil.SaveAttribute(oElement, "WorkingVolume", WorkingVolume)
        XMLUtil.SaveAttribute(oElement, "ExecutingLoginID", ExecutingLoginID)
        XMLUtil.SaveAttribute(oElement, "UserID", UserID)
        XMLUtil.SaveAttribute(oElement, "UserName", UserName)
        XMLUtil.SaveAttribute(oElement, "UserAddress", UserAddress)
        XMLUtil.SaveAttribute(oElement, "SessionID", SessionID)
        XMLUtil.SaveAttribute(oElement, "AppID", AppID)
        XMLUtil.SaveAttribute(oElement, "AppName", AppName)
        XMLUtil.SaveAttribute(oElement, "ActivationType", CInt(ActivationType))
        XMLUtil.SaveAttribute(oElement, "ActivationDetails", ActivationDetails)
        XMLUtil.SaveAttribute(oElement, "TrailPrice", TrailPrice)
        XMLUtil.SaveAttribute(oElement, "CurrentMaxShow", CurrentMaxShow)
        XMLUtil.SaveAttribute(oElement, "NewMaxShow", NewMaxShow)
        XMLUtil.SaveAttribute(oElement, "RoutingUserID", RoutingUserID)
        XMLUtil.SaveAttribute(oElement, "RoutingUserName", RoutingUserName)
        XMLUtil.SaveAttribute(oElement, "Tag", Tag)
        XMLUtil.SaveAttribute(oElement, "TagClOrdId", TagClOrdId)
        XMLUtil.SaveAttribute(oElement, "TagOrigClOrdId", TagOrigClOrdId)
        XMLUtil.SaveAttribute(oElement, "SMPID", SMPID)
        XMLUtil.SaveAttribute(oElement, "SequenceOrder", SequenceOrder)
        XMLUtil.SaveAttribute(oElement, "ExchangeLoginID", ExchangeLoginID)
        XMLUtil.SaveAttribute(oElement, "ExchangeLocation", ExchangeLocation)
        XMLUtil.SaveAttribute(oElement, "ATSRegulatoryID", ATSRegulatoryID)
        XMLUtil.SaveAttribute(oElement, "MaxVolume", MaxVolume)
        XMLUtil.SaveAttribute(oElement, "AuthorizedTraderID", AuthorizedTraderID)
        XMLUtil.SaveAttribute(oElement, "AppType", CInt(AppType))

        ' The group element is always added, so an empty InstructionExtra gives an empty
        ' InstructionExtra element; each pair becomes a Detail child, so the pair A to 1 yields a
        ' Detail whose Key is A and whose Value is 1.
        oGroup = oDocument.CreateNode(XmlNodeType.Element, "InstructionExtra", "")
        oElement.AppendChild(oGroup)
        For Each oPair As KeyValuePair(Of String, String) In InstructionExtra
            oChild = oDocument.CreateNode(XmlNodeType.Element, "Detail", "")
            oGroup.AppendChild(oChild)
            XMLUtil.SaveAttribute(oChild, "Key", oPair.Key)
            XMLUtil.SaveAttribute(oChild, "Value", oPair.Value)
        Next

        Return oElement.OuterXml
    End Function

End Class


'======================================================================================================================================================================================================================
<Obsolete("Not needed when all clients are running 4.7.14")>
Public Class MsgOrderUpdateTrade
    Inherits MsgOrderUpdateBase

    '------------------------------------------------------------------------------------------------------------------------
    Private Const mciMessageVersion As Short = 4
    '------------------------------------------------------------------------------------------------------------------------

    '------------------------------------------------------------------------------------------------------------------------------------
    'Shared data
    '------------------------------------------------------------------------------------------------------------------------------------
    Public TotalFillVolume As Integer, WorkingVolume As Integer, Volume As Integer
    ''' <summary>
    ''' Still written and read as a four-byte integer between Volume and ResidualVolume; Price is
    ''' appended at the end of the payload.
    ''' </summary>
    <Obsolete("Use Price Instead")>
    Public Ticks As Integer
    ''' <summary>
    ''' Nullable, and left unset when the payload is version 3 or lower, because only versions above
    ''' 3 carry it.
    ''' </summary>
    Public Price As Price?
    Public ResidualVolume As Integer
    '------------------------------------------------------------------------------------------------------------------------------------
    Public ExchangeTradeID As String, ContraTrader As String, ContraBroker As String
    Public TradeDate As Date, SequenceOrder As Integer
    '------------------------------------------------------------------------------------------------------------------------------------

    Public Sub New()
        MyBase.New(MessageType.OrderUpdateTrade, mciMessageVersion)
    End Sub
    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.OrderUpdateTrade, piMessageVersion, mciMessageVersion, pbData)
    End Sub
    ''' <summary>
    ''' Only the three trade strings get defaults here; the rest come from BaseInitMessageData or
    ''' their type defaults.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        ExchangeTradeID = ""
        ContraTrader = ""
        ContraBroker = ""
    End Sub
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemoryStream As New MemoryStream
        Dim oBinaryWriter As New BinaryWriter(oMemoryStream, Encoding.UTF8)

        ' Always writes the full version 4 layout: four-byte integers, length-prefixed strings,
        ' the date as an eight-byte tick count, the BaseBuildMessageBytes3 block, then Price.
        BaseBuildMessageBytes(oBinaryWriter)
        oBinaryWriter.Write(TotalFillVolume)
        oBinaryWriter.Write(WorkingVolume)
        oBinaryWriter.Write(Volume)
        oBinaryWriter.Write(Ticks)
        oBinaryWriter.Write(ResidualVolume)
        ' Strings pass through Message.IfNull with an empty default before the length-prefixed
        ' write; ReadString reads them back at the same positions.
        oBinaryWriter.Write(Message.IfNull(ExchangeTradeID, ""))
        oBinaryWriter.Write(Message.IfNull(ContraTrader, ""))
        oBinaryWriter.Write(Message.IfNull(ContraBroker, ""))
        oBinaryWriter.Write(TradeDate.Ticks)
        oBinaryWriter.Write(SequenceOrder)
        BaseBuildMessageBytes3(oBinaryWriter, Me)
        WritePrice(oBinaryWriter, Price)
        Return oMemoryStream.ToArray
    End Function
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim oMemoryStream As New MemoryStream(pbData)
        Dim oBinaryReader As New BinaryReader(oMemoryStream, Encoding.UTF8)

        BaseParseMessageBytes(oBinaryReader)
        TotalFillVolume = oBinaryReader.ReadInt32()
        WorkingVolume = oBinaryReader.ReadInt32()
        Volume = oBinaryReader.ReadInt32()
        Ticks = oBinaryReader.ReadInt32()
        ResidualVolume = oBinaryReader.ReadInt32()
        ExchangeTradeID = oBinaryReader.ReadString()
        ContraTrader = oBinaryReader.ReadString()
        ContraBroker = oBinaryReader.ReadString()
        ' New Date(ticks) rebuilds the value from the tick count alone, so the DateTimeKind is not
        ' carried.
        TradeDate = New Date(oBinaryReader.ReadInt64)
        ' Version gates: a version 1 payload ends after TradeDate, version 2 adds SequenceOrder,
        ' version 3 the BaseParseMessageBytes3 block, version 4 Price; fields the payload lacks
        ' keep whatever they held before.
        If Me.MessageVersion > 1 Then
            SequenceOrder = oBinaryReader.ReadInt32()
        End If
        If Me.MessageVersion > 2 Then
            BaseParseMessageBytes3(oBinaryReader, Me)
        End If
        If Me.MessageVersion > 3 Then
            Price = ReadPrice(oBinaryReader)
        End If
    End Sub
    ''' <summary>
    ''' Integers are saved through ToString, and TradeDate through Date.ToString, which follows the
    ''' current culture's date format.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As New System.Xml.XmlDocument()
        Dim oMessage As System.Xml.XmlNode = oDoc.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString(), "")
        oDoc.AppendChild(oMessage)
        BaseToXML(oMessage)

        XMLUtil.SaveAttribute(oMessage, "TotalFillVolume", TotalFillVolume.ToString())
        XMLUtil.SaveAttribute(oMessage, "WorkingVolume", WorkingVolume.ToString())
        XMLUtil.SaveAttribute(oMessage, "Volume", Volume.ToString())
        XMLUtil.SaveAttribute(oMessage, "Ticks", Ticks.ToString())
        ' Price is saved as a nullable value, so it can be Nothing for older payloads while Ticks
        ' is always present.
        XMLUtil.SaveAttribute(oMessage, "Price", Price)
        XMLUtil.SaveAttribute(oMessage, "ResidualVolume", ResidualVolume.ToString())
        XMLUtil.SaveAttribute(oMessage, "ExchangeTradeID", ExchangeTradeID)
        XMLUtil.SaveAttribute(oMessage, "ContraTrader", ContraTrader)
        XMLUtil.SaveAttribute(oMessage, "ContraBroker", ContraBroker)
        XMLUtil.SaveAttribute(oMessage, "TradeDate", TradeDate.ToString())
        XMLUtil.SaveAttribute(oMessage, "SequenceOrder", SequenceOrder)
        Return oMessage.OuterXml
    End Function

End Class

'======================================================================================================================================================================================================================
' **********   OBSOLETE   **********
' TEMP TO MIGRATE OLDER PROGRAMS
<Obsolete("Not needed when all clients are running 4.7.14")>
Public Class MsgOrderUpdateTrade2
    Inherits Message
    '------------------------------------------------------------------------------------------------------------------------
    Private Const mciMessageVersion As Short = 4
    '------------------------------------------------------------------------------------------------------------------------
    Public Update As MsgOrderUpdateTrade
    '------------------------------------------------------------------------------------------------------------------------
    Public Sub New()
        ' Leaves Update as Nothing; it must be assigned before BuildMessageBytes or
        ' BuildMessageXML runs, since both use it without a check and InitMessageData does not
        ' create one.
        MyBase.New(MessageType.OrderUpdateTrade2, MessageCategory.Order, mciMessageVersion)
    End Sub
    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.OrderUpdateTrade2, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub
    ''' <summary>
    ''' Stores the given update by reference, not a copy.
    ''' </summary>
    Public Sub New(poUpdate As MsgOrderUpdateTrade)
        MyBase.New(MessageType.OrderUpdateTrade2, MessageCategory.Order, mciMessageVersion)
        Update = poUpdate
    End Sub
    ''' <summary>
    ''' Empty because all data lives in Update, which ParseMessageBytes creates.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
    End Sub
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemoryStream As New MemoryStream
        Dim oBinaryWriter As New BinaryWriter(oMemoryStream, Encoding.UTF8)

        ' Same field order as MsgOrderUpdateTrade.BuildMessageBytes, but the base part goes
        ' through the shared BaseBuildMessageBytes2 and the trade strings through
        ' WriteShortString, so this payload must be read by this class's own parser.
        MsgOrderUpdateBase.BaseBuildMessageBytes2(oBinaryWriter, Update)
        oBinaryWriter.Write(Update.TotalFillVolume)
        oBinaryWriter.Write(Update.WorkingVolume)
        oBinaryWriter.Write(Update.Volume)
        oBinaryWriter.Write(Update.Ticks)
        oBinaryWriter.Write(Update.ResidualVolume)
        WriteShortString(oBinaryWriter, Update.ExchangeTradeID)
        WriteShortString(oBinaryWriter, Update.ContraTrader)
        WriteShortString(oBinaryWriter, Update.ContraBroker)
        oBinaryWriter.Write(Update.TradeDate.Ticks)
        oBinaryWriter.Write(Update.SequenceOrder)
        MsgOrderUpdateBase.BaseBuildMessageBytes3(oBinaryWriter, Update)
        Message.WritePrice(oBinaryWriter, Update.Price)
        Return oMemoryStream.ToArray
    End Function
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim oMemoryStream As New MemoryStream(pbData)
        Dim oBinaryReader As New BinaryReader(oMemoryStream, Encoding.UTF8)

        ' A fresh MsgOrderUpdateTrade is created on every parse, replacing any earlier Update, and
        ' filled through the shared MsgOrderUpdateBase helpers.
        Update = New MsgOrderUpdateTrade
        MsgOrderUpdateBase.BaseParseMessageBytes2(oBinaryReader, Update)
        Update.TotalFillVolume = oBinaryReader.ReadInt32()
        Update.WorkingVolume = oBinaryReader.ReadInt32()
        Update.Volume = oBinaryReader.ReadInt32()
        Update.Ticks = oBinaryReader.ReadInt32()
        Update.ResidualVolume = oBinaryReader.ReadInt32()
        Update.ExchangeTradeID = ReadShortString(oBinaryReader)
        Update.ContraTrader = ReadShortString(oBinaryReader)
        Update.ContraBroker = ReadShortString(oBinaryReader)
        Update.TradeDate = New Date(oBinaryReader.ReadInt64)
        ' Version checks use this wrapper's MessageVersion, not Update's, because the wrapper's
        ' payload is what is being read.
        If Me.MessageVersion > 1 Then
            Update.SequenceOrder = oBinaryReader.ReadInt32()
        End If
        If Me.MessageVersion > 2 Then
            MsgOrderUpdateBase.BaseParseMessageBytes3(oBinaryReader, Update)
        End If
        If Me.MessageVersion > 3 Then
            Update.Price = ReadPrice(oBinaryReader)
        End If
    End Sub
    ''' <summary>
    ''' Returns the wrapped update's ToXML output with nothing from the wrapper added; Update must
    ''' not be Nothing here.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Return Update.ToXML()
    End Function
End Class
