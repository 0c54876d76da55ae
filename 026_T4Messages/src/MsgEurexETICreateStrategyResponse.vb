' Converts a create-strategy response between its public fields and a binary layout chosen by
' MessageVersion, and renders the same fields as XML for tracing. BuildMessageBytes and
' ParseMessageBytes each switch on the version, and for every version group the write and read
' sequences must match exactly. The layout has no field tags, so each value is found only by the
' bytes that come before it. The fixed fields are followed by a one-byte leg count and then one
' fixed-shape record per instrument leg, which InitMessageData and ParseMessageBytes both rebuild
' as a fresh list.
Imports T4.Fields
Imports System.Xml
Imports System.IO

''' <summary>
'''   The response message to ETIMsgCreateStrategy
''' </summary>
<CLSCompliant(False)>
Public Class MsgEurexETICreateStrategyResponse
    Inherits MsgEurexETIBase

    Public LowLimitPrice As Double?

    Public HighLimitPrice As Double?

    ''' <summary>
    ''' Goes on the wire only for message versions 131 and 140, where it sits between HighLimitPrice
    ''' and SecurityID; every other version neither writes nor reads it.
    ''' </summary>
    Public RelatedPx As Double?

    Public SecurityID As Long?

    Public LastUpdateTime As DateTime?

    ''' <summary>
    ''' Typed as a timestamp and encoded with the same UTC timestamp helpers as LastUpdateTime,
    ''' directly after it.
    ''' </summary>
    Public SecurityResponseID As DateTime?

    Public MarketSegmentID As Integer?

    Public NumberOfSecurities As Integer?

    Public SecuritySubType As Integer?

    ''' <summary>
    ''' Present in the byte layout only for versions 120, 121, 130, 131 and 140, written as an
    ''' unsigned 16-bit value just before MultilegModel.
    ''' </summary>
    Public QuantityScalingFactor As UInt16?

    ''' <summary>
    '''   Indicate the trading logic of the strategy:
    '''   0 = Trading leg by leg (leg’s order book)
    '''   1 = Trading the strategy (strategy’s order book)
    '''   If LegSide = Volatility, the MultilegModel defaults to “0”
    ''' </summary>
    Public MultilegModel As Byte?

    ''' <summary>
    '''   Indicates if implied interpolation is enabled (Leg order attribute)
    '''   0 = Not allowed
    '''   1 = Allowed (default)
    ''' </summary>
    Public ImpliedMarketIndicator As Byte?

    ''' <summary>
    '''   Inter Product Spread: product complex
    '''   0 = Equity/Index (Blank = Default)
    '''   1 = Commodity
    ''' </summary>
    Public ProductComplex As Byte?

    ''' <summary>
    ''' Legs come after the fixed fields and are preceded by a one-byte count, so a message can be
    ''' built with at most 255 of them.
    ''' </summary>
    Public InstrumentLegs As List(Of ETIInstrumentLeg)

    ''' <summary>
    ''' Creates an empty outgoing message; the base constructor receives the message type and the
    ''' Misc category.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.EurexETICreateStrategyResponse, MessageCategory.Misc)
    End Sub

    ''' <summary>
    ''' Receives a version and raw bytes and passes both to the base class; the version decides
    ''' which layout ParseMessageBytes applies.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETICreateStrategyResponse, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Resets the fields below to Nothing and gives the message a new empty leg list, so a reused
    ''' instance carries no legs from an earlier message.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        Me.LowLimitPrice = Nothing
        Me.HighLimitPrice = Nothing
        Me.SecurityID = Nothing
        Me.LastUpdateTime = Nothing
        Me.SecurityResponseID = Nothing
        Me.MarketSegmentID = Nothing
        Me.NumberOfSecurities = Nothing
        Me.SecuritySubType = Nothing
        Me.QuantityScalingFactor = Nothing
        Me.MultilegModel = Nothing
        Me.ImpliedMarketIndicator = Nothing
        Me.ProductComplex = Nothing
        ' A new list rather than Clear, so a list a caller obtained earlier by reference is left
        ' untouched.
        Me.InstrumentLegs = New List(Of ETIInstrumentLeg)
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        ' The stream grows as fields are written and ToArray returns exactly the bytes written, so
        ' a version that matches no Case yields an empty array.
        Dim oStream As New MemoryStream()
        Dim oWriter As New BinaryWriter(oStream, System.Text.Encoding.UTF8)
        ' Each Case writes fields in the same order that the matching Case in ParseMessageBytes
        ' reads them; versions 1 and 2–61 produce identical bytes even though they are separate
        ' cases here.
        Select Case Me.MessageVersion
            Case 1
                Me.WriteNRResponseHeaderME(oWriter)
                Me.ETIWritePriceType(oWriter, Me.LowLimitPrice)
                Me.ETIWritePriceType(oWriter, Me.HighLimitPrice)
                Me.ETIWriteInt64(oWriter, Me.SecurityID)
                Me.ETIWriteUTCTimestamp(oWriter, Me.LastUpdateTime)
                Me.ETIWriteUTCTimestamp(oWriter, Me.SecurityResponseID)
                Me.ETIWriteInt32(oWriter, Me.MarketSegmentID)
                Me.ETIWriteInt32(oWriter, Me.NumberOfSecurities)
                Me.ETIWriteInt32(oWriter, Me.SecuritySubType)
                Me.ETIWriteUInt8(oWriter, Me.MultilegModel)
                Me.ETIWriteUInt8(oWriter, Me.ImpliedMarketIndicator)
                Me.ETIWriteUInt8(oWriter, Me.ProductComplex)
                ' Convert.ToByte throws OverflowException if there are more than 255 legs; with
                ' zero legs only the count byte is written and the loop body never runs.
                Me.ETIWriteCounter8(oWriter, Convert.ToByte(Me.InstrumentLegs.Count))
                For Each oLeg As ETIInstrumentLeg In Me.InstrumentLegs
                    Me.ETIWriteInt64(oWriter, oLeg.LegSecurityID)
                    Me.ETIWritePriceType(oWriter, oLeg.LegPrice)
                    Me.ETIWriteInt32(oWriter, oLeg.LegSymbol)
                    ' In the older layouts the ratio goes into a signed 32-bit slot through
                    ' Convert.ToInt32, which throws OverflowException for a quantity above
                    ' Int32.MaxValue.
                    Me.ETIWriteInt32(oWriter, Convert.ToInt32(oLeg.LegRatioQty))
                    Me.ETIWriteUInt8(oWriter, oLeg.LegSide)
                    Me.ETIWriteUInt8(oWriter, oLeg.LegSecurityType)
                    ' Six padding bytes close each leg record in every version group, so legs stay
                    ' at a fixed stride.
                    Me.ETIWritePad(oWriter, 6)
                Next
            Case 2, 25, 30, 40, 50, 60, 61
                Me.WriteNRResponseHeaderME(oWriter)
                Me.ETIWritePriceType(oWriter, Me.LowLimitPrice)
                Me.ETIWritePriceType(oWriter, Me.HighLimitPrice)
                Me.ETIWriteInt64(oWriter, Me.SecurityID)
                Me.ETIWriteUTCTimestamp(oWriter, Me.LastUpdateTime)
                Me.ETIWriteUTCTimestamp(oWriter, Me.SecurityResponseID)
                Me.ETIWriteInt32(oWriter, Me.MarketSegmentID)
                Me.ETIWriteInt32(oWriter, Me.NumberOfSecurities)
                Me.ETIWriteInt32(oWriter, Me.SecuritySubType)
                Me.ETIWriteUInt8(oWriter, Me.MultilegModel)
                Me.ETIWriteUInt8(oWriter, Me.ImpliedMarketIndicator)
                Me.ETIWriteUInt8(oWriter, Me.ProductComplex)
                Me.ETIWriteCounter8(oWriter, Convert.ToByte(Me.InstrumentLegs.Count))
                For Each oLeg As ETIInstrumentLeg In Me.InstrumentLegs
                    Me.ETIWriteInt64(oWriter, oLeg.LegSecurityID)
                    Me.ETIWritePriceType(oWriter, oLeg.LegPrice)
                    Me.ETIWriteInt32(oWriter, oLeg.LegSymbol)
                    Me.ETIWriteInt32(oWriter, Convert.ToInt32(oLeg.LegRatioQty))
                    Me.ETIWriteUInt8(oWriter, oLeg.LegSide)
                    Me.ETIWriteUInt8(oWriter, oLeg.LegSecurityType)
                    Me.ETIWritePad(oWriter, 6)
                Next
            ' Same layout as versions 2–61, except that LegRatioQty is written as an unsigned
            ' 32-bit value with no conversion.
            Case 70, 71, 80, 81, 90, 91, 100, 101, 110, 111
                Me.WriteNRResponseHeaderME(oWriter)
                Me.ETIWritePriceType(oWriter, Me.LowLimitPrice)
                Me.ETIWritePriceType(oWriter, Me.HighLimitPrice)
                Me.ETIWriteInt64(oWriter, Me.SecurityID)
                Me.ETIWriteUTCTimestamp(oWriter, Me.LastUpdateTime)
                Me.ETIWriteUTCTimestamp(oWriter, Me.SecurityResponseID)
                Me.ETIWriteInt32(oWriter, Me.MarketSegmentID)
                Me.ETIWriteInt32(oWriter, Me.NumberOfSecurities)
                Me.ETIWriteInt32(oWriter, Me.SecuritySubType)
                Me.ETIWriteUInt8(oWriter, Me.MultilegModel)
                Me.ETIWriteUInt8(oWriter, Me.ImpliedMarketIndicator)
                Me.ETIWriteUInt8(oWriter, Me.ProductComplex)
                Me.ETIWriteCounter8(oWriter, Convert.ToByte(Me.InstrumentLegs.Count))
                For Each oLeg As ETIInstrumentLeg In Me.InstrumentLegs
                    Me.ETIWriteInt64(oWriter, oLeg.LegSecurityID)
                    Me.ETIWritePriceType(oWriter, oLeg.LegPrice)
                    Me.ETIWriteInt32(oWriter, oLeg.LegSymbol)
                    Me.ETIWriteUInt32(oWriter, oLeg.LegRatioQty)
                    Me.ETIWriteUInt8(oWriter, oLeg.LegSide)
                    Me.ETIWriteUInt8(oWriter, oLeg.LegSecurityType)
                    Me.ETIWritePad(oWriter, 6)
                Next
            ' Adds QuantityScalingFactor after SecuritySubType and inserts six pad bytes between
            ' the leg count and the first leg; ParseMessageBytes skips that pad before its loop.
            Case 120, 121, 130
                Me.WriteNRResponseHeaderME(oWriter)
                Me.ETIWritePriceType(oWriter, Me.LowLimitPrice)
                Me.ETIWritePriceType(oWriter, Me.HighLimitPrice)
                Me.ETIWriteInt64(oWriter, Me.SecurityID)
                Me.ETIWriteUTCTimestamp(oWriter, Me.LastUpdateTime)
                Me.ETIWriteUTCTimestamp(oWriter, Me.SecurityResponseID)
                Me.ETIWriteInt32(oWriter, Me.MarketSegmentID)
                Me.ETIWriteInt32(oWriter, Me.NumberOfSecurities)
                Me.ETIWriteInt32(oWriter, Me.SecuritySubType)
                Me.ETIWriteUInt16(oWriter, Me.QuantityScalingFactor)
                Me.ETIWriteUInt8(oWriter, Me.MultilegModel)
                Me.ETIWriteUInt8(oWriter, Me.ImpliedMarketIndicator)
                Me.ETIWriteUInt8(oWriter, Me.ProductComplex)
                Me.ETIWriteCounter8(oWriter, Convert.ToByte(Me.InstrumentLegs.Count))
                Me.ETIWritePad(oWriter, 6)
                For Each oLeg As ETIInstrumentLeg In Me.InstrumentLegs
                    Me.ETIWriteInt64(oWriter, oLeg.LegSecurityID)
                    Me.ETIWritePriceType(oWriter, oLeg.LegPrice)
                    Me.ETIWriteInt32(oWriter, oLeg.LegSymbol)
                    Me.ETIWriteUInt32(oWriter, oLeg.LegRatioQty)
                    Me.ETIWriteUInt8(oWriter, oLeg.LegSide)
                    Me.ETIWriteUInt8(oWriter, oLeg.LegSecurityType)
                    Me.ETIWritePad(oWriter, 6)
                Next
            ' Same as versions 120–130 plus RelatedPx, written third right after HighLimitPrice,
            ' so every later field moves back by one price value.
            Case 131, 140
                Me.WriteNRResponseHeaderME(oWriter)
                Me.ETIWritePriceType(oWriter, Me.LowLimitPrice)
                Me.ETIWritePriceType(oWriter, Me.HighLimitPrice)
                Me.ETIWritePriceType(oWriter, Me.RelatedPx)
                Me.ETIWriteInt64(oWriter, Me.SecurityID)
                Me.ETIWriteUTCTimestamp(oWriter, Me.LastUpdateTime)
                Me.ETIWriteUTCTimestamp(oWriter, Me.SecurityResponseID)
                Me.ETIWriteInt32(oWriter, Me.MarketSegmentID)
                Me.ETIWriteInt32(oWriter, Me.NumberOfSecurities)
                Me.ETIWriteInt32(oWriter, Me.SecuritySubType)
                Me.ETIWriteUInt16(oWriter, Me.QuantityScalingFactor)
                Me.ETIWriteUInt8(oWriter, Me.MultilegModel)
                Me.ETIWriteUInt8(oWriter, Me.ImpliedMarketIndicator)
                Me.ETIWriteUInt8(oWriter, Me.ProductComplex)
                Me.ETIWriteCounter8(oWriter, Convert.ToByte(Me.InstrumentLegs.Count))
                Me.ETIWritePad(oWriter, 6)
                For Each oLeg As ETIInstrumentLeg In Me.InstrumentLegs
                    Me.ETIWriteInt64(oWriter, oLeg.LegSecurityID)
                    Me.ETIWritePriceType(oWriter, oLeg.LegPrice)
                    Me.ETIWriteInt32(oWriter, oLeg.LegSymbol)
                    Me.ETIWriteUInt32(oWriter, oLeg.LegRatioQty)
                    Me.ETIWriteUInt8(oWriter, oLeg.LegSide)
                    Me.ETIWriteUInt8(oWriter, oLeg.LegSecurityType)
                    Me.ETIWritePad(oWriter, 6)
                Next

        End Select
        Return oStream.ToArray()
    End Function

    ''' <summary>
    ''' Starts from a new empty leg list and assigns each field as it is read, in the write order of
    ''' the matching version. Versions 1 and 2–61 share one Case here because their layouts are
    ''' identical. A version matching no Case reads nothing and leaves the leg list empty.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim oStream As New MemoryStream(pbData)
        Dim oReader As New BinaryReader(oStream, System.Text.Encoding.UTF8)
        Me.InstrumentLegs = New List(Of ETIInstrumentLeg)
        Select Case Me.MessageVersion
            Case 1, 2, 25, 30, 40, 50, 60, 61
                Me.ReadNRResponseHeaderME(oReader)
                Me.LowLimitPrice = Me.ETIReadPriceType(oReader)
                Me.HighLimitPrice = Me.ETIReadPriceType(oReader)
                Me.SecurityID = Me.ETIReadInt64(oReader)
                Me.LastUpdateTime = Me.ETIReadUTCTimestamp(oReader)
                Me.SecurityResponseID = Me.ETIReadUTCTimestamp(oReader)
                Me.MarketSegmentID = Me.ETIReadInt32(oReader)
                Me.NumberOfSecurities = Me.ETIReadInt32(oReader)
                Me.SecuritySubType = Me.ETIReadInt32(oReader)
                Me.MultilegModel = Me.ETIReadUInt8(oReader)
                Me.ImpliedMarketIndicator = Me.ETIReadUInt8(oReader)
                Me.ProductComplex = Me.ETIReadUInt8(oReader)
                ' VB evaluates the loop bound once, so the count byte is read a single time. For
                ' example, a count of 3 runs i = 0, 1, 2, while a count of 0 gives an upper bound
                ' of -1 and no leg is read.
                For i As Integer = 0 To Convert.ToInt32(Me.ETIReadCounter8(oReader)) - 1
                    Dim oLeg As New ETIInstrumentLeg()
                    ' The leg is added to the list before its fields are read, and its fields are
                    ' then filled on the object already in the list.
                    Me.InstrumentLegs.Add(oLeg)
                    oLeg.LegSecurityID = Me.ETIReadInt64(oReader)
                    oLeg.LegPrice = Me.ETIReadPriceType(oReader)
                    oLeg.LegSymbol = Me.ETIReadInt32(oReader)
                    ' The older layouts store the ratio signed; Convert.ToUInt32 throws
                    ' OverflowException if the value read is negative.
                    oLeg.LegRatioQty = Convert.ToUInt32(Me.ETIReadInt32(oReader))
                    oLeg.LegSide = Me.ETIReadUInt8(oReader)
                    oLeg.LegSecurityType = Me.ETIReadUInt8(oReader)
                    ' Skips the six pad bytes so the next leg read starts at that leg's first
                    ' field.
                    Me.ETIReadPad(oReader, 6)
                Next
            ' Same as the older layouts except that LegRatioQty is read directly as unsigned,
            ' matching the writer for these versions.
            Case 70, 71, 80, 81, 90, 91, 100, 101, 110, 111
                Me.ReadNRResponseHeaderME(oReader)
                Me.LowLimitPrice = Me.ETIReadPriceType(oReader)
                Me.HighLimitPrice = Me.ETIReadPriceType(oReader)
                Me.SecurityID = Me.ETIReadInt64(oReader)
                Me.LastUpdateTime = Me.ETIReadUTCTimestamp(oReader)
                Me.SecurityResponseID = Me.ETIReadUTCTimestamp(oReader)
                Me.MarketSegmentID = Me.ETIReadInt32(oReader)
                Me.NumberOfSecurities = Me.ETIReadInt32(oReader)
                Me.SecuritySubType = Me.ETIReadInt32(oReader)
                Me.MultilegModel = Me.ETIReadUInt8(oReader)
                Me.ImpliedMarketIndicator = Me.ETIReadUInt8(oReader)
                Me.ProductComplex = Me.ETIReadUInt8(oReader)
                For i As Integer = 0 To Convert.ToInt32(Me.ETIReadCounter8(oReader)) - 1
                    Dim oLeg As New ETIInstrumentLeg()
                    Me.InstrumentLegs.Add(oLeg)
                    oLeg.LegSecurityID = Me.ETIReadInt64(oReader)
                    oLeg.LegPrice = Me.ETIReadPriceType(oReader)
                    oLeg.LegSymbol = Me.ETIReadInt32(oReader)
                    oLeg.LegRatioQty = Me.ETIReadUInt32(oReader)
                    oLeg.LegSide = Me.ETIReadUInt8(oReader)
                    oLeg.LegSecurityType = Me.ETIReadUInt8(oReader)
                    Me.ETIReadPad(oReader, 6)
                Next
            Case 120, 121, 130
                Me.ReadNRResponseHeaderME(oReader)
                Me.LowLimitPrice = Me.ETIReadPriceType(oReader)
                Me.HighLimitPrice = Me.ETIReadPriceType(oReader)
                Me.SecurityID = Me.ETIReadInt64(oReader)
                Me.LastUpdateTime = Me.ETIReadUTCTimestamp(oReader)
                Me.SecurityResponseID = Me.ETIReadUTCTimestamp(oReader)
                Me.MarketSegmentID = Me.ETIReadInt32(oReader)
                Me.NumberOfSecurities = Me.ETIReadInt32(oReader)
                Me.SecuritySubType = Me.ETIReadInt32(oReader)
                Me.QuantityScalingFactor = Me.ETIReadUInt16(oReader)
                Me.MultilegModel = Me.ETIReadUInt8(oReader)
                Me.ImpliedMarketIndicator = Me.ETIReadUInt8(oReader)
                Me.ProductComplex = Me.ETIReadUInt8(oReader)
                ' The count must be captured before the pad is skipped, because in these versions
                ' the six pad bytes sit between the count and the legs. A Nothing count converts
                ' to 0, so no legs are read.
                Dim iCounter As Byte? = Me.ETIReadCounter8(oReader)
                Me.ETIReadPad(oReader, 6)
                For i As Integer = 0 To Convert.ToInt32(iCounter) - 1
                    Dim oLeg As New ETIInstrumentLeg()
                    Me.InstrumentLegs.Add(oLeg)
                    oLeg.LegSecurityID = Me.ETIReadInt64(oReader)
                    oLeg.LegPrice = Me.ETIReadPriceType(oReader)
                    oLeg.LegSymbol = Me.ETIReadInt32(oReader)
                    oLeg.LegRatioQty = Me.ETIReadUInt32(oReader)
                    oLeg.LegSide = Me.ETIReadUInt8(oReader)
                    oLeg.LegSecurityType = Me.ETIReadUInt8(oReader)
                    Me.ETIReadPad(oReader, 6)
                Next
            Case 131, 140
                Me.ReadNRResponseHeaderME(oReader)
                Me.LowLimitPrice = Me.ETIReadPriceType(oReader)
                Me.HighLimitPrice = Me.ETIReadPriceType(oReader)
                ' RelatedPx is read only in this Case, in third position, matching the 131/140
                ' write layout.
                Me.RelatedPx = Me.ETIReadPriceType(oReader)
                Me.SecurityID = Me.ETIReadInt64(oReader)
                Me.LastUpdateTime = Me.ETIReadUTCTimestamp(oReader)
                Me.SecurityResponseID = Me.ETIReadUTCTimestamp(oReader)
                Me.MarketSegmentID = Me.ETIReadInt32(oReader)
                Me.NumberOfSecurities = Me.ETIReadInt32(oReader)
                Me.SecuritySubType = Me.ETIReadInt32(oReader)
                Me.QuantityScalingFactor = Me.ETIReadUInt16(oReader)
                Me.MultilegModel = Me.ETIReadUInt8(oReader)
                Me.ImpliedMarketIndicator = Me.ETIReadUInt8(oReader)
                Me.ProductComplex = Me.ETIReadUInt8(oReader)
                Dim iCounter As Byte? = Me.ETIReadCounter8(oReader)
                Me.ETIReadPad(oReader, 6)
                For i As Integer = 0 To Convert.ToInt32(iCounter) - 1
                    Dim oLeg As New ETIInstrumentLeg()
                    Me.InstrumentLegs.Add(oLeg)
                    oLeg.LegSecurityID = Me.ETIReadInt64(oReader)
                    oLeg.LegPrice = Me.ETIReadPriceType(oReader)
                    oLeg.LegSymbol = Me.ETIReadInt32(oReader)
                    oLeg.LegRatioQty = Me.ETIReadUInt32(oReader)
                    oLeg.LegSide = Me.ETIReadUInt8(oReader)
                    oLeg.LegSecurityType = Me.ETIReadUInt8(oReader)
                    Me.ETIReadPad(oReader, 6)
                Next

        End Select
    End Sub

    ''' <summary>
    ''' Builds one element named after the message type, traces the header first, then adds one
    ''' attribute per field and one InstrumentLeg child per leg in list order. The output has the
    ''' same shape for every message version.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As New XmlDocument()
        Dim oNode As XmlNode = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oNode)
        Me.TraceNRResponseHeaderME(oNode)
        XMLUtil.SaveAttribute(oNode, "LowLimitPrice", Me.LowLimitPrice)
        XMLUtil.SaveAttribute(oNode, "HighLimitPrice", Me.HighLimitPrice)
        XMLUtil.SaveAttribute(oNode, "SecurityID", Me.SecurityID)
        XMLUtil.SaveAttribute(oNode, "LastUpdateTime", Me.LastUpdateTime)
        XMLUtil.SaveAttribute(oNode, "SecurityResponseID", Me.SecurityResponseID)
        XMLUtil.SaveAttribute(oNode, "MarketSegmentID", Me.MarketSegmentID)
        XMLUtil.SaveAttribute(oNode, "NumberOfSecurities", Me.NumberOfSecurities)
        XMLUtil.SaveAttribute(oNode, "SecuritySubType", Me.SecuritySubType)
        XMLUtil.SaveAttribute(oNode, "QuantityScalingFactor", Me.QuantityScalingFactor)
        XMLUtil.SaveAttribute(oNode, "MultilegModel", Me.MultilegModel)
        XMLUtil.SaveAttribute(oNode, "ImpliedMarketIndicator", Me.ImpliedMarketIndicator)
        XMLUtil.SaveAttribute(oNode, "ProductComplex", Me.ProductComplex)
        For Each oLeg As ETIInstrumentLeg In Me.InstrumentLegs
            Dim oLegNode As XmlNode = oDoc.CreateNode(XmlNodeType.Element, "InstrumentLeg", "")
            oNode.AppendChild(oLegNode)
            XMLUtil.SaveAttribute(oLegNode, "LegSecurityID", oLeg.LegSecurityID)
            XMLUtil.SaveAttribute(oLegNode, "LegPrice", oLeg.LegPrice)
            XMLUtil.SaveAttribute(oLegNode, "LegSymbol", oLeg.LegSymbol)
            XMLUtil.SaveAttribute(oLegNode, "LegRatioQty", oLeg.LegRatioQty)
            XMLUtil.SaveAttribute(oLegNode, "LegSide", oLeg.LegSide)
            XMLUtil.SaveAttribute(oLegNode, "LegSecurityType", oLeg.LegSecurityType)
        Next
        ' Returns the OuterXml of the root element rather than of the document, so no XML
        ' declaration is included.
        Return oNode.OuterXml
    End Function


    ''' <summary>
    ''' Returns True for every version of this message.
    ''' </summary>
    Public Overrides ReadOnly Property UsesMsgSeqNum As Boolean
        Get
            Return True
        End Get
    End Property

End Class
