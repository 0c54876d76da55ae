''' <summary>
''' Holds one strategy-creation request of the ETI message family and converts it between its public
''' fields, a binary layout chosen by MessageVersion, and an XML trace. BuildMessageBytes and
''' ParseMessageBytes share the same per-version layouts and must mirror each other exactly: same
''' fields, same order, same widths, same padding. Each layout is a request header, a run of scalar
''' fields, a one-byte leg counter, a 20-wide text slot and padding, then one fixed record per entry
''' in InstrumentLegs. BuildMessageXML renders the same state without looking at the version.
''' </summary>
<CLSCompliant(False)> _
Public Class MsgEurexETICreateStrategy
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' Written and read only for versions 131 and 140, where it comes right after the header and
    ''' goes through the price helpers rather than a plain Double writer.
    ''' </summary>
    Public RelatedPx As Double?
    Public MarketSegmentID As Integer?
    Public SecuritySubType As Integer?
    ''' <summary>
    ''' Part of the layout only from version 120 on, written as two bytes between SecuritySubType
    ''' and ProductComplex.
    ''' </summary>
    Public QuantityScalingFactor As UShort?
    ''' <summary>
    ''' Appears only in the version 2 layout; every other version ignores it on both write and read.
    ''' </summary>
    Public RegulatoryID As UInteger?
    ''' <summary>
    ''' Used only by versions 25, 30, 40, 50, 60 and 61, where it is the first field after the
    ''' request header.
    ''' </summary>
    Public ComplianceID As ULong?
    Public ProductComplex As Byte?
    ''' <summary>
    ''' Fills the 20-wide text slot only in versions 1 and 2; every later version puts
    ''' ComplianceText in that same slot instead.
    ''' </summary>
    Public RegulatoryText As String
    ''' <summary>
    ''' Written and read from version 111 on, as one byte directly after the leg counter.
    ''' </summary>
    Public MultilegModel As Byte?
    Public ComplianceText As String
    ''' <summary>
    ''' Its count goes on the wire as a single byte, so a list longer than 255 makes Convert.ToByte
    ''' throw OverflowException and BuildMessageBytes never returns an array.
    ''' </summary>
    Public InstrumentLegs As List(Of ETIInstrumentLeg)

    ''' <summary>
    ''' Creates an outgoing message; type and category are fixed, and MessageVersion is left to the
    ''' base class.
    ''' </summary>
    Sub New()
        MyBase.New(MessageType.EurexETICreateStrategy, MessageCategory.Misc)
    End Sub

    ''' <summary>
    ''' Hands the version and raw bytes to the base class; MessageVersion then decides which layout
    ''' ParseMessageBytes follows.
    ''' </summary>
    Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETICreateStrategy, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Runs the base reset first, then clears every field of this class and gives InstrumentLegs a
    ''' new empty list, so the builders can iterate it without a null check.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        RelatedPx = Nothing
        MarketSegmentID = Nothing
        SecuritySubType = Nothing
        QuantityScalingFactor = Nothing
        ProductComplex = Nothing
        RegulatoryID = Nothing
        ComplianceID = Nothing
        RegulatoryText = Nothing
        MultilegModel = Nothing
        ComplianceText = Nothing

        InstrumentLegs = New List(Of ETIInstrumentLeg)
    End Sub

    ''' <summary>
    ''' Picks the layout from MessageVersion and writes the fields in wire order; a version not
    ''' named in any Case writes nothing, so the method returns an empty array.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim moStreamWriter As New IO.MemoryStream
        ' The writer uses UTF8, so any string it writes directly is encoded that way.
        Dim moBinaryWriter As New IO.BinaryWriter(moStreamWriter, System.Text.Encoding.UTF8)

        ' Versions grouped in one Case share a byte-identical layout; adding a version means
        ' adding it to the matching Case here and in ParseMessageBytes.
        Select Case MessageVersion
            Case 1
                WriteRequestHeader(moBinaryWriter)
                ETIWriteInt32(moBinaryWriter, MarketSegmentID)
                ETIWriteInt32(moBinaryWriter, SecuritySubType)
                ETIWriteUInt8(moBinaryWriter, ProductComplex)
                ' The counter is written before the legs, and the reader uses it to decide how
                ' many leg records follow.
                ETIWriteCounter8(moBinaryWriter, Convert.ToByte(InstrumentLegs.Count))
                ETIWriteString(moBinaryWriter, RegulatoryText, 20)
                ' Taking each helper at the width its name gives, the block after the header is
                ' 4+4+1+1+20+2 = 32 bytes.
                ETIWritePad(moBinaryWriter, 2)
                For Each leg In InstrumentLegs
                    ETIWriteInt64(moBinaryWriter, leg.LegSecurityID)
                    ETIWritePriceType(moBinaryWriter, leg.LegPrice)
                    ETIWriteInt32(moBinaryWriter, leg.LegSymbol)
                    ' Up to version 61 the ratio goes out as a signed 32-bit value; a ratio above
                    ' Int32.MaxValue makes Convert.ToInt32 throw OverflowException.
                    ETIWriteInt32(moBinaryWriter, Convert.ToInt32(leg.LegRatioQty))
                    ETIWriteUInt8(moBinaryWriter, leg.LegSide)
                    ETIWriteUInt8(moBinaryWriter, leg.LegSecurityType)
                    ' Each leg record ends with six pad bytes; the reader skips the same six, so
                    ' both sides must change together.
                    ETIWritePad(moBinaryWriter, 6)
                Next

            Case 2
                WriteRequestHeader(moBinaryWriter)
                ETIWriteInt32(moBinaryWriter, MarketSegmentID)
                ETIWriteInt32(moBinaryWriter, SecuritySubType)
                ETIWriteUInt32(moBinaryWriter, RegulatoryID)
                ETIWriteUInt8(moBinaryWriter, ProductComplex)
                ETIWriteCounter8(moBinaryWriter, Convert.ToByte(InstrumentLegs.Count))
                ETIWriteString(moBinaryWriter, RegulatoryText, 20)
                ' The extra four-byte RegulatoryID is why the pad grows to 6: 4+4+4+1+1+20+6 = 40
                ' bytes.
                ETIWritePad(moBinaryWriter, 6)
                For Each leg In InstrumentLegs
                    ETIWriteInt64(moBinaryWriter, leg.LegSecurityID)
                    ETIWritePriceType(moBinaryWriter, leg.LegPrice)
                    ETIWriteInt32(moBinaryWriter, leg.LegSymbol)
                    ETIWriteInt32(moBinaryWriter, Convert.ToInt32(leg.LegRatioQty))
                    ETIWriteUInt8(moBinaryWriter, leg.LegSide)
                    ETIWriteUInt8(moBinaryWriter, leg.LegSecurityType)
                    ETIWritePad(moBinaryWriter, 6)
                Next

            Case 25, 30, 40, 50, 60, 61
                WriteRequestHeader(moBinaryWriter)
                ' ComplianceID comes before MarketSegmentID only in this group; from version 70 on
                ' it is no longer sent at all.
                ETIWriteUInt64(moBinaryWriter, ComplianceID)
                ETIWriteInt32(moBinaryWriter, MarketSegmentID)
                ETIWriteInt32(moBinaryWriter, SecuritySubType)
                ETIWriteUInt8(moBinaryWriter, ProductComplex)
                ETIWriteCounter8(moBinaryWriter, Convert.ToByte(InstrumentLegs.Count))
                ETIWriteString(moBinaryWriter, ComplianceText, 20)
                ' 8+4+4+1+1+20+2 = 40 bytes for this block.
                ETIWritePad(moBinaryWriter, 2)
                For Each leg In InstrumentLegs
                    ETIWriteInt64(moBinaryWriter, leg.LegSecurityID)
                    ETIWritePriceType(moBinaryWriter, leg.LegPrice)
                    ETIWriteInt32(moBinaryWriter, leg.LegSymbol)
                    ETIWriteInt32(moBinaryWriter, Convert.ToInt32(leg.LegRatioQty))
                    ETIWriteUInt8(moBinaryWriter, leg.LegSide)
                    ETIWriteUInt8(moBinaryWriter, leg.LegSecurityType)
                    ETIWritePad(moBinaryWriter, 6)
                Next

            Case 70, 71, 80, 81, 90, 91, 100, 101, 110
                WriteRequestHeader(moBinaryWriter)
                ETIWriteInt32(moBinaryWriter, MarketSegmentID)
                ETIWriteInt32(moBinaryWriter, SecuritySubType)
                ETIWriteUInt8(moBinaryWriter, ProductComplex)
                ETIWriteCounter8(moBinaryWriter, Convert.ToByte(InstrumentLegs.Count))
                ' From this group on, ComplianceText takes the text slot, and RegulatoryText is no
                ' longer written.
                ETIWriteString(moBinaryWriter, ComplianceText, 20)
                ETIWritePad(moBinaryWriter, 2)
                For Each leg In InstrumentLegs
                    ETIWriteInt64(moBinaryWriter, leg.LegSecurityID)
                    ETIWritePriceType(moBinaryWriter, leg.LegPrice)
                    ETIWriteInt32(moBinaryWriter, leg.LegSymbol)
                    ' From version 70 on the ratio is written unsigned, so no Int32 conversion or
                    ' overflow check happens here.
                    ETIWriteUInt32(moBinaryWriter, leg.LegRatioQty)
                    ETIWriteUInt8(moBinaryWriter, leg.LegSide)
                    ETIWriteUInt8(moBinaryWriter, leg.LegSecurityType)
                    ETIWritePad(moBinaryWriter, 6)
                Next

            Case 111
                WriteRequestHeader(moBinaryWriter)
                ETIWriteInt32(moBinaryWriter, MarketSegmentID)
                ETIWriteInt32(moBinaryWriter, SecuritySubType)
                ETIWriteUInt8(moBinaryWriter, ProductComplex)
                ETIWriteCounter8(moBinaryWriter, Convert.ToByte(InstrumentLegs.Count))
                ' MultilegModel takes one byte of what was padding, so the pad shrinks from 2 to 1
                ' and the block stays 32 bytes.
                ETIWriteUInt8(moBinaryWriter, MultilegModel)
                ETIWriteString(moBinaryWriter, ComplianceText, 20)
                ETIWritePad(moBinaryWriter, 1)
                For Each leg In InstrumentLegs
                    ETIWriteInt64(moBinaryWriter, leg.LegSecurityID)
                    ETIWritePriceType(moBinaryWriter, leg.LegPrice)
                    ETIWriteInt32(moBinaryWriter, leg.LegSymbol)
                    ETIWriteUInt32(moBinaryWriter, leg.LegRatioQty)
                    ETIWriteUInt8(moBinaryWriter, leg.LegSide)
                    ETIWriteUInt8(moBinaryWriter, leg.LegSecurityType)
                    ETIWritePad(moBinaryWriter, 6)
                Next

            Case 120, 121, 130
                WriteRequestHeader(moBinaryWriter)
                ETIWriteInt32(moBinaryWriter, MarketSegmentID)
                ETIWriteInt32(moBinaryWriter, SecuritySubType)
                ' The two-byte scaling factor plus MultilegModel push the block past 32, so the
                ' pad becomes 7: 4+4+2+1+1+1+20+7 = 40.
                ETIWriteUInt16(moBinaryWriter, QuantityScalingFactor)
                ETIWriteUInt8(moBinaryWriter, ProductComplex)
                ETIWriteCounter8(moBinaryWriter, Convert.ToByte(InstrumentLegs.Count))
                ETIWriteUInt8(moBinaryWriter, MultilegModel)
                ETIWriteString(moBinaryWriter, ComplianceText, 20)
                ETIWritePad(moBinaryWriter, 7)
                For Each leg In InstrumentLegs
                    ETIWriteInt64(moBinaryWriter, leg.LegSecurityID)
                    ETIWritePriceType(moBinaryWriter, leg.LegPrice)
                    ETIWriteInt32(moBinaryWriter, leg.LegSymbol)
                    ETIWriteUInt32(moBinaryWriter, leg.LegRatioQty)
                    ETIWriteUInt8(moBinaryWriter, leg.LegSide)
                    ETIWriteUInt8(moBinaryWriter, leg.LegSecurityType)
                    ETIWritePad(moBinaryWriter, 6)
                Next

            Case 131, 140
                WriteRequestHeader(moBinaryWriter)
                ' Only this group sends a price ahead of MarketSegmentID, so every later field
                ' shifts by the width the price helper writes.
                ETIWritePriceType(moBinaryWriter, RelatedPx)
                ETIWriteInt32(moBinaryWriter, MarketSegmentID)
                ETIWriteInt32(moBinaryWriter, SecuritySubType)
                ETIWriteUInt16(moBinaryWriter, QuantityScalingFactor)
                ETIWriteUInt8(moBinaryWriter, ProductComplex)
                ETIWriteCounter8(moBinaryWriter, Convert.ToByte(InstrumentLegs.Count))
                ETIWriteUInt8(moBinaryWriter, MultilegModel)
                ETIWriteString(moBinaryWriter, ComplianceText, 20)
                ETIWritePad(moBinaryWriter, 7)
                For Each leg In InstrumentLegs
                    ETIWriteInt64(moBinaryWriter, leg.LegSecurityID)
                    ETIWritePriceType(moBinaryWriter, leg.LegPrice)
                    ETIWriteInt32(moBinaryWriter, leg.LegSymbol)
                    ETIWriteUInt32(moBinaryWriter, leg.LegRatioQty)
                    ETIWriteUInt8(moBinaryWriter, leg.LegSide)
                    ETIWriteUInt8(moBinaryWriter, leg.LegSecurityType)
                    ETIWritePad(moBinaryWriter, 6)
                Next

        End Select

        ' Returns the whole stream, header included; for an unlisted version this is zero bytes.
        Return moStreamWriter.ToArray()
    End Function

    ''' <summary>
    ''' Reads fields in exactly the order BuildMessageBytes writes them for the same version; a
    ''' single mismatch in width or pad shifts every later field.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' The reader is built over the given array directly, so a short array makes a read helper
        ' fail partway through.
        Dim moBinaryReader As New IO.BinaryReader(New IO.MemoryStream(pbData), System.Text.Encoding.UTF8)

        ' Only the leg list is reset here; scalar fields not present in this version's layout keep
        ' whatever value they already held.
        InstrumentLegs = New List(Of ETIInstrumentLeg)

        Select Case MessageVersion
            Case 1
                ReadRequestHeader(moBinaryReader)
                MarketSegmentID = ETIReadInt32(moBinaryReader)
                SecuritySubType = ETIReadInt32(moBinaryReader)
                ProductComplex = ETIReadUInt8(moBinaryReader)
                ' The counter is nullable; if it comes back as Nothing, Convert.ToInt32 turns it
                ' into 0 and no leg records are read.
                Dim legsCount As Byte? = ETIReadCounter8(moBinaryReader)
                RegulatoryText = ETIReadString(moBinaryReader, 20)
                ETIReadPad(moBinaryReader, 2)
                ' For a counter of 3 the loop runs tl = 0, 1, 2 and reads three records; a counter
                ' of 0 gives 0 To -1 and skips the loop.
                For tl As Integer = 0 To Convert.ToInt32(legsCount) - 1
                    Dim leg As New ETIInstrumentLeg
                    ' The leg is added before its fields are read, so a read that throws
                    ' mid-record leaves a partly filled leg in the list.
                    InstrumentLegs.Add(leg)
                    leg.LegSecurityID = ETIReadInt64(moBinaryReader)
                    leg.LegPrice = ETIReadPriceType(moBinaryReader)
                    leg.LegSymbol = ETIReadInt32(moBinaryReader)
                    ' Versions up to 61 carry the ratio signed; a negative value makes
                    ' Convert.ToUInt32 throw OverflowException.
                    leg.LegRatioQty = Convert.ToUInt32(ETIReadInt32(moBinaryReader))
                    leg.LegSide = ETIReadUInt8(moBinaryReader)
                    leg.LegSecurityType = ETIReadUInt8(moBinaryReader)
                    ETIReadPad(moBinaryReader, 6)
                Next

            Case 2
                ReadRequestHeader(moBinaryReader)
                MarketSegmentID = ETIReadInt32(moBinaryReader)
                SecuritySubType = ETIReadInt32(moBinaryReader)
                RegulatoryID = ETIReadUInt32(moBinaryReader)
                ProductComplex = ETIReadUInt8(moBinaryReader)
                Dim legsCount As Byte? = ETIReadCounter8(moBinaryReader)
                RegulatoryText = ETIReadString(moBinaryReader, 20)
                ' Matches the six pad bytes the writer puts after RegulatoryText in version 2.
                ETIReadPad(moBinaryReader, 6)
                For tl As Integer = 0 To Convert.ToInt32(legsCount) - 1
                    Dim leg As New ETIInstrumentLeg
                    InstrumentLegs.Add(leg)
                    leg.LegSecurityID = ETIReadInt64(moBinaryReader)
                    leg.LegPrice = ETIReadPriceType(moBinaryReader)
                    leg.LegSymbol = ETIReadInt32(moBinaryReader)
                    leg.LegRatioQty = Convert.ToUInt32(ETIReadInt32(moBinaryReader))
                    leg.LegSide = ETIReadUInt8(moBinaryReader)
                    leg.LegSecurityType = ETIReadUInt8(moBinaryReader)
                    ETIReadPad(moBinaryReader, 6)
                Next

            Case 25, 30, 40, 50, 60, 61
                ReadRequestHeader(moBinaryReader)
                ' Read first in this group, mirroring the writer, before MarketSegmentID.
                ComplianceID = ETIReadUInt64(moBinaryReader)
                MarketSegmentID = ETIReadInt32(moBinaryReader)
                SecuritySubType = ETIReadInt32(moBinaryReader)
                ProductComplex = ETIReadUInt8(moBinaryReader)
                Dim legsCount As Byte? = ETIReadCounter8(moBinaryReader)
                ComplianceText = ETIReadString(moBinaryReader, 20)
                ' Skips the two pad bytes that close the 40-byte block.
                ETIReadPad(moBinaryReader, 2)
                For tl As Integer = 0 To Convert.ToInt32(legsCount) - 1
                    Dim leg As New ETIInstrumentLeg
                    InstrumentLegs.Add(leg)
                    leg.LegSecurityID = ETIReadInt64(moBinaryReader)
                    leg.LegPrice = ETIReadPriceType(moBinaryReader)
                    leg.LegSymbol = ETIReadInt32(moBinaryReader)
                    leg.LegRatioQty = Convert.ToUInt32(ETIReadInt32(moBinaryReader))
                    leg.LegSide = ETIReadUInt8(moBinaryReader)
                    leg.LegSecurityType = ETIReadUInt8(moBinaryReader)
                    ETIReadPad(moBinaryReader, 6)
                Next

            Case 70, 71, 80, 81, 90, 91, 100, 101, 110
                ReadRequestHeader(moBinaryReader)
                MarketSegmentID = ETIReadInt32(moBinaryReader)
                SecuritySubType = ETIReadInt32(moBinaryReader)
                ProductComplex = ETIReadUInt8(moBinaryReader)
                Dim legsCount As Byte? = ETIReadCounter8(moBinaryReader)
                ComplianceText = ETIReadString(moBinaryReader, 20)
                ' Skips the two pad bytes that close the 32-byte block.
                ETIReadPad(moBinaryReader, 2)
                For tl As Integer = 0 To Convert.ToInt32(legsCount) - 1
                    Dim leg As New ETIInstrumentLeg
                    InstrumentLegs.Add(leg)
                    leg.LegSecurityID = ETIReadInt64(moBinaryReader)
                    leg.LegPrice = ETIReadPriceType(moBinaryReader)
                    leg.LegSymbol = ETIReadInt32(moBinaryReader)
                    ' From version 70 on the ratio is read unsigned and stored as is, with no
                    ' conversion.
                    leg.LegRatioQty = ETIReadUInt32(moBinaryReader)
                    leg.LegSide = ETIReadUInt8(moBinaryReader)
                    leg.LegSecurityType = ETIReadUInt8(moBinaryReader)
                    ETIReadPad(moBinaryReader, 6)
                Next

            Case 111
                ReadRequestHeader(moBinaryReader)
                MarketSegmentID = ETIReadInt32(moBinaryReader)
                SecuritySubType = ETIReadInt32(moBinaryReader)
                ProductComplex = ETIReadUInt8(moBinaryReader)
                Dim legsCount As Byte? = ETIReadCounter8(moBinaryReader)
                ' Read between the counter and the text, matching where the writer places it for
                ' version 111.
                MultilegModel = ETIReadUInt8(moBinaryReader)
                ComplianceText = ETIReadString(moBinaryReader, 20)
                ' One pad byte here, not two, because MultilegModel used the other.
                ETIReadPad(moBinaryReader, 1)
                For tl As Integer = 0 To Convert.ToInt32(legsCount) - 1
                    Dim leg As New ETIInstrumentLeg
                    InstrumentLegs.Add(leg)
                    leg.LegSecurityID = ETIReadInt64(moBinaryReader)
                    leg.LegPrice = ETIReadPriceType(moBinaryReader)
                    leg.LegSymbol = ETIReadInt32(moBinaryReader)
                    leg.LegRatioQty = ETIReadUInt32(moBinaryReader)
                    leg.LegSide = ETIReadUInt8(moBinaryReader)
                    leg.LegSecurityType = ETIReadUInt8(moBinaryReader)
                    ETIReadPad(moBinaryReader, 6)
                Next

            Case 120, 121, 130
                ReadRequestHeader(moBinaryReader)
                MarketSegmentID = ETIReadInt32(moBinaryReader)
                SecuritySubType = ETIReadInt32(moBinaryReader)
                ' The scaling factor sits between SecuritySubType and ProductComplex, as in the
                ' writer.
                QuantityScalingFactor = ETIReadUInt16(moBinaryReader)
                ProductComplex = ETIReadUInt8(moBinaryReader)
                Dim legsCount As Byte? = ETIReadCounter8(moBinaryReader)
                MultilegModel = ETIReadUInt8(moBinaryReader)
                ComplianceText = ETIReadString(moBinaryReader, 20)
                ' Seven pad bytes close the 40-byte block for versions 120, 121 and 130.
                ETIReadPad(moBinaryReader, 7)
                For tl As Integer = 0 To Convert.ToInt32(legsCount) - 1
                    Dim leg As New ETIInstrumentLeg
                    InstrumentLegs.Add(leg)
                    leg.LegSecurityID = ETIReadInt64(moBinaryReader)
                    leg.LegPrice = ETIReadPriceType(moBinaryReader)
                    leg.LegSymbol = ETIReadInt32(moBinaryReader)
                    leg.LegRatioQty = ETIReadUInt32(moBinaryReader)
                    leg.LegSide = ETIReadUInt8(moBinaryReader)
                    leg.LegSecurityType = ETIReadUInt8(moBinaryReader)
                    ETIReadPad(moBinaryReader, 6)
                Next

            Case 131, 140
                ReadRequestHeader(moBinaryReader)
                ' The price comes right after the header, so the reader must take it before
                ' MarketSegmentID.
                RelatedPx = ETIReadPriceType(moBinaryReader)
                MarketSegmentID = ETIReadInt32(moBinaryReader)
                SecuritySubType = ETIReadInt32(moBinaryReader)
                QuantityScalingFactor = ETIReadUInt16(moBinaryReader)
                ProductComplex = ETIReadUInt8(moBinaryReader)
                Dim legsCount As Byte? = ETIReadCounter8(moBinaryReader)
                MultilegModel = ETIReadUInt8(moBinaryReader)
                ComplianceText = ETIReadString(moBinaryReader, 20)
                ' Same seven-byte pad as versions 120 to 130, after the same fields.
                ETIReadPad(moBinaryReader, 7)
                For tl As Integer = 0 To Convert.ToInt32(legsCount) - 1
                    Dim leg As New ETIInstrumentLeg
                    InstrumentLegs.Add(leg)
                    leg.LegSecurityID = ETIReadInt64(moBinaryReader)
                    leg.LegPrice = ETIReadPriceType(moBinaryReader)
                    leg.LegSymbol = ETIReadInt32(moBinaryReader)
                    leg.LegRatioQty = ETIReadUInt32(moBinaryReader)
                    leg.LegSide = ETIReadUInt8(moBinaryReader)
                    leg.LegSecurityType = ETIReadUInt8(moBinaryReader)
                    ETIReadPad(moBinaryReader, 6)
                Next

        End Select
    End Sub

    ''' <summary>
    ''' Builds a trace of the current field values without checking MessageVersion, so fields that
    ''' the active layout does not carry are passed on as they stand.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim moDoc As Xml.XmlDocument = New Xml.XmlDocument()
        Dim moNode As Xml.XmlNode
        Dim moSubNode As Xml.XmlNode

        ' The root element is named after MessageType's string form and has no namespace.
        moNode = moDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        moDoc.AppendChild(moNode)
        ' Header attributes come first, before this message's own fields.
        TraceRequestHeader(moNode)
        XMLUtil.SaveAttribute(moNode, "MarketSegmentID", MarketSegmentID)
        XMLUtil.SaveAttribute(moNode, "SecuritySubType", SecuritySubType)
        XMLUtil.SaveAttribute(moNode, "QuantityScalingFactor", QuantityScalingFactor)
        XMLUtil.SaveAttribute(moNode, "RegulatoryID", RegulatoryID)
        XMLUtil.SaveAttribute(moNode, "ComplianceID", ComplianceID)
        XMLUtil.SaveAttribute(moNode, "ProductComplex", ProductComplex)
        XMLUtil.SaveAttribute(moNode, "RegulatoryText", RegulatoryText)
        XMLUtil.SaveAttribute(moNode, "MultilegModel", MultilegModel)
        XMLUtil.SaveAttribute(moNode, "ComplianceText", ComplianceText)
        ' Adds one InstrumentLeg child per list entry, in list order; an empty list produces no
        ' children.
        For Each leg In InstrumentLegs
            moSubNode = moDoc.CreateNode(Xml.XmlNodeType.Element, "InstrumentLeg", "")
            moNode.AppendChild(moSubNode)
            XMLUtil.SaveAttribute(moSubNode, "LegSecurityID", leg.LegSecurityID)
            XMLUtil.SaveAttribute(moSubNode, "LegPrice", leg.LegPrice)
            XMLUtil.SaveAttribute(moSubNode, "LegSymbol", leg.LegSymbol)
            XMLUtil.SaveAttribute(moSubNode, "LegRatioQty", leg.LegRatioQty)
            XMLUtil.SaveAttribute(moSubNode, "LegSide", leg.LegSide)
            XMLUtil.SaveAttribute(moSubNode, "LegSecurityType", leg.LegSecurityType)
        Next

        ' The root is the document's only child, so its OuterXml is the whole trace, legs
        ' included.
        Return moNode.OuterXml
    End Function

    ''' <summary>
    ''' Returns True for every instance, whatever MessageVersion is.
    ''' </summary>
    Public Overrides ReadOnly Property UsesMsgSeqNum As Boolean
        Get
            Return True
        End Get
    End Property

End Class
