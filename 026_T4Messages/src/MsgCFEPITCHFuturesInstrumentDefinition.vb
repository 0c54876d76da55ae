' Describes one futures instrument as a fixed run of fields, an optional variance block and an
' optional list of strategy legs, and converts it to a payload, back from one, and to an XML
' element. The fixed fields sit in order at the start. The two optional parts are located through
' VarianceBlockOffset and LegOffset, which both BuildMessageBytes and ParseMessageBytes turn into
' stream positions by subtracting 2 and seeking there. The variance block is handled only when bit
' 0 of FuturesFlags is set, and the legs only when LegCount is above zero. Because both parts are
' reached by absolute seeks, the offsets decide their placement, not the write order.
Imports System.IO

''' <remarks>If Futures Flags "Cross Product Summary Delivery" bit is active, then much of same information is in the MsgCFEPITCHEndOfDaySummary message. </remarks>
<CLSCompliant(False)>
<CFEPITCH.PITCHMessageType(187, T4.Messages.MessageType.CFEPITCHFuturesInstrumentDefinition)>
Public Class MsgCFEPITCHFuturesInstrumentDefinition
    Inherits MsgCFEPITCH

    Public TimeOffset As UInt32
    Public Symbol As String
    Public UnitTimestamp As UInt32
    Public ReportSymbol As String
    ''' <summary>
    ''' Only bit 0 (value 1) is tested here: flags 1 or 3 select the variance block, and 0 or 2 do
    ''' not. Other bits are carried through unchanged.
    ''' </summary>
    Public FuturesFlags As Byte
    Public ExpirationDate As UInt32
    Public ContractSize As UInt16
    Public ListingState As String
    Public PriceIncrement As Int64
    Public LegCount As Byte
    ''' <summary>
    ''' A Byte offset below 2 gives a negative seek position, which MemoryStream.Seek rejects with
    ''' an IOException, so each offset must be 2 or more whenever its part is used.
    ''' </summary>
    Public LegOffset As Byte
    Public VarianceBlockOffset As Byte
    Public RealizeVariance As Int64
    Public NumExpectedPrices As UInt16
    Public NumElapsedReturns As UInt16
    Public PreviousSettlement As Int64
    Public DiscountFactor As Int64
    Public InitialStrike As Int64
    Public PreviousARMVM As Int64
    Public FedFundsRate As Int64
    ''' <summary>
    ''' BuildMessageBytes reads Legs(0) through Legs(LegCount - 1), so the list needs at least
    ''' LegCount entries, and any extra entries are not written. ParseMessageBytes replaces the list
    ''' on each call.
    ''' </summary>
    Public Legs As List(Of StrategyLeg)

    ''' <summary>
    ''' One leg, written as the ratio and then the symbol at width 6.
    ''' </summary>
    Public Class StrategyLeg
        Public LegRatio As Int32
        Public LegSymbol As String
        Public Sub New(piRatio As Int32, psSymbol As String)
            LegRatio = piRatio
            LegSymbol = psSymbol
        End Sub
    End Class

#Region " Constructors "

    Public Sub New()
        MyBase.New(T4.Messages.MessageType.CFEPITCHFuturesInstrumentDefinition, T4.Messages.MessageCategory.Misc)
    End Sub


    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)

        MyBase.New(T4.Messages.MessageType.CFEPITCHFuturesInstrumentDefinition, T4.Messages.MessageCategory.Misc, piMessageVersion, pbData)

    End Sub

#End Region

    ''' <summary>
    ''' Sets the strings to empty and Legs to an empty list, the state BuildMessageBytes and
    ''' BuildMessageXML expect when no legs are added.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        Symbol = ""
        ReportSymbol = ""
        ListingState = ""
        Legs = New List(Of StrategyLeg)
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim loMsgStream As New MemoryStream
        Dim loStreamWriter As New BinaryWriter(loMsgStream)

        WritePITCHUInt32(TimeOffset, loStreamWriter)
        WritePITCHString(Symbol, 6, loStreamWriter)
        WritePITCHUInt32(UnitTimestamp, loStreamWriter)
        WritePITCHString(ReportSymbol, 6, loStreamWriter)
        WritePITCHByte(FuturesFlags, loStreamWriter)
        WritePITCHUInt32(ExpirationDate, loStreamWriter)
        WritePITCHUInt16(ContractSize, loStreamWriter)
        WritePITCHString(ListingState, 1, loStreamWriter)
        WritePITCHInt64(PriceIncrement, loStreamWriter)
        WritePITCHByte(LegCount, loStreamWriter)
        WritePITCHByte(LegOffset, loStreamWriter)
        WritePITCHByte(VarianceBlockOffset, loStreamWriter)

        'Write out the variance info, if caller wants it.
        If (FuturesFlags And 1) = 1 Then
            ' Offsets map to stream position offset - 2, as in ParseMessageBytes. On a
            ' MemoryStream, seeking beyond the 39 fixed bytes and then writing leaves a
            ' zero-filled gap up to that position. An offset below 41 writes over fixed fields
            ' already written. Legs are written separately whenever LegCount is above zero.
            loStreamWriter.BaseStream.Seek(VarianceBlockOffset - 2, SeekOrigin.Begin)
            ' The variance block is RealizeVariance, then two UInt16 counts, then five Int64
            ' values: 8 + 2 + 2 + 5×8 = 52 bytes. With VarianceBlockOffset 41, it spans positions
            ' 39 to 90.
            WritePITCHInt64(RealizeVariance, loStreamWriter)
            WritePITCHUInt16(NumExpectedPrices, loStreamWriter)
            WritePITCHUInt16(NumElapsedReturns, loStreamWriter)
            WritePITCHInt64(PreviousSettlement, loStreamWriter)
            WritePITCHInt64(DiscountFactor, loStreamWriter)
            WritePITCHInt64(InitialStrike, loStreamWriter)
            WritePITCHInt64(PreviousARMVM, loStreamWriter)
            WritePITCHInt64(FedFundsRate, loStreamWriter)

        End If

        ' Legs are written after the variance block, so where the two ranges overlap the leg bytes
        ' replace variance bytes. With VarianceBlockOffset 41, a LegOffset of 93 puts the first
        ' leg at position 91, just past the block.
        If LegCount > 0 Then
            loStreamWriter.BaseStream.Seek(LegOffset - 2, SeekOrigin.Begin)

            For i = 0 To LegCount - 1
                WritePITCHInt32(Legs(i).LegRatio, loStreamWriter)
                WritePITCHString(Legs(i).LegSymbol, 6, loStreamWriter)
            Next
        End If

        ' The returned array ends at the furthest byte any part reached, which may be the end of
        ' the variance block even though the legs are written last.
        Return loMsgStream.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)

        Using loStreamReader As New BinaryReader(New MemoryStream(pbData))
            TimeOffset = ReadPITCHUInt32(loStreamReader)
            Symbol = ReadPITCHString(loStreamReader, 6)
            UnitTimestamp = ReadPITCHUInt32(loStreamReader)
            ReportSymbol = ReadPITCHString(loStreamReader, 6)
            FuturesFlags = ReadPITCHByte(loStreamReader)
            ExpirationDate = ReadPITCHUInt32(loStreamReader)
            ContractSize = ReadPITCHUInt16(loStreamReader)
            ListingState = ReadPITCHString(loStreamReader, 1)
            PriceIncrement = ReadPITCHInt64(loStreamReader)
            LegCount = ReadPITCHByte(loStreamReader)
            LegOffset = ReadPITCHByte(loStreamReader)
            ' The offsets are used as stored and are not checked against the payload length, so an
            ' offset past the end starts the later reads beyond the data.
            VarianceBlockOffset = ReadPITCHByte(loStreamReader)

            If (FuturesFlags And 1) = 1 Then 'Cross Product Summary Delivery" bit is active
                ' Reading is one byte short because Length value contain 1 byte at start
                ' That byte is not included in our specs
                loStreamReader.BaseStream.Seek(VarianceBlockOffset - 2, SeekOrigin.Begin)
                ' This order must match the write order in BuildMessageBytes. When the bit is
                ' clear, these fields are not touched and keep their earlier values.
                RealizeVariance = ReadPITCHInt64(loStreamReader)
                NumExpectedPrices = ReadPITCHUInt16(loStreamReader)
                NumElapsedReturns = ReadPITCHUInt16(loStreamReader)
                PreviousSettlement = ReadPITCHInt64(loStreamReader)
                DiscountFactor = ReadPITCHInt64(loStreamReader)
                InitialStrike = ReadPITCHInt64(loStreamReader)
                PreviousARMVM = ReadPITCHInt64(loStreamReader)
                FedFundsRate = ReadPITCHInt64(loStreamReader)
            End If
            ' A fresh list on each parse, so legs never pile up across calls and Legs is not
            ' Nothing when LegCount is 0.
            Legs = New List(Of StrategyLeg)

            If LegCount > 0 Then
                ' This seek is absolute and does not depend on where the variance read stopped, so
                ' the legs may lie before or after the variance block in the payload.
                loStreamReader.BaseStream.Seek(LegOffset - 2, SeekOrigin.Begin)
                For i = 0 To LegCount - 1
                    Dim ratio As Int32 = ReadPITCHInt32(loStreamReader)
                    Dim legSymbol As String = ReadPITCHString(loStreamReader, 6)
                    Legs.Add(New StrategyLeg(ratio, legSymbol))
                Next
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
        XMLUtil.SaveAttribute(oMessageNode, "UnitTimestamp", UnitTimestamp)
        XMLUtil.SaveAttribute(oMessageNode, "ReportSymbol", ReportSymbol)
        XMLUtil.SaveAttribute(oMessageNode, "FuturesFlags", FuturesFlags)
        XMLUtil.SaveAttribute(oMessageNode, "ExpirationDate", ExpirationDate)
        XMLUtil.SaveAttribute(oMessageNode, "ContractSize", ContractSize)
        XMLUtil.SaveAttribute(oMessageNode, "ListingState", ListingState)
        XMLUtil.SaveAttribute(oMessageNode, "PriceIncrement", PriceIncrement)
        ' LegOffset and VarianceBlockOffset are not emitted. The variance fields below are emitted
        ' even when bit 0 of FuturesFlags is clear.
        XMLUtil.SaveAttribute(oMessageNode, "LegCount", LegCount)
        XMLUtil.SaveAttribute(oMessageNode, "RealizeVariance", RealizeVariance)
        XMLUtil.SaveAttribute(oMessageNode, "NumExpectedPrices", NumExpectedPrices)
        XMLUtil.SaveAttribute(oMessageNode, "NumElapsedReturns", NumElapsedReturns)
        XMLUtil.SaveAttribute(oMessageNode, "PreviousSettlement", PreviousSettlement)
        XMLUtil.SaveAttribute(oMessageNode, "DiscountFactor", DiscountFactor)
        XMLUtil.SaveAttribute(oMessageNode, "InitialStrike", InitialStrike)
        XMLUtil.SaveAttribute(oMessageNode, "PreviousARMVM", PreviousARMVM)
        XMLUtil.SaveAttribute(oMessageNode, "FedFundsRate", FedFundsRate)

        ' Each leg becomes a child Leg element, placed after the attributes, in list order.
        For Each leg In Legs
            Dim legNode As Xml.XmlNode
            legNode = oXml.CreateNode(Xml.XmlNodeType.Element, "Leg", "")
            oMessageNode.AppendChild(legNode)

            XMLUtil.SaveAttribute(legNode, "LegRatio", leg.LegRatio)
            XMLUtil.SaveAttribute(legNode, "LegSymbol", leg.LegSymbol)
        Next

        Return oMessageNode.OuterXml

    End Function
End Class
