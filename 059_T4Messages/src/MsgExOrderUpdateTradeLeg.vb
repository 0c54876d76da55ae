''' <summary>
''' Carries one trade leg of an exchange order update as a versioned binary message whose base-class
''' fields come first and this class's fields follow. BuildMessageBytes and ParseMessageBytes must
''' read and write the fields in the same order and with the same helpers. Version 2 adds a nullable
''' Price at the very end, so a version 1 payload parses without it. BuildMessageXML renders the
''' same values as attributes of one element named after the message type.
''' </summary>
<Obsolete("Not needed when all servers are running 4.7.15")>
Public Class MsgExOrderUpdateTradeLeg : Inherits MsgExOrderUpdateBase

    ''' <summary>
    ''' New messages are stamped with this version; ParseMessageBytes reads Price only when the
    ''' incoming version is above 1.
    ''' </summary>
    Const mciMessageVersion = 2                ' Current implimented message version

    ' Version 2:  26 Jan 2015,  add price

    Public LegIndex As Int32
    Public Volume As Int32
    <Obsolete("Use Price Instead")>
    Public Ticks As Int32
    Public Price As Price?
    Public ExchangeTradeID As String
    Public OriginalExchangeTradeID As String
    Public ContraTrader As String
    Public ContraBroker As String
    Public TradeType As ExTradeType
    Public ImplyTradeDetails As Boolean
    Public ResidualVolume As Int32

    Public TradeDate As DateTime

    Public Sub New()
        MyBase.New(MessageType.ExOrderUpdateTradeLeg, _
                   mciMessageVersion)
    End Sub

    ''' <summary>
    ''' Wraps a received payload; piMessageVersion is the sender's version, which ParseMessageBytes
    ''' later tests through MessageVersion.
    ''' </summary>
    Public Sub New(piMessageVersion As Short, _
                   pbData As Byte())
        MyBase.New(MessageType.ExOrderUpdateTradeLeg, _
                   piMessageVersion, mciMessageVersion, pbData)
    End Sub


    Protected Overrides Sub InitMessageData()
        MyBase.BaseInitMessageData()
        ExchangeTradeID = ""
        OriginalExchangeTradeID = ""
        ContraTrader = ""
        ContraBroker = ""
        ImplyTradeDetails = False
        ' -1 sets the residual volume apart from any real count of zero or more.
        ResidualVolume = -1
    End Sub


    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oStream As IO.MemoryStream
        Dim oWriter As IO.BinaryWriter

        oStream = New IO.MemoryStream
        oWriter = New IO.BinaryWriter(oStream, Text.Encoding.UTF8)

        MyBase.BaseBuildMessageBytes(oWriter)

        oWriter.Write(Me.LegIndex)
        oWriter.Write(Me.Volume)
        ' The obsolete Ticks keeps its slot in the layout, so version 1 readers still find every
        ' later field at the same position.
        oWriter.Write(Me.Ticks)
        oWriter.Write(IfNull(Me.ExchangeTradeID, ""))
        oWriter.Write(IfNull(Me.ContraTrader, ""))
        oWriter.Write(IfNull(Me.ContraBroker, ""))

        ' TradeType goes out as a single byte and must be read back with IntSize.Byte.
        WriteInt(oWriter, Me.TradeType, IntSize.Byte)

        oWriter.Write(Me.ImplyTradeDetails)
        oWriter.Write(Me.ResidualVolume)
        ' The date travels as its Int64 tick count; New Date(ticks) on read restores the instant
        ' with DateTimeKind.Unspecified.
        oWriter.Write(Me.TradeDate.Ticks)

        ' Written with the short-string helper, so it must be read with ReadShortString, not
        ' BinaryReader.ReadString.
        WriteShortString(oWriter, Me.OriginalExchangeTradeID)

        ' Price is written last so that a version 1 reader stops just before it.
        Message.WritePrice(oWriter, Price)

        Return oStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim oStream As IO.MemoryStream
        Dim oReader As IO.BinaryReader

        oStream = New IO.MemoryStream(pbData)
        oReader = New IO.BinaryReader(oStream, Text.Encoding.UTF8)

        MyBase.BaseParseMessageBytes(oReader)

        Me.LegIndex = oReader.ReadInt32()
        Me.Volume = oReader.ReadInt32()
        Me.Ticks = oReader.ReadInt32()
        Me.ExchangeTradeID = oReader.ReadString()
        Me.ContraTrader = oReader.ReadString()
        Me.ContraBroker = oReader.ReadString()

        Me.TradeType = ReadInt(oReader, IntSize.Byte)
        Me.ImplyTradeDetails = oReader.ReadBoolean()
        Me.ResidualVolume = oReader.ReadInt32()
        Me.TradeDate = New Date(oReader.ReadInt64)

        Me.OriginalExchangeTradeID = ReadShortString(oReader)

        ' For version 1 payloads Price is not assigned here; InitMessageData does not set it
        ' either, so a fresh instance keeps Nothing.
        If MyBase.MessageVersion > 1 Then
            Me.Price = ReadPrice(oReader)
        End If

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oXML As New Xml.XmlDocument
        Dim oNode As Xml.XmlNode

        oNode = oXML.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oXML.AppendChild(oNode)

        MyBase.BaseToXML(oNode)

        XMLUtil.SaveAttribute(oNode, "LegIndex", Me.LegIndex.ToString)
        XMLUtil.SaveAttribute(oNode, "Volume", Me.Volume.ToString)
        XMLUtil.SaveAttribute(oNode, "Ticks", Me.Ticks.ToString)
        XMLUtil.SaveAttribute(oNode, "Price", Price)
        XMLUtil.SaveAttribute(oNode, "ResidualVolume", Me.ResidualVolume.ToString)
        XMLUtil.SaveAttribute(oNode, "ExchangeTradeID", ExchangeTradeID)
        XMLUtil.SaveAttribute(oNode, "OriginalExchangeTradeID", OriginalExchangeTradeID)
        XMLUtil.SaveAttribute(oNode, "ContraTrader", ContraTrader)
        XMLUtil.SaveAttribute(oNode, "ContraBroker", ContraBroker)
        XMLUtil.SaveAttribute(oNode, "TradeDate", Me.TradeDate.ToString)
        XMLUtil.SaveAttribute(oNode, "TradeType", Me.TradeType.ToString)

        XMLUtil.SaveAttribute(oNode, "ImplyTradeDetails", Me.ImplyTradeDetails.ToString)

        Return oNode.OuterXml

    End Function

End Class
