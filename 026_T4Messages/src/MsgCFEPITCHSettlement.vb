' Models a CFE PITCH settlement message: a time offset, a fixed-width symbol, a trade date, a
' settlement price and a one-width issue field. BuildMessageBytes writes these five fields in
' order and ParseMessageBytes reads them back in the same order, with the string widths 6 and 1
' given separately on each side. BuildMessageXML renders the same values as attributes of one
' element named after the message type.
Imports System.IO
Imports System.Xml

<System.CLSCompliant(False)> _
<CFEPITCH.PITCHMessageType(185, MessageType.CFEPITCHSettlement)> _
Public Class MsgCFEPITCHSettlement
    Inherits MsgCFEPITCH

    Public TimeOffset As UInt32
    Public Symbol As String
    Public TradeDate As UInt32
    ''' <summary>
    ''' SettlementPrice is a signed 64-bit value passed through unchanged, and TradeDate is a raw
    ''' UInt32 with no date conversion.
    ''' </summary>
    Public SettlementPrice As Int64
    Public Issue As String

#Region " Construction "

    Public Sub New()
        MyBase.New(MessageType.CFEPITCHSettlement, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.CFEPITCHSettlement, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

#End Region

#Region " Message Data Management "

    Protected Overrides Sub InitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oStream As New MemoryStream
        Dim oWriter As New BinaryWriter(oStream)

        WritePITCHUInt32(TimeOffset, oWriter)
        ' Symbol has a fixed width of 6 and Issue a width of 1; each width must equal the one used
        ' in ParseMessageBytes, or every later field shifts.
        WritePITCHString(Symbol, 6, oWriter)
        WritePITCHUInt32(TradeDate, oWriter)
        WritePITCHInt64(SettlementPrice, oWriter)
        WritePITCHString(Issue, 1, oWriter)
        Return oStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' Reads the fields in the same order BuildMessageBytes writes them; Issue is the last
        ' field, so a width change there affects only that field.
        Using oReader As New BinaryReader(New MemoryStream(pbData))
            TimeOffset = ReadPITCHUInt32(oReader)
            Symbol = ReadPITCHString(oReader, 6)
            TradeDate = ReadPITCHUInt32(oReader)
            SettlementPrice = ReadPITCHInt64(oReader)
            Issue = ReadPITCHString(oReader, 1)
        End Using
    End Sub

    ''' <summary>
    ''' Builds a single element named from MessageType, with five attributes in wire order, and
    ''' returns its OuterXml.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As XmlDocument = New XmlDocument()
        Dim oEntry As XmlNode

        oEntry = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oEntry)

        XMLUtil.SaveAttribute(oEntry, "TimeOffset", TimeOffset)
        XMLUtil.SaveAttribute(oEntry, "Symbol", Symbol)
        XMLUtil.SaveAttribute(oEntry, "TradeDate", TradeDate)
        XMLUtil.SaveAttribute(oEntry, "SettlementPrice", SettlementPrice)
        XMLUtil.SaveAttribute(oEntry, "Issue", Issue)

        Return oEntry.OuterXml
    End Function

#End Region

End Class
