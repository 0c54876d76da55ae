Option Explicit On
Option Strict Off
Imports System.Collections.Generic
Imports System.Text
Imports System.Xml
Imports T4.Serialization

''' <summary>
''' A trade happened on an exchange for the specified order
''' </summary>
<Obsolete("Not needed when all servers are running 4.7.15")>
Public Class MsgExOrderUpdateTradeLeg
    Inherits MsgExOrderUpdateBase

    ''' <summary>
    ''' Version 2 appends Price after OriginalExchangeTradeID. ParseMessageBytes reads Price
    ''' only when MessageVersion &gt; 1, so version-1 data ends right after
    ''' OriginalExchangeTradeID. Any further field must also go at the end, with a version bump
    ''' and a matching guard.
    ''' </summary>
    Const mciMessageVersion As Short = 2

    ''' <summary>
    ''' The index of the order-leg
    ''' </summary>
    Public LegIndex As Integer

    ''' <summary>
    ''' volume of trade
    ''' </summary>
    Public Volume As Integer

    ''' <summary>
    ''' price of trade
    ''' </summary>
    <Obsolete("Use Price Instead")>
    Public Ticks As Integer

    ''' <summary>
    ''' Nullable. It stays Nothing when the data carried no price, and the XML output receives
    ''' it as it stands.
    ''' </summary>
    Public Price As Price?

    ''' <summary>
    ''' Exchange trade id
    ''' </summary>
    Public ExchangeTradeID As String

    ''' <summary>
    ''' Original Exchange trade id
    ''' </summary>
    Public OriginalExchangeTradeID As String

    ''' <summary>
    ''' Fix code of trader on other side(s) of the trade
    ''' </summary>
    Public ContraTrader As String

    ''' <summary>
    ''' Fix code of broker on other side(s) of the trade
    ''' </summary>
    Public ContraBroker As String

    Public TradeType As ExTradeType

    Public ImplyTradeDetails As Boolean

    ''' <summary>
    ''' The current order volume after the trade
    ''' </summary>
    Public ResidualVolume As Integer

    ''' <summary>
    ''' Time of trade
    ''' </summary>
    Public TradeDate As Date

#Region " Base Constructors"

    Public Sub New()
        MyBase.New(MessageType.ExOrderUpdateTradeLeg, mciMessageVersion)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.ExOrderUpdateTradeLeg, piMessageVersion, mciMessageVersion, pbData)
    End Sub

#End Region

    ''' <summary>
    ''' Initializes module-level variables to Nothing for message fields that are arrays or collections, 
    ''' to defaults in other cases. Always call the base MessageType Initialize function
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        ExchangeTradeID = ""
        OriginalExchangeTradeID = ""
        ContraTrader = ""
        ContraBroker = ""
        ImplyTradeDetails = False
        ' ResidualVolume defaults to -1 rather than 0. Both forms send it unchanged, so a
        ' value that was never set reaches the reader as -1.
        ResidualVolume = -1
    End Sub

    ''' <summary>
    ''' Serialize the message to a byte array for sending on the network.
    ''' Always call the base MessageType function to ensure that the common Message values are serialized.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        ' The write order here is the wire layout. ParseMessageBytes must read the same fields
        ' in the same order with the same encodings. Base fields come first.
        Dim mstmBuffer As New System.IO.MemoryStream
        Dim mobwWriter As New System.IO.BinaryWriter(mstmBuffer, System.Text.Encoding.UTF8)
        BaseBuildMessageBytes(mobwWriter)
        mobwWriter.Write(LegIndex)
        mobwWriter.Write(Volume)
        ' Ticks is still written even though Price replaces it. This keeps the version-1
        ' layout intact for readers that stop before Price.
        mobwWriter.Write(Ticks)
        ' BinaryWriter.Write(String) throws ArgumentNullException on Nothing, so each of these
        ' strings falls back to "".
        mobwWriter.Write(Message.IfNull(ExchangeTradeID, ""))
        mobwWriter.Write(Message.IfNull(ContraTrader, ""))
        mobwWriter.Write(Message.IfNull(ContraBroker, ""))
        ' Written with IntSize.Byte, so TradeType values must fit the size that option writes.
        ' The parser reads it back with the same size.
        Message.WriteInt(mobwWriter, TradeType, Message.IntSize.Byte)
        mobwWriter.Write(ImplyTradeDetails)
        mobwWriter.Write(ResidualVolume)
        ' Stored as 100-nanosecond ticks since 0001-01-01, so one second adds 10,000,000. The
        ' Kind is not written; the parsed Date comes back as Unspecified.
        mobwWriter.Write(TradeDate.Ticks)
        ' Unlike the three strings above, this one uses WriteShortString, so the reader must
        ' use ReadShortString, not ReadString.
        Message.WriteShortString(mobwWriter, OriginalExchangeTradeID)

        Message.WritePrice(mobwWriter, Price)

        Return mstmBuffer.ToArray

    End Function

    ''' <summary>
    ''' Parse the serialized message bytes into the module-level variables. 
    ''' Always call the base MessageType function to ensure that the common Message values are parsed.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim mstmBuffer As New System.IO.MemoryStream(pbData)
        Dim mobwReader As New System.IO.BinaryReader(mstmBuffer, System.Text.Encoding.UTF8)
        BaseParseMessageBytes(mobwReader)
        LegIndex = mobwReader.ReadInt32()
        Volume = mobwReader.ReadInt32()
        Ticks = mobwReader.ReadInt32()
        ExchangeTradeID = mobwReader.ReadString()
        ContraTrader = mobwReader.ReadString()
        ContraBroker = mobwReader.ReadString()
        TradeType = Message.ReadInt(mobwReader, Message.IntSize.Byte)
        ImplyTradeDetails = mobwReader.ReadBoolean()
        ResidualVolume = mobwReader.ReadInt32()
        TradeDate = New Date(mobwReader.ReadInt64)
        OriginalExchangeTradeID = Message.ReadShortString(mobwReader)
        ' Without this guard, a version-1 payload would be read past its end, and BinaryReader
        ' throws EndOfStreamException. Price is not assigned in that case and keeps its prior
        ' value.
        If MessageVersion > 1 Then
            Price = Message.ReadPrice(mobwReader)
        End If

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New XmlDocument
        Dim mxmlNodeMessage As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        xmlDoc.AppendChild(mxmlNodeMessage)
        BaseToXML(mxmlNodeMessage)
        XMLUtil.SaveAttribute(mxmlNodeMessage, "LegIndex", LegIndex.ToString)
        XMLUtil.SaveAttribute(mxmlNodeMessage, "Volume", Volume.ToString)
        XMLUtil.SaveAttribute(mxmlNodeMessage, "Ticks", Ticks.ToString)
        XMLUtil.SaveAttribute(mxmlNodeMessage, "Price", Price)
        XMLUtil.SaveAttribute(mxmlNodeMessage, "ResidualVolume", ResidualVolume.ToString)
        XMLUtil.SaveAttribute(mxmlNodeMessage, "ExchangeTradeID", ExchangeTradeID)
        XMLUtil.SaveAttribute(mxmlNodeMessage, "OriginalExchangeTradeID", OriginalExchangeTradeID)
        XMLUtil.SaveAttribute(mxmlNodeMessage, "ContraTrader", ContraTrader)
        XMLUtil.SaveAttribute(mxmlNodeMessage, "ContraBroker", ContraBroker)
        ' Date.ToString uses the current culture, so this attribute's text differs between
        ' machines. It is for display only.
        XMLUtil.SaveAttribute(mxmlNodeMessage, "TradeDate", TradeDate.ToString)
        XMLUtil.SaveAttribute(mxmlNodeMessage, "TradeType", TradeType.ToString)
        XMLUtil.SaveAttribute(mxmlNodeMessage, "ImplyTradeDetails", ImplyTradeDetails.ToString)
        Return mxmlNodeMessage.OuterXml
    End Function
End Class

''' <summary>
''' Compact counterpart of MsgExOrderUpdateTradeLeg under its own message type. It has no Ticks,
''' its Price is not nullable, and it uses 7-bit and short-string encodings. The two byte
''' layouts are not interchangeable.
''' </summary>
Public Class MsgExOrderUpdateTradeLegD
    Inherits MsgExOrderUpdateBaseD

    ''' <summary>
    ''' The parser has no version branches. Adding a field means raising this value and guarding
    ''' the read on MessageVersion, as the full form does.
    ''' </summary>
    Const mciMessageVersion As Short = 1

    ''' <summary>
    ''' The index of the order-leg
    ''' </summary>
    Public LegIndex As Integer

    ''' <summary>
    ''' volume of trade
    ''' </summary>
    Public Volume As Integer

    Public Price As Price

    ''' <summary>
    ''' Exchange trade id
    ''' </summary>
    Public ExchangeTradeID As String

    ''' <summary>
    ''' Original Exchange trade id
    ''' </summary>
    Public OriginalExchangeTradeID As String

    ''' <summary>
    ''' Fix code of trader on other side(s) of the trade
    ''' </summary>
    Public ContraTrader As String

    ''' <summary>
    ''' Fix code of broker on other side(s) of the trade
    ''' </summary>
    Public ContraBroker As String

    Public TradeType As ExTradeType

    Public ImplyTradeDetails As Boolean

    ''' <summary>
    ''' The current order volume after the trade
    ''' </summary>
    Public ResidualVolume As Integer

    ''' <summary>
    ''' Time of trade
    ''' </summary>
    Public TradeDate As Date

#Region " Base Constructors"

    Public Sub New()
        MyBase.New(MessageType.ExOrderUpdateTradeLegD, mciMessageVersion)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.ExOrderUpdateTradeLegD, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    <Obsolete("Not needed when all servers are running 4.7.15")>
    Public Sub New(poMessage As MsgExOrderUpdateTradeLeg)
        MyBase.New(MessageType.ExOrderUpdateTradeLegD, mciMessageVersion)
        ' CopyFrom fills the base fields. The per-field copies below must cover every field
        ' added to either class, or the converted message drops it.
        CopyFrom(poMessage)
        LegIndex = poMessage.LegIndex
        Volume = poMessage.Volume
        ' A missing price becomes the default Price. Afterwards it cannot be told apart from a
        ' real default-valued price. Ticks is not carried over.
        Price = poMessage.Price.GetValueOrDefault
        ExchangeTradeID = poMessage.ExchangeTradeID
        OriginalExchangeTradeID = poMessage.OriginalExchangeTradeID
        ContraTrader = poMessage.ContraTrader
        ContraBroker = poMessage.ContraBroker
        TradeType = poMessage.TradeType
        ImplyTradeDetails = poMessage.ImplyTradeDetails
        ResidualVolume = poMessage.ResidualVolume
        TradeDate = poMessage.TradeDate
    End Sub

#End Region

    ''' <summary>
    ''' Initializes module-level variables to Nothing for message fields that are arrays or collections, 
    ''' to defaults in other cases. Always call the base MessageType Initialize function
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        ExchangeTradeID = ""
        OriginalExchangeTradeID = ""
        ContraTrader = ""
        ContraBroker = ""
        ImplyTradeDetails = False
        ResidualVolume = -1
    End Sub

    ''' <summary>
    ''' Serialize the message to a byte array for sending on the network.
    ''' Always call the base MessageType function to ensure that the common Message values are serialized.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim mstmBuffer As New System.IO.MemoryStream
        Dim mobwWriter As New System.IO.BinaryWriter(mstmBuffer, System.Text.Encoding.UTF8)
        BaseBuildMessageBytes(mobwWriter)
        ' Every Write7Bit/ShortString call here must be matched by the corresponding Read
        ' call, in this same order, in ParseMessageBytes.
        Message.Write7BitInt(mobwWriter, LegIndex)
        Message.Write7BitInt(mobwWriter, Volume)
        Message.Write7BitPrice(mobwWriter, Price)
        Message.WriteShortString(mobwWriter, ExchangeTradeID)
        Message.WriteShortString(mobwWriter, ContraTrader)
        Message.WriteShortString(mobwWriter, ContraBroker)
        Message.WriteInt(mobwWriter, TradeType, Message.IntSize.Byte)
        Message.WriteBoolean(mobwWriter, ImplyTradeDetails)
        Message.Write7BitInt(mobwWriter, ResidualVolume)
        Message.Write7BitDatetime(mobwWriter, TradeDate)
        Message.WriteShortString(mobwWriter, OriginalExchangeTradeID)

        Return mstmBuffer.ToArray

    End Function

    ''' <summary>
    ''' Parse the serialized message bytes into the module-level variables. 
    ''' Always call the base MessageType function to ensure that the common Message values are parsed.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim mstmBuffer As New System.IO.MemoryStream(pbData)
        Dim mobwReader As New System.IO.BinaryReader(mstmBuffer, System.Text.Encoding.UTF8)
        BaseParseMessageBytes(mobwReader)
        LegIndex = Message.Read7BitInt(mobwReader)
        Volume = Message.Read7BitInt(mobwReader)
        Price = Message.Read7BitPrice(mobwReader)
        ExchangeTradeID = Message.ReadShortString(mobwReader)
        ContraTrader = Message.ReadShortString(mobwReader)
        ContraBroker = Message.ReadShortString(mobwReader)
        TradeType = Message.ReadInt(mobwReader, Message.IntSize.Byte)
        ImplyTradeDetails = Message.ReadBoolean(mobwReader)
        ResidualVolume = Message.Read7BitInt(mobwReader)
        TradeDate = Message.Read7BitDatetime(mobwReader)
        OriginalExchangeTradeID = Message.ReadShortString(mobwReader)

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New XmlDocument
        Dim mxmlNodeMessage As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        xmlDoc.AppendChild(mxmlNodeMessage)
        BaseToXML(mxmlNodeMessage)
        XMLUtil.SaveAttribute(mxmlNodeMessage, "LegIndex", LegIndex)
        XMLUtil.SaveAttribute(mxmlNodeMessage, "Volume", Volume)
        XMLUtil.SaveAttribute(mxmlNodeMessage, "Price", Price)
        XMLUtil.SaveAttribute(mxmlNodeMessage, "ResidualVolume", ResidualVolume)
        XMLUtil.SaveAttribute(mxmlNodeMessage, "ExchangeTradeID", ExchangeTradeID)
        XMLUtil.SaveAttribute(mxmlNodeMessage, "OriginalExchangeTradeID", OriginalExchangeTradeID)
        XMLUtil.SaveAttribute(mxmlNodeMessage, "ContraTrader", ContraTrader)
        XMLUtil.SaveAttribute(mxmlNodeMessage, "ContraBroker", ContraBroker)
        XMLUtil.SaveAttribute(mxmlNodeMessage, "TradeDate", TradeDate)
        ' TradeType is written as its number here, while the full form writes the enum name.
        ' XML from the two forms differs for the same trade.
        XMLUtil.SaveAttribute(mxmlNodeMessage, "TradeType", CInt(TradeType))
        XMLUtil.SaveAttribute(mxmlNodeMessage, "ImplyTradeDetails", ImplyTradeDetails)
        Return mxmlNodeMessage.OuterXml
    End Function
End Class
