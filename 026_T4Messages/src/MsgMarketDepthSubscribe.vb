' Carries a depth subscription for one market. The public fields hold the options, and
' InitMessageData gives them starting values. BuildMessageBytes and ParseMessageBytes must walk
' the same fields in the same order. The writer always emits the full version 7 layout, while the
' parser reads each later field only when MessageVersion is high enough and otherwise assigns a
' default, so payloads in older layouts still decode. BuildMessageXML exposes every field as an
' attribute.
Imports System.Text

Public Class MsgMarketDepthSubscribe
    Inherits MsgMarketBase

    ''' <summary>
    ''' Raise this whenever a field is appended to the end of the binary layout, and add a matching
    ''' MessageVersion check in ParseMessageBytes.
    ''' </summary>
    Const mciMessageVersion As Short = 7

    Public ExchangeID As String
    Public DepthBuffer As DepthBuffer
    Public DepthLevels As DepthLevels
    Public CreateMarket As Boolean
    Public EnableHistory As Boolean
    Public EnableTradeVolume As Boolean
    Public ContractID As String
    Public MCQuotes As Boolean
    Public DueToConnection As Boolean
    Public Group As String
    Public Delayed As Boolean

    Public Sub New()
        MyBase.New(MessageType.MarketDepthSubscribe, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.MarketDepthSubscribe, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True)
    End Sub

    ''' <summary>
    ''' EnableHistory and EnableTradeVolume start as True, matching the defaults the parser assigns
    ''' for version 1 payloads. DueToConnection, DepthBuffer and DepthLevels are not set here.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        ExchangeID = ""
        CreateMarket = False
        EnableHistory = True
        EnableTradeVolume = True
        ContractID = ""
        Group = ""
        MCQuotes = False
        Delayed = False
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oStream As New IO.MemoryStream
        Dim oWriter As New IO.BinaryWriter(oStream, System.Text.Encoding.UTF8)
        oWriter.Write(IfNull(MarketID, ""))
        oWriter.Write(IfNull(ExchangeID, ""))
        ' Both enums travel as four-byte integers and are read back with ReadInt32 straight into
        ' the enum fields.
        oWriter.Write(Convert.ToInt32(DepthBuffer))
        oWriter.Write(Convert.ToInt32(DepthLevels))
        oWriter.Write(CreateMarket)
        oWriter.Write(EnableHistory)
        oWriter.Write(EnableTradeVolume)
        oWriter.Write(IfNull(ContractID, ""))
        ' CreateMarket through MCQuotes use the BinaryWriter's own Boolean, while DueToConnection
        ' and Delayed use the WriteBoolean helper. The parser pairs each field with the matching
        ' reader, so changing one side alone shifts every later field.
        oWriter.Write(MCQuotes)
        WriteBoolean(oWriter, DueToConnection)
        WriteShortString(oWriter, Group)
        WriteBoolean(oWriter, Delayed)
        Return oStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim oStream As New IO.MemoryStream(pbData)
        Dim oReader As New IO.BinaryReader(oStream, System.Text.Encoding.UTF8)
        MarketID = oReader.ReadString
        ExchangeID = oReader.ReadString
        DepthBuffer = oReader.ReadInt32
        DepthLevels = oReader.ReadInt32
        CreateMarket = oReader.ReadBoolean
        If MessageVersion > 1 Then
            EnableHistory = oReader.ReadBoolean
            EnableTradeVolume = oReader.ReadBoolean
        Else
            EnableHistory = True
            EnableTradeVolume = True
        End If

        If MessageVersion > 2 Then
            ContractID = oReader.ReadString
        Else
            ContractID = ""
        End If

        If MessageVersion > 3 Then
            MCQuotes = oReader.ReadBoolean
        Else
            MCQuotes = False
        End If

        ' A payload older than version 5 is treated as sent because of a connection, unlike the
        ' False defaults given to the other flags.
        If MessageVersion > 4 Then
            DueToConnection = ReadBoolean(oReader)
        Else
            DueToConnection = True
        End If

        If MessageVersion > 5 Then
            Group = ReadShortString(oReader)
        Else
            Group = ""
        End If

        If MessageVersion > 6 Then
            Delayed = ReadBoolean(oReader)
        Else
            Delayed = False
        End If
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oDocument As New Xml.XmlDocument
        Dim oParent As Xml.XmlNode = oDocument.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        oDocument.AppendChild(oParent)
        SaveAttribute(oParent, "MarketID", MarketID)
        SaveAttribute(oParent, "ExchangeID", ExchangeID)
        SaveAttribute(oParent, "DepthBuffer", DepthBuffer.ToString)
        SaveAttribute(oParent, "DepthLevels", DepthLevels.ToString)
        SaveAttribute(oParent, "CreateMarket", CreateMarket.ToString)
        SaveAttribute(oParent, "EnableHistory", EnableHistory.ToString)
        SaveAttribute(oParent, "EnableTradeVolume", EnableTradeVolume.ToString)
        SaveAttribute(oParent, "ContractID", ContractID)
        SaveAttribute(oParent, "MCQuotes", MCQuotes.ToString)
        SaveAttribute(oParent, "DueToConnection", DueToConnection.ToString)
        SaveAttribute(oParent, "Group", Group)
        SaveAttribute(oParent, "Delayed", Delayed)
        Return oParent.OuterXml
    End Function

End Class
