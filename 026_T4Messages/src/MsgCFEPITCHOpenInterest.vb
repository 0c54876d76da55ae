' Models a CFE PITCH open-interest message: a time offset, a fixed-width symbol, a trade date and
' an open-interest count. The fields are written to a byte payload and read back in the same
' order, then shown as one XML element with an attribute per field. The symbol width of 6 is
' passed separately to both the writer and the reader, so the two values have to stay the same.
Imports System.IO
Imports System.Xml

<System.CLSCompliant(False)> _
<CFEPITCH.PITCHMessageType(186, MessageType.CFEPITCHOpenInterest)> _
Public Class MsgCFEPITCHOpenInterest
    Inherits MsgCFEPITCH

    Public TimeOffset As UInt32
    Public Symbol As String
    ''' <summary>
    ''' TradeDate is carried as a raw UInt32 and passed through unchanged; no date conversion
    ''' happens in this class.
    ''' </summary>
    Public TradeDate As UInt32
    Public OpenInterest As UInt32

#Region " Construction "

    Public Sub New()
        MyBase.New(MessageType.CFEPITCHOpenInterest, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.CFEPITCHOpenInterest, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

#End Region

#Region " Message Data Management "

    Protected Overrides Sub InitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oStream As New MemoryStream
        Dim oWriter As New BinaryWriter(oStream)

        WritePITCHUInt32(TimeOffset, oWriter)
        ' Symbol occupies a fixed width of 6 on both write and read; if the two widths differ,
        ' TradeDate and OpenInterest are read starting from the wrong place in the stream.
        WritePITCHString(Symbol, 6, oWriter)
        WritePITCHUInt32(TradeDate, oWriter)
        WritePITCHUInt32(OpenInterest, oWriter)
        Return oStream.ToArray
    End Function

    ''' <summary>
    ''' Each read consumes the next field from the stream, so the order here must match
    ''' BuildMessageBytes exactly.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Using oReader As New BinaryReader(New MemoryStream(pbData))
            TimeOffset = ReadPITCHUInt32(oReader)
            Symbol = ReadPITCHString(oReader, 6)
            TradeDate = ReadPITCHUInt32(oReader)
            OpenInterest = ReadPITCHUInt32(oReader)
        End Using
    End Sub

    ''' <summary>
    ''' The element name comes from the MessageType enum value, and the attributes are saved in the
    ''' same order as the byte fields.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As XmlDocument = New XmlDocument()
        Dim oEntry As XmlNode

        oEntry = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oEntry)

        XMLUtil.SaveAttribute(oEntry, "TimeOffset", TimeOffset)
        XMLUtil.SaveAttribute(oEntry, "Symbol", Symbol)
        XMLUtil.SaveAttribute(oEntry, "TradeDate", TradeDate)
        XMLUtil.SaveAttribute(oEntry, "OpenInterest", OpenInterest)

        Return oEntry.OuterXml
    End Function

#End Region

End Class
