' Holds an end-of-day summary for one symbol (prices, volumes, open interest and a flags byte) and
' converts it to a payload, back from one, and to an XML element. ParseMessageBytes reads the
' first nine fields unconditionally, but the last three only when enough bytes remain, so shorter
' payloads still parse. BuildMessageBytes writes all twelve fields, so a short payload that is
' parsed and rebuilt comes out longer. BuildMessageXML emits every field whether or not the
' trailing part was present.
Imports System.IO

''' <summary>
''' End Of Day Summary
''' </summary>
''' <remarks></remarks>
<CLSCompliant(False)>
<CFEPITCH.PITCHMessageType(186, T4.Messages.MessageType.CFEPITCHEndOfDaySummary)>
Public Class MsgCFEPITCHEndOfDaySummary
    Inherits MsgCFEPITCH

    Public TimeOffset As UInt32
    Public Symbol As String
    Public TradeDate As UInt32
    Public OpenInterest As UInt32
    ''' <summary>
    ''' Prices are signed 64-bit values stored as read, with no scaling applied here.
    ''' </summary>
    Public HighPrice As Int64
    Public LowPrice As Int64
    Public OpenPrice As Int64
    Public ClosePrice As Int64
    Public TotalVolume As UInt32
    ''' <summary>
    ''' BlockVolume, ECRPVolume and SummaryFlags form the optional trailing part: 4 + 4 + 1 = 9
    ''' bytes.
    ''' </summary>
    Public BlockVolume As UInt32
    Public ECRPVolume As UInt32
    Public SummaryFlags As Byte

#Region " Constructors "

    Public Sub New()

        MyBase.New(T4.Messages.MessageType.CFEPITCHEndOfDaySummary, T4.Messages.MessageCategory.Misc)

    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)

        MyBase.New(T4.Messages.MessageType.CFEPITCHEndOfDaySummary, T4.Messages.MessageCategory.Misc, piMessageVersion, pbData)

    End Sub

#End Region

    ''' <summary>
    ''' No defaults are set, so Symbol stays Nothing until assigned or parsed, and on a new instance
    ''' the trailing fields stay zero when a payload lacks them.
    ''' </summary>
    Protected Overrides Sub InitMessageData()

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim loMsgStream As New MemoryStream
        Dim loStreamWriter As New BinaryWriter(loMsgStream)

        WritePITCHUInt32(TimeOffset, loStreamWriter)
        WritePITCHString(Symbol, 6, loStreamWriter)
        WritePITCHUInt32(TradeDate, loStreamWriter)
        WritePITCHUInt32(OpenInterest, loStreamWriter)
        WritePITCHInt64(HighPrice, loStreamWriter)
        WritePITCHInt64(LowPrice, loStreamWriter)
        WritePITCHInt64(OpenPrice, loStreamWriter)
        WritePITCHInt64(ClosePrice, loStreamWriter)
        WritePITCHUInt32(TotalVolume, loStreamWriter)
        WritePITCHUInt32(BlockVolume, loStreamWriter)
        WritePITCHUInt32(ECRPVolume, loStreamWriter)
        WritePITCHByte(SummaryFlags, loStreamWriter)

        ' All twelve fields are written, so the result includes the nine trailing bytes even when
        ' a parsed payload had none.
        Return loMsgStream.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)

        Using loStreamReader As New BinaryReader(New MemoryStream(pbData))
            TimeOffset = ReadPITCHUInt32(loStreamReader)
            Symbol = ReadPITCHString(loStreamReader, 6)
            TradeDate = ReadPITCHUInt32(loStreamReader)
            OpenInterest = ReadPITCHUInt32(loStreamReader)
            HighPrice = ReadPITCHInt64(loStreamReader)
            LowPrice = ReadPITCHInt64(loStreamReader)
            OpenPrice = ReadPITCHInt64(loStreamReader)
            ClosePrice = ReadPITCHInt64(loStreamReader)
            ' TotalVolume ends the part that is read regardless of payload length.
            TotalVolume = ReadPITCHUInt32(loStreamReader)


            'New InstrumentDefinition to support cross product summary, it can be optionally added to the current message.
            If (loStreamReader.BaseStream.Length - loStreamReader.BaseStream.Position >= 9) Then
                ' Length minus Position is the count of unread bytes. With 9 or more left after
                ' TotalVolume, all three trailing fields are read. With 0 to 8 left, none are, so
                ' BlockVolume, ECRPVolume and SummaryFlags keep their earlier values rather than
                ' being partly filled.
                BlockVolume = ReadPITCHUInt32(loStreamReader)
                ECRPVolume = ReadPITCHUInt32(loStreamReader)
                SummaryFlags = ReadPITCHByte(loStreamReader)
            End If
        End Using

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oXml As New Xml.XmlDocument
        Dim oMessageNode As Xml.XmlNode

        oMessageNode = oXml.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oXml.AppendChild(oMessageNode)

        XMLUtil.SaveAttribute(oMessageNode, "TimeOffset", TimeOffset)
        XMLUtil.SaveAttribute(oMessageNode, "Symbol", Symbol)
        XMLUtil.SaveAttribute(oMessageNode, "TradeDate", TradeDate)
        XMLUtil.SaveAttribute(oMessageNode, "OpenInterest", OpenInterest)
        XMLUtil.SaveAttribute(oMessageNode, "HighPrice", HighPrice)
        XMLUtil.SaveAttribute(oMessageNode, "LowPrice", LowPrice)
        XMLUtil.SaveAttribute(oMessageNode, "OpenPrice", OpenPrice)
        XMLUtil.SaveAttribute(oMessageNode, "ClosePrice", ClosePrice)
        XMLUtil.SaveAttribute(oMessageNode, "TotalVolume", TotalVolume)
        ' The trailing fields are emitted even when the parsed payload lacked them, showing
        ' whatever values they still hold.
        XMLUtil.SaveAttribute(oMessageNode, "BlockVolume", BlockVolume)
        ' ECRPVolume appears under the attribute name TotalECRPVolumeVolume, so XML readers must
        ' look for that name.
        XMLUtil.SaveAttribute(oMessageNode, "TotalECRPVolumeVolume", ECRPVolume)
        XMLUtil.SaveAttribute(oMessageNode, "SummaryFlags", SummaryFlags)

        Return oMessageNode.OuterXml

    End Function

End Class
