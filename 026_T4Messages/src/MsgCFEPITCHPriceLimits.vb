' Models a CFE PITCH price-limits message: a time offset, a fixed-width symbol, and an upper and
' lower price limit. The fields are written to a byte payload and read back in the same order,
' then rendered as one XML element. The symbol width of 6 and the order of the two limits must
' match between the writer and the reader.
Imports System.IO
Imports System.Xml

<System.CLSCompliant(False)> _
<CFEPITCH.PITCHMessageType(190, MessageType.CFEPITCHPriceLimits)> _
Public Class MsgCFEPITCHPriceLimits
    Inherits MsgCFEPITCH

    Public TimeOffset As UInt32
    Public Symbol As String
    ''' <summary>
    ''' Both limits are signed 64-bit values, passed through unchanged with no scaling in this
    ''' class.
    ''' </summary>
    Public UpperPriceLimit As Int64
    Public LowerPriceLimit As Int64

#Region " Construction "

    Public Sub New()
        MyBase.New(MessageType.CFEPITCHPriceLimits, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.CFEPITCHPriceLimits, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

#End Region

#Region " Message Data Management "

    Protected Overrides Sub InitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oStream As New MemoryStream
        Dim oWriter As New BinaryWriter(oStream)

        WritePITCHUInt32(TimeOffset, oWriter)
        WritePITCHString(Symbol, 6, oWriter)
        ' Upper is written before lower; if the order were swapped on only one side, the two
        ' limits would silently exchange values on a round trip.
        WritePITCHInt64(UpperPriceLimit, oWriter)
        WritePITCHInt64(LowerPriceLimit, oWriter)
        Return oStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' Reads from a new stream over pbData in the same order BuildMessageBytes writes; the
        ' Using block disposes the reader and its stream when done.
        Using oReader As New BinaryReader(New MemoryStream(pbData))
            TimeOffset = ReadPITCHUInt32(oReader)
            Symbol = ReadPITCHString(oReader, 6)
            UpperPriceLimit = ReadPITCHInt64(oReader)
            LowerPriceLimit = ReadPITCHInt64(oReader)
        End Using
    End Sub

    ''' <summary>
    ''' Returns a single element named after the MessageType enum value, with the two limits saved
    ''' as separate attributes.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As XmlDocument = New XmlDocument()
        Dim oEntry As XmlNode

        oEntry = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oEntry)

        XMLUtil.SaveAttribute(oEntry, "TimeOffset", TimeOffset)
        XMLUtil.SaveAttribute(oEntry, "Symbol", Symbol)
        XMLUtil.SaveAttribute(oEntry, "UpperPriceLimit", UpperPriceLimit)
        XMLUtil.SaveAttribute(oEntry, "LowerPriceLimit", LowerPriceLimit)

        Return oEntry.OuterXml
    End Function

#End Region

End Class
