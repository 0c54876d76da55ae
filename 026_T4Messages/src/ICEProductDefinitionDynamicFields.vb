' Holds the optional fields of a product definition and converts them between a tagged binary form
' and XML. WriteToStream writes a field count and then one record for each field that is set: a
' 16-bit tag, a 16-bit length and the value, in ascending tag order. ParseStream reads that form
' back by branching on each tag, so the two methods must agree on every tag number and value
' width. A field is absent when its Nullable has no value or its string is Nothing, and all three
' methods skip absent fields. The block-detail list is the only field whose value carries its own
' entry count and per-entry lengths, and AddMessageXML writes the other set fields as attributes
' of one child element.
Imports System.IO

Public Class ICEProductDefinitionDynamicFields

#Region "Properties"
    ''' <summary>
    ''' Number of tagged records that follow in the stream. WriteToStream writes this value as it
    ''' stands and does not count the records it emits. A caller building an instance must set it to
    ''' the number of fields that are present, because ParseStream reads exactly this many records
    ''' and treats whatever follows as the rest of the message.
    ''' </summary>
    Public NumFields As Int16
    ''' <summary>
    ''' Every optional field starts as Nothing, which means "not present". The writer emits a record
    ''' and the XML method adds an attribute only for fields that hold a value, so an absent field
    ''' leaves no bytes and no attribute.
    ''' </summary>
    Public AltPriceDenominator As Byte? = Nothing
    Public CouponRate As Int64? = Nothing
    Public CouponRateDenominator As Byte? = Nothing
    Public DatedDate As Int64? = Nothing
    Public InterestAccrualDate As Int64? = Nothing
    Public IssueDate As Int64? = Nothing
    Public RepurchaseRate As Int64? = Nothing
    Public RepurchaseDate As Int64? = Nothing
    Public Factor As Int64? = Nothing
    Public InterpolationFactor As Int64? = Nothing
    Public InterpolationFactorDenominator As Byte? = Nothing
    Public InstrRegistry As String = Nothing
    Public CreditRating As String = Nothing
    Public AccruedPremiumAmt As Int64? = Nothing
    Public EventPaymentAmt As Int64? = Nothing
    Public AlignmentInterestRate As Int64? = Nothing
    Public SettlementType As String = Nothing
    Public IsBlockOnly As String = Nothing
    Public FlexAllowed As String = Nothing
    Public HedgeMarketID As Int32? = Nothing
    ''' <summary>
    ''' Only set by ParseStream, which copies it from tag 21 together with NumOfMarketsNew. Neither
    ''' WriteToStream nor AddMessageXML reads it, so on output tag 21 comes from NumOfMarketsNew
    ''' alone.
    ''' </summary>
    Public NumOfMarkets As Int32? = Nothing
    Public NumOfMarketsNew As Int32? = Nothing
    Public ContractSymbolExtra As String = Nothing
    Public UnitOfMeasure As String = Nothing
    Public GTAllowed As String = Nothing
    Public CrossOrderSupported As String = Nothing
    Public AONAllowed As String = Nothing
    Public MiFIDRegulatedMarket As String = Nothing
    Public TestMarketIndicator As String = Nothing
    ''' <summary>
    ''' Repeating group sent under tag 29. An empty list that is not Nothing is still written, as a
    ''' body that holds only a zero count byte. ParseStream adds entries to any list already here
    ''' instead of replacing it.
    ''' </summary>
    Public BlockDetails As List(Of BlockDetail) = Nothing
    Public RefSpreadProductID As Int32? = Nothing
    Public ISIN As String = Nothing
    Public MarketTransparencyType As Byte? = Nothing
    Public ScreenLastTradeDate As DateTime? = Nothing
    Public IsDividendAdjusted As String = Nothing
    Public HubName As String = Nothing
    Public StripType As String = Nothing
    Public LotSize As Int32? = Nothing
    Public OldNumOfCycles As Int16? = Nothing
    Public StripBeginDate As DateTime? = Nothing
    Public StrinpEndDate As DateTime? = Nothing
    Public OptionsExpirationDate As DateTime? = Nothing
    Public OverrideBlockMin As String = Nothing
    Public ContractSize As Int32? = Nothing
    Public ScreenTickValue As Int64? = Nothing
    Public BlockTickValue As Int64? = Nothing
    Public TickValueDenominator As Byte? = Nothing
    Public ContractSizeDenominator As Byte? = Nothing
    Public ProductID As Int32? = Nothing
    Public NumOfCycles As Int32? = Nothing
    Public Currency As String = Nothing
    ''' <summary>
    ''' Held as text but sent as a 64-bit integer. WriteToStream converts MinPrice and MaxPrice with
    ''' CLng, and ParseStream turns the number back into text with CStr, so a value read from a
    ''' stream is always integer text.
    ''' </summary>
    Public MinPrice As String = Nothing
    Public MaxPrice As String = Nothing

#End Region

    ''' <summary>
    ''' One entry of the tag 29 group. The writer sends BlockType with width 1, TradeType with width
    ''' 2 and MinQty as a long, and the reader reads them back in that same order. The defaults of
    ''' empty text and zero apply to any entry that a caller creates without setting them.
    ''' </summary>
    Public Class BlockDetail
        Public BlockType As String = ""
        Public TradeType As String = ""
        Public MinQty As Long = 0
    End Class

#Region "Stream Reading/Writing"
    ''' <summary>
    ''' Serialises the present fields in ascending tag order, from 1 to 53 with no tag 43. Each
    ''' record is the tag, then the declared length, then the value written by the matching
    ''' MsgICEImpactMessageBase encoder. For numeric types the declared length is a constant that
    ''' matches the type: 1 for Byte, 4 for Int32, 8 for Int64, 2 for Int16 and 6 for dates.
    ''' </summary>
    Public Sub WriteToStream(ByVal poWriter As BinaryWriter)
        ' The count goes first and is not checked against the records written below. If it
        ' disagrees with the number of present fields, a reader will stop early or run on into the
        ' bytes that follow.
        MsgICEImpactMessageBase.EncodeShortValue(NumFields, poWriter)
        ' Same pattern for every field: only a value that is present produces a record. For
        ' example, AltPriceDenominator = 4 writes tag 1, length 1, and then the single byte 4.
        If (AltPriceDenominator.HasValue) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(1), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CShort(1), poWriter)
            MsgICEImpactMessageBase.EncodeByteValue(AltPriceDenominator.Value, poWriter)
        End If
        If (CouponRate.HasValue) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(2), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CShort(8), poWriter)
            MsgICEImpactMessageBase.EncodeLongValue(CouponRate.Value, poWriter)
        End If
        If (CouponRateDenominator.HasValue) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(3), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CShort(1), poWriter)
            MsgICEImpactMessageBase.EncodeByteValue(CouponRateDenominator.Value, poWriter)
        End If
        If (DatedDate.HasValue) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(4), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CShort(8), poWriter)
            MsgICEImpactMessageBase.EncodeLongValue(DatedDate.Value, poWriter)
        End If
        If (InterestAccrualDate.HasValue) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(5), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CShort(8), poWriter)
            MsgICEImpactMessageBase.EncodeLongValue(InterestAccrualDate.Value, poWriter)
        End If
        If (IssueDate.HasValue) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(6), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CShort(8), poWriter)
            MsgICEImpactMessageBase.EncodeLongValue(IssueDate.Value, poWriter)
        End If
        If (RepurchaseRate.HasValue) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(7), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CShort(8), poWriter)
            MsgICEImpactMessageBase.EncodeLongValue(RepurchaseRate.Value, poWriter)
        End If
        If (RepurchaseDate.HasValue) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(8), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CShort(8), poWriter)
            MsgICEImpactMessageBase.EncodeLongValue(RepurchaseDate.Value, poWriter)
        End If
        If (Factor.HasValue) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(9), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CShort(8), poWriter)
            MsgICEImpactMessageBase.EncodeLongValue(Factor.Value, poWriter)
        End If
        If (InterpolationFactor.HasValue) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(10), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CShort(8), poWriter)
            MsgICEImpactMessageBase.EncodeLongValue(InterpolationFactor.Value, poWriter)
        End If
        If (InterpolationFactorDenominator.HasValue) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(11), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CShort(1), poWriter)
            MsgICEImpactMessageBase.EncodeByteValue(InterpolationFactorDenominator.Value, poWriter)
        End If
        ' Fixed-width text fields are InstrRegistry (tag 12, width 2), CreditRating (tag 13, width
        ' 8) and the one-character flags under tags 17 to 19. The declared length and the width
        ' passed to EncodeStringValue are the same constant, whatever the actual length of the
        ' string.
        If (Not InstrRegistry Is Nothing) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(12), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CShort(2), poWriter)
            MsgICEImpactMessageBase.EncodeStringValue(InstrRegistry, 2, poWriter)
        End If
        If (Not CreditRating Is Nothing) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(13), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CShort(8), poWriter)
            MsgICEImpactMessageBase.EncodeStringValue(CreditRating, 8, poWriter)
        End If
        If (AccruedPremiumAmt.HasValue) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(14), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CShort(8), poWriter)
            MsgICEImpactMessageBase.EncodeLongValue(AccruedPremiumAmt.Value, poWriter)
        End If
        If (EventPaymentAmt.HasValue) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(15), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CShort(8), poWriter)
            MsgICEImpactMessageBase.EncodeLongValue(EventPaymentAmt.Value, poWriter)
        End If
        If (AlignmentInterestRate.HasValue) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(16), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CShort(8), poWriter)
            MsgICEImpactMessageBase.EncodeLongValue(AlignmentInterestRate.Value, poWriter)
        End If
        If (Not SettlementType Is Nothing) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(17), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CShort(1), poWriter)
            MsgICEImpactMessageBase.EncodeStringValue(SettlementType, 1, poWriter)
        End If
        If (Not IsBlockOnly Is Nothing) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(18), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CShort(1), poWriter)
            MsgICEImpactMessageBase.EncodeStringValue(IsBlockOnly, 1, poWriter)
        End If
        If (Not FlexAllowed Is Nothing) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(19), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CShort(1), poWriter)
            MsgICEImpactMessageBase.EncodeStringValue(FlexAllowed, 1, poWriter)
        End If
        If (HedgeMarketID.HasValue) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(20), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CShort(4), poWriter)
            MsgICEImpactMessageBase.EncodeIntegerValue(HedgeMarketID.Value, poWriter)
        End If
        If (NumOfMarketsNew.HasValue) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(21), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CShort(4), poWriter)
            MsgICEImpactMessageBase.EncodeIntegerValue(NumOfMarketsNew.Value, poWriter)
        End If
        ' Variable-width text fields declare the string's character count as the length and pass
        ' that same count as the width. The CType to Int16 raises OverflowException for a string
        ' longer than 32767 characters.
        If (Not ContractSymbolExtra Is Nothing) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(22), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CType(ContractSymbolExtra.Length(), Int16), poWriter)
            MsgICEImpactMessageBase.EncodeStringValue(ContractSymbolExtra, ContractSymbolExtra.Length, poWriter)
        End If
        If (Not UnitOfMeasure Is Nothing) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(23), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CType(UnitOfMeasure.Length(), Int16), poWriter)
            MsgICEImpactMessageBase.EncodeStringValue(UnitOfMeasure, UnitOfMeasure.Length, poWriter)
        End If
        If (Not GTAllowed Is Nothing) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(24), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CType(GTAllowed.Length(), Int16), poWriter)
            MsgICEImpactMessageBase.EncodeStringValue(GTAllowed, GTAllowed.Length, poWriter)
        End If
        If (Not CrossOrderSupported Is Nothing) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(25), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CType(CrossOrderSupported.Length(), Int16), poWriter)
            MsgICEImpactMessageBase.EncodeStringValue(CrossOrderSupported, CrossOrderSupported.Length, poWriter)
        End If
        If (Not AONAllowed Is Nothing) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(26), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CType(AONAllowed.Length(), Int16), poWriter)
            MsgICEImpactMessageBase.EncodeStringValue(AONAllowed, AONAllowed.Length, poWriter)
        End If
        If (Not MiFIDRegulatedMarket Is Nothing) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(27), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CType(MiFIDRegulatedMarket.Length(), Int16), poWriter)
            MsgICEImpactMessageBase.EncodeStringValue(MiFIDRegulatedMarket, MiFIDRegulatedMarket.Length, poWriter)
        End If
        If (Not TestMarketIndicator Is Nothing) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(28), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CType(TestMarketIndicator.Length(), Int16), poWriter)
            MsgICEImpactMessageBase.EncodeStringValue(TestMarketIndicator, TestMarketIndicator.Length, poWriter)
        End If
        ' Tag 29 has a nested layout: the body starts with one count byte, and each entry is
        ' written as one length byte followed by the entry's bytes.
        If (BlockDetails IsNot Nothing) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(29), poWriter)
            ' The field body is built in its own MemoryStream so that its byte length is known
            ' before the declared length is written ahead of it.
            Dim blockFields As New MemoryStream
            Dim blockWriter As New BinaryWriter(blockFields)
            ' The entry count must fit in a byte. CType raises OverflowException once the list
            ' holds more than 255 entries.
            MsgICEImpactMessageBase.EncodeByteValue(CType(BlockDetails.Count, Byte), blockWriter)
            For Each lCurr In BlockDetails
                ' Each entry is encoded in its own stream so that its byte length can be written
                ' in front of it.
                Dim childFields As New MemoryStream
                Dim childWriter As New BinaryWriter(childFields)
                MsgICEImpactMessageBase.EncodeStringValue(lCurr.BlockType, 1, childWriter)
                MsgICEImpactMessageBase.EncodeStringValue(lCurr.TradeType, 2, childWriter)
                MsgICEImpactMessageBase.EncodeLongValue(lCurr.MinQty, childWriter)
                Dim abFields As Byte() = childFields.ToArray()
                ' The length byte includes itself, which is why 1 is added. If the encoders write
                ' 1, 2 and 8 bytes, an entry is 11 bytes long and its length byte is 12.
                ' ParseStream measures from the position of this byte, so the two methods depend
                ' on this convention.
                MsgICEImpactMessageBase.EncodeByteValue(CType(abFields.Length + 1, Byte), blockWriter)
                blockWriter.Write(abFields)
            Next
            ' Flush is called before ToArray so that any data the BinaryWriter still holds is in
            ' the MemoryStream when its contents are copied out.
            blockWriter.Flush()
            Dim abBlock As Byte() = blockFields.ToArray()
            ' Tag 29 is the only fixed-type tag whose declared length is the measured size of the
            ' body and not a constant. For example, one entry of 11 bytes gives 1 + 1 + 11 = 13.
            MsgICEImpactMessageBase.EncodeShortValue(CType(abBlock.Length, Int16), poWriter)
            poWriter.Write(abBlock)
        End If
        If (RefSpreadProductID.HasValue) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(30), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CShort(4), poWriter)
            MsgICEImpactMessageBase.EncodeIntegerValue(RefSpreadProductID.Value, poWriter)
        End If
        If (Not ISIN Is Nothing) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(31), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CType(ISIN.Length(), Int16), poWriter)
            MsgICEImpactMessageBase.EncodeStringValue(ISIN, ISIN.Length, poWriter)
        End If
        If (MarketTransparencyType.HasValue) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(32), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CShort(1), poWriter)
            MsgICEImpactMessageBase.EncodeByteValue(MarketTransparencyType.Value, poWriter)
        End If
        If (ScreenLastTradeDate.HasValue) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(33), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CShort(6), poWriter)
            ' Dates pass the Nullable itself to EncodeDateValue, and the record declares a length
            ' of 6 bytes.
            MsgICEImpactMessageBase.EncodeDateValue(ScreenLastTradeDate, poWriter)
        End If
        If (Not IsDividendAdjusted Is Nothing) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(34), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CType(IsDividendAdjusted.Length(), Int16), poWriter)
            MsgICEImpactMessageBase.EncodeStringValue(IsDividendAdjusted, IsDividendAdjusted.Length, poWriter)
        End If
        If (Not HubName Is Nothing) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(35), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CType(HubName.Length(), Int16), poWriter)
            MsgICEImpactMessageBase.EncodeStringValue(HubName, HubName.Length, poWriter)
        End If
        If (Not StripType Is Nothing) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(36), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CType(StripType.Length(), Int16), poWriter)
            MsgICEImpactMessageBase.EncodeStringValue(StripType, StripType.Length, poWriter)
        End If
        If (LotSize.HasValue) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(37), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CShort(4), poWriter)
            MsgICEImpactMessageBase.EncodeIntegerValue(LotSize.Value, poWriter)
        End If
        If (OldNumOfCycles.HasValue) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(38), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CShort(2), poWriter)
            ' OldNumOfCycles is the only field written as a 16-bit value, so its record declares a
            ' length of 2.
            MsgICEImpactMessageBase.EncodeShortValue(OldNumOfCycles.Value, poWriter)
        End If
        If (StripBeginDate.HasValue) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(39), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CShort(6), poWriter)
            MsgICEImpactMessageBase.EncodeDateValue(StripBeginDate, poWriter)
        End If
        If (StrinpEndDate.HasValue) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(40), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CShort(6), poWriter)
            MsgICEImpactMessageBase.EncodeDateValue(StrinpEndDate, poWriter)
        End If
        If (OptionsExpirationDate.HasValue) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(41), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CShort(6), poWriter)
            MsgICEImpactMessageBase.EncodeDateValue(OptionsExpirationDate, poWriter)
        End If
        If (Not OverrideBlockMin Is Nothing) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(42), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CType(OverrideBlockMin.Length(), Int16), poWriter)
            MsgICEImpactMessageBase.EncodeStringValue(OverrideBlockMin, OverrideBlockMin.Length, poWriter)
        End If
        ' The tag numbers go from 42 to 44. A tag 43 in incoming data is not known to ParseStream
        ' and is skipped by its declared length.
        If (ContractSize.HasValue) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(44), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CShort(4), poWriter)
            MsgICEImpactMessageBase.EncodeIntegerValue(ContractSize.Value, poWriter)
        End If
        If (ScreenTickValue.HasValue) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(45), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CShort(8), poWriter)
            MsgICEImpactMessageBase.EncodeLongValue(ScreenTickValue.Value, poWriter)
        End If
        If (BlockTickValue.HasValue) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(46), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CShort(8), poWriter)
            MsgICEImpactMessageBase.EncodeLongValue(BlockTickValue.Value, poWriter)
        End If
        If (TickValueDenominator.HasValue) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(47), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CShort(1), poWriter)
            MsgICEImpactMessageBase.EncodeByteValue(TickValueDenominator.Value, poWriter)
        End If
        If (ContractSizeDenominator.HasValue) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(48), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CShort(1), poWriter)
            MsgICEImpactMessageBase.EncodeByteValue(ContractSizeDenominator.Value, poWriter)
        End If
        If (ProductID.HasValue) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(49), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CShort(4), poWriter)
            MsgICEImpactMessageBase.EncodeIntegerValue(ProductID.Value, poWriter)
        End If
        If (NumOfCycles.HasValue) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(50), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CShort(4), poWriter)
            MsgICEImpactMessageBase.EncodeIntegerValue(NumOfCycles.Value, poWriter)
        End If
        If (Not Currency Is Nothing) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(51), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CType(Currency.Length(), Int16), poWriter)
            MsgICEImpactMessageBase.EncodeStringValue(Currency, Currency.Length, poWriter)
        End If
        If (Not MinPrice Is Nothing) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(52), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CShort(8), poWriter)
            ' CLng converts the text to a number. Text that is not numeric raises
            ' InvalidCastException, and a fraction is rounded to the nearest even number, so
            ' "12.5" is sent as 12 and "13.5" as 14.
            MsgICEImpactMessageBase.EncodeLongValue(CLng(MinPrice), poWriter)
        End If
        If (Not MaxPrice Is Nothing) Then
            MsgICEImpactMessageBase.EncodeShortValue(CShort(53), poWriter)
            MsgICEImpactMessageBase.EncodeShortValue(CShort(8), poWriter)
            MsgICEImpactMessageBase.EncodeLongValue(CLng(MaxPrice), poWriter)
        End If
    End Sub

    ''' <summary>
    ''' Fills the fields from NumFields tagged records. The order of the records in the stream does
    ''' not matter, because each one is routed by its tag. Fields are not cleared first, so any
    ''' field not present in the stream keeps the value it had before. A repeated tag overwrites the
    ''' earlier value, except tag 29, which appends entries.
    ''' </summary>
    Public Sub ParseStream(ByVal poRdr As BinaryReader)
        ' A count of zero makes the loop run from 0 to -1, so no records are read and every field
        ' is left as it was.
        NumFields = MsgICEImpactMessageBase.TryReadICEShortValue(poRdr, 0S)
        For ixFld As Integer = 0 To (NumFields - 1)
            ' Each record starts with the tag and the declared length, both 16-bit values, and
            ' these are always read before the value.
            Dim lnTagNum As Int16 = MsgICEImpactMessageBase.ReadICEShortValue(poRdr)
            Dim lnLength As Int16 = MsgICEImpactMessageBase.ReadICEShortValue(poRdr)

            ' Known tags of a fixed type are read at their type's width, and the declared length
            ' is ignored. The length is used only for strings and for unknown tags. If a sender
            ' declares a different length for a known numeric tag, the reader loses its place in
            ' the stream.
            Select Case lnTagNum
                Case 1
                    ' The byte, long, integer, short and date readers each return a value that is
                    ' stored into a Nullable field, which marks the field as present.
                    AltPriceDenominator = MsgICEImpactMessageBase.ReadICEByteValue(poRdr)
                Case 2
                    CouponRate = MsgICEImpactMessageBase.ReadICELongValue(poRdr)
                Case 3
                    CouponRateDenominator = MsgICEImpactMessageBase.ReadICEByteValue(poRdr)
                Case 4
                    DatedDate = MsgICEImpactMessageBase.ReadICELongValue(poRdr)
                Case 5
                    InterestAccrualDate = MsgICEImpactMessageBase.ReadICELongValue(poRdr)
                Case 6
                    IssueDate = MsgICEImpactMessageBase.ReadICELongValue(poRdr)
                Case 7
                    RepurchaseRate = MsgICEImpactMessageBase.ReadICELongValue(poRdr)
                Case 8
                    RepurchaseDate = MsgICEImpactMessageBase.ReadICELongValue(poRdr)
                Case 9
                    Factor = MsgICEImpactMessageBase.ReadICELongValue(poRdr)
                Case 10
                    InterpolationFactor = MsgICEImpactMessageBase.ReadICELongValue(poRdr)
                Case 11
                    InterpolationFactorDenominator = MsgICEImpactMessageBase.ReadICEByteValue(poRdr)
                Case 12
                    ' For strings, the declared length of the record sets how many characters are
                    ' read. For example, tag 13 with length 8 reads an 8-character credit rating.
                    InstrRegistry = MsgICEImpactMessageBase.ReadICEStringValue(poRdr, lnLength)
                Case 13
                    CreditRating = MsgICEImpactMessageBase.ReadICEStringValue(poRdr, lnLength)
                Case 14
                    AccruedPremiumAmt = MsgICEImpactMessageBase.ReadICELongValue(poRdr)
                Case 15
                    EventPaymentAmt = MsgICEImpactMessageBase.ReadICELongValue(poRdr)
                Case 16
                    AlignmentInterestRate = MsgICEImpactMessageBase.ReadICELongValue(poRdr)
                Case 17
                    SettlementType = MsgICEImpactMessageBase.ReadICEStringValue(poRdr, lnLength)
                Case 18
                    IsBlockOnly = MsgICEImpactMessageBase.ReadICEStringValue(poRdr, lnLength)
                Case 19
                    FlexAllowed = MsgICEImpactMessageBase.ReadICEStringValue(poRdr, lnLength)
                Case 20
                    HedgeMarketID = MsgICEImpactMessageBase.ReadICEIntegerValue(poRdr)
                Case 21
                    NumOfMarketsNew = MsgICEImpactMessageBase.ReadICEIntegerValue(poRdr)
                    ' Tag 21 fills both NumOfMarketsNew and NumOfMarkets with the same value.
                    NumOfMarkets = NumOfMarketsNew
                Case 22
                    ContractSymbolExtra = MsgICEImpactMessageBase.ReadICEStringValue(poRdr, lnLength)
                Case 23
                    UnitOfMeasure = MsgICEImpactMessageBase.ReadICEStringValue(poRdr, lnLength)
                Case 24
                    GTAllowed = MsgICEImpactMessageBase.ReadICEStringValue(poRdr, lnLength)
                Case 25
                    CrossOrderSupported = MsgICEImpactMessageBase.ReadICEStringValue(poRdr, lnLength)
                Case 26
                    AONAllowed = MsgICEImpactMessageBase.ReadICEStringValue(poRdr, lnLength)
                Case 27
                    MiFIDRegulatedMarket = MsgICEImpactMessageBase.ReadICEStringValue(poRdr, lnLength)
                Case 28
                    TestMarketIndicator = MsgICEImpactMessageBase.ReadICEStringValue(poRdr, lnLength)
                Case 29
                    ' The list is created only when it is missing. A stream with two tag 29
                    ' records, or a second parse into the same instance, adds to the entries
                    ' already held.
                    If (BlockDetails Is Nothing) Then
                        BlockDetails = New List(Of BlockDetail)
                    End If
                    ' The count is the first byte of the tag 29 body. The outer declared length is
                    ' not used, because each entry carries its own length byte.
                    Dim FieldCt As Int32 = MsgICEImpactMessageBase.ReadICEByteValue(poRdr)
                    For ix = 1 To FieldCt
                        ' The position is saved before the entry's length byte is read, because
                        ' the length includes that byte.
                        Dim lnSectionStart As Long = poRdr.BaseStream.Position
                        ' For example, an entry that starts at position 100 with a length byte of
                        ' 12 ends at 112, just past 1 + 1 + 2 + 8 bytes.
                        Dim lnChildLen As Int32 = MsgICEImpactMessageBase.ReadICEByteValue(poRdr)
                        Dim child As New BlockDetail
                        BlockDetails.Add(child)
                        child.BlockType = MsgICEImpactMessageBase.ReadICEStringValue(poRdr, 1)
                        child.TradeType = MsgICEImpactMessageBase.ReadICEStringValue(poRdr, 2)
                        child.MinQty = MsgICEImpactMessageBase.ReadICELongValue(poRdr)
                        ' Seeking to the end that the entry declares skips any bytes the entry
                        ' holds beyond the three known members, so the next entry is read from its
                        ' own start. This needs a BaseStream that supports seeking.
                        poRdr.BaseStream.Seek(lnSectionStart + lnChildLen, SeekOrigin.Begin)
                    Next
                Case 30
                    RefSpreadProductID = MsgICEImpactMessageBase.ReadICEIntegerValue(poRdr)
                Case 31
                    ISIN = MsgICEImpactMessageBase.ReadICEStringValue(poRdr, lnLength)
                Case 32
                    MarketTransparencyType = MsgICEImpactMessageBase.ReadICEByteValue(poRdr)
                Case 33
                    ScreenLastTradeDate = MsgICEImpactMessageBase.ReadICEDateValue(poRdr)
                Case 34
                    IsDividendAdjusted = MsgICEImpactMessageBase.ReadICEStringValue(poRdr, lnLength)
                Case 35
                    HubName = MsgICEImpactMessageBase.ReadICEStringValue(poRdr, lnLength)
                Case 36
                    StripType = MsgICEImpactMessageBase.ReadICEStringValue(poRdr, lnLength)
                Case 37
                    LotSize = MsgICEImpactMessageBase.ReadICEIntegerValue(poRdr)
                Case 38
                    OldNumOfCycles = MsgICEImpactMessageBase.ReadICEShortValue(poRdr)
                Case 39
                    StripBeginDate = MsgICEImpactMessageBase.ReadICEDateValue(poRdr)
                Case 40
                    StrinpEndDate = MsgICEImpactMessageBase.ReadICEDateValue(poRdr)
                Case 41
                    OptionsExpirationDate = MsgICEImpactMessageBase.ReadICEDateValue(poRdr)
                Case 42
                    OverrideBlockMin = MsgICEImpactMessageBase.ReadICEStringValue(poRdr, lnLength)
                Case 44
                    ContractSize = MsgICEImpactMessageBase.ReadICEIntegerValue(poRdr)
                Case 45
                    ScreenTickValue = MsgICEImpactMessageBase.ReadICELongValue(poRdr)
                Case 46
                    BlockTickValue = MsgICEImpactMessageBase.ReadICELongValue(poRdr)
                Case 47
                    TickValueDenominator = MsgICEImpactMessageBase.ReadICEByteValue(poRdr)
                Case 48
                    ContractSizeDenominator = MsgICEImpactMessageBase.ReadICEByteValue(poRdr)
                Case 49
                    ProductID = MsgICEImpactMessageBase.ReadICEIntegerValue(poRdr)
                Case 50
                    NumOfCycles = MsgICEImpactMessageBase.ReadICEIntegerValue(poRdr)
                Case 51
                    Currency = MsgICEImpactMessageBase.ReadICEStringValue(poRdr, lnLength)
                Case 52
                    ' The 64-bit value is stored as its decimal text. For example, 1250 becomes
                    ' "1250", which WriteToStream can turn back into the same number.
                    MinPrice = CStr(MsgICEImpactMessageBase.ReadICELongValue(poRdr))
                Case 53
                    MaxPrice = CStr(MsgICEImpactMessageBase.ReadICELongValue(poRdr))
                ' Unknown tags, including 43, are skipped by moving forward by their declared
                ' length from the current position. This keeps the reader in step with any later
                ' records.
                Case Else
                    poRdr.BaseStream.Seek(lnLength, SeekOrigin.Current)
            End Select

        Next
    End Sub

    ''' <summary>
    ''' Adds one element named ProductDefinitionDynamicFields under poRoot and gives it one
    ''' attribute for each present field, in tag order. BlockDetails and NumOfMarkets get no
    ''' attribute. The element is created through poRoot.OwnerDocument, which is Nothing when poRoot
    ''' is the XmlDocument itself, so poRoot must be a node inside a document.
    ''' </summary>
    Public Sub AddMessageXML(ByVal poRoot As System.Xml.XmlNode)
        ' The empty namespace puts the element in no namespace.
        Dim lNode As System.Xml.XmlNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "ProductDefinitionDynamicFields", "")
        ' The element is attached under poRoot before any attribute is set, so an exception in
        ' SaveAttribute still leaves the element in the tree.
        poRoot.AppendChild(lNode)
        If (AltPriceDenominator.HasValue) Then
            ' The Nullable is passed as it is, so how the value is shown as text depends on
            ' XMLUtil.SaveAttribute. This applies to every numeric and date field below.
            XMLUtil.SaveAttribute(lNode, "AltPriceDenominator", AltPriceDenominator)
        End If
        If (CouponRate.HasValue) Then
            XMLUtil.SaveAttribute(lNode, "CouponRate", CouponRate)
        End If
        If (CouponRateDenominator.HasValue) Then
            XMLUtil.SaveAttribute(lNode, "CouponRateDenominator", CouponRateDenominator)
        End If
        If (DatedDate.HasValue) Then
            XMLUtil.SaveAttribute(lNode, "DatedDate", DatedDate)
        End If
        If (InterestAccrualDate.HasValue) Then
            XMLUtil.SaveAttribute(lNode, "InterestAccrualDate", InterestAccrualDate)
        End If
        If (IssueDate.HasValue) Then
            XMLUtil.SaveAttribute(lNode, "IssueDate", IssueDate)
        End If
        If (RepurchaseRate.HasValue) Then
            XMLUtil.SaveAttribute(lNode, "RepurchaseRate", RepurchaseRate)
        End If
        If (RepurchaseDate.HasValue) Then
            XMLUtil.SaveAttribute(lNode, "RepurchaseDate", RepurchaseDate)
        End If
        If (Factor.HasValue) Then
            XMLUtil.SaveAttribute(lNode, "Factor", Factor)
        End If
        If (InterpolationFactor.HasValue) Then
            XMLUtil.SaveAttribute(lNode, "InterpolationFactor", InterpolationFactor)
        End If
        If (InterpolationFactorDenominator.HasValue) Then
            XMLUtil.SaveAttribute(lNode, "InterpolationFactorDenominator", InterpolationFactorDenominator)
        End If
        If (Not InstrRegistry Is Nothing) Then
            XMLUtil.SaveAttribute(lNode, "InstrRegistry", InstrRegistry)
        End If
        If (Not CreditRating Is Nothing) Then
            XMLUtil.SaveAttribute(lNode, "CreditRating", CreditRating)
        End If
        If (AccruedPremiumAmt.HasValue) Then
            XMLUtil.SaveAttribute(lNode, "AccruedPremiumAmt", AccruedPremiumAmt)
        End If
        If (EventPaymentAmt.HasValue) Then
            XMLUtil.SaveAttribute(lNode, "EventPaymentAmt", EventPaymentAmt)
        End If
        If (AlignmentInterestRate.HasValue) Then
            XMLUtil.SaveAttribute(lNode, "AlignmentInterestRate", AlignmentInterestRate)
        End If
        If (Not SettlementType Is Nothing) Then
            XMLUtil.SaveAttribute(lNode, "SettlementType", SettlementType)
        End If
        If (Not IsBlockOnly Is Nothing) Then
            XMLUtil.SaveAttribute(lNode, "IsBlockOnly", IsBlockOnly)
        End If
        If (Not FlexAllowed Is Nothing) Then
            XMLUtil.SaveAttribute(lNode, "FlexAllowed", FlexAllowed)
        End If
        If (HedgeMarketID.HasValue) Then
            XMLUtil.SaveAttribute(lNode, "HedgeMarketID", HedgeMarketID)
        End If
        If (NumOfMarketsNew.HasValue) Then
            XMLUtil.SaveAttribute(lNode, "NumOfMarketsNew", NumOfMarketsNew)
        End If
        If (Not ContractSymbolExtra Is Nothing) Then
            XMLUtil.SaveAttribute(lNode, "ContractSymbolExtra", ContractSymbolExtra)
        End If
        If (Not UnitOfMeasure Is Nothing) Then
            XMLUtil.SaveAttribute(lNode, "UnitOfMeasure", UnitOfMeasure)
        End If
        If (Not GTAllowed Is Nothing) Then
            XMLUtil.SaveAttribute(lNode, "GTAllowed", GTAllowed)
        End If
        If (Not CrossOrderSupported Is Nothing) Then
            XMLUtil.SaveAttribute(lNode, "CrossOrderSupported", CrossOrderSupported)
        End If
        If (Not AONAllowed Is Nothing) Then
            XMLUtil.SaveAttribute(lNode, "AONAllowed", AONAllowed)
        End If
        If (Not MiFIDRegulatedMarket Is Nothing) Then
            XMLUtil.SaveAttribute(lNode, "MiFIDRegulatedMarket", MiFIDRegulatedMarket)
        End If
        If (Not TestMarketIndicator Is Nothing) Then
            XMLUtil.SaveAttribute(lNode, "TestMarketIndicator", TestMarketIndicator)
        End If
        If (RefSpreadProductID.HasValue) Then
            XMLUtil.SaveAttribute(lNode, "RefSpreadProductID", RefSpreadProductID)
        End If
        If (Not ISIN Is Nothing) Then
            XMLUtil.SaveAttribute(lNode, "ISIN", ISIN)
        End If
        If (MarketTransparencyType.HasValue) Then
            XMLUtil.SaveAttribute(lNode, "MarketTransparencyType", MarketTransparencyType)
        End If
        If (ScreenLastTradeDate.HasValue) Then
            ' Date fields are passed in the same way as the numeric fields, so their text form
            ' also comes from SaveAttribute.
            XMLUtil.SaveAttribute(lNode, "ScreenLastTradeDate", ScreenLastTradeDate)
        End If
        If (Not IsDividendAdjusted Is Nothing) Then
            XMLUtil.SaveAttribute(lNode, "IsDividendAdjusted", IsDividendAdjusted)
        End If
        If (Not HubName Is Nothing) Then
            XMLUtil.SaveAttribute(lNode, "HubName", HubName)
        End If
        If (Not StripType Is Nothing) Then
            XMLUtil.SaveAttribute(lNode, "StripType", StripType)
        End If
        If (LotSize.HasValue) Then
            XMLUtil.SaveAttribute(lNode, "LotSize", LotSize)
        End If
        If (OldNumOfCycles.HasValue) Then
            XMLUtil.SaveAttribute(lNode, "OldNumOfCycles", OldNumOfCycles)
        End If
        If (StripBeginDate.HasValue) Then
            XMLUtil.SaveAttribute(lNode, "StripBeginDate", StripBeginDate)
        End If
        If (StrinpEndDate.HasValue) Then
            ' The attribute name is spelled exactly like the field, StrinpEndDate.
            XMLUtil.SaveAttribute(lNode, "StrinpEndDate", StrinpEndDate)
        End If
        If (OptionsExpirationDate.HasValue) Then
            XMLUtil.SaveAttribute(lNode, "OptionsExpirationDate", OptionsExpirationDate)
        End If
        If (Not OverrideBlockMin Is Nothing) Then
            XMLUtil.SaveAttribute(lNode, "OverrideBlockMin", OverrideBlockMin)
        End If
        If (ContractSize.HasValue) Then
            XMLUtil.SaveAttribute(lNode, "ContractSize", ContractSize)
        End If
        If (ScreenTickValue.HasValue) Then
            XMLUtil.SaveAttribute(lNode, "ScreenTickValue", ScreenTickValue)
        End If
        If (BlockTickValue.HasValue) Then
            XMLUtil.SaveAttribute(lNode, "BlockTickValue", BlockTickValue)
        End If
        If (TickValueDenominator.HasValue) Then
            XMLUtil.SaveAttribute(lNode, "TickValueDenominator", TickValueDenominator)
        End If
        If (ContractSizeDenominator.HasValue) Then
            XMLUtil.SaveAttribute(lNode, "ContractSizeDenominator", ContractSizeDenominator)
        End If
        If (ProductID.HasValue) Then
            XMLUtil.SaveAttribute(lNode, "ProductID", ProductID)
        End If
        If (NumOfCycles.HasValue) Then
            XMLUtil.SaveAttribute(lNode, "NumOfCycles", NumOfCycles)
        End If
        If (Not Currency Is Nothing) Then
            XMLUtil.SaveAttribute(lNode, "Currency", Currency)
        End If
        If (Not MinPrice Is Nothing) Then
            ' MinPrice and MaxPrice are saved as their stored text. After ParseStream that text is
            ' the integer written by CStr.
            XMLUtil.SaveAttribute(lNode, "MinPrice", MinPrice)
        End If
        If (Not MaxPrice Is Nothing) Then
            XMLUtil.SaveAttribute(lNode, "MaxPrice", MaxPrice)
        End If
    End Sub
#End Region

End Class
