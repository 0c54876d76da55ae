' Holds the fields of a multi-leg order replace request and converts them to a version-specific
' binary layout, back from one, and into an XML trace. BuildMessageBytes and ParseMessageBytes
' both switch on MessageVersion and walk the same field sequence for each version. The writer
' fills a MemoryStream and the reader consumes one built over the received bytes, so the two Case
' lists must stay in step field by field, width by width and pad by pad. InitMessageData sets
' every field to Nothing, except SelfMatchPreventionInstruction, which gets 100, and gives LegOrds
' a new empty list. LegOrds, the only list, goes on the wire as a count followed by fixed-size
' entries, while BuildMessageXML ignores the version and emits every field.
Option Strict On
Option Explicit On

Imports System.IO

''' <summary>
''' Class MsgEurexETIReplaceOrderMultiLeg.
''' </summary>
<System.CLSCompliant(False)>
Public Class MsgEurexETIReplaceOrderMultiLeg
    Inherits MsgEurexETIBase
    ''' <summary>
    ''' Written and read by every version as the first value after the request header. It is
    ''' nullable, so a caller may leave it empty, and how an empty value goes on the wire is left to
    ''' ETIWriteUInt64.
    ''' </summary>
    Public OrderID As System.Nullable(Of UInt64)
    ''' <summary>
    ''' Every version writes this second after the header. Its position never moves across versions,
    ''' unlike OrderQty or ComplianceID.
    ''' </summary>
    Public ClOrdID As System.Nullable(Of UInt64)
    ''' <summary>
    ''' Every version writes this third after the header, between ClOrdID and SecurityID.
    ''' </summary>
    Public OrigClOrdID As System.Nullable(Of UInt64)
    ''' <summary>
    ''' The only signed 64-bit identifier in the message. It is written with ETIWriteInt64, not
    ''' ETIWriteUInt64, in every version.
    ''' </summary>
    Public SecurityID As System.Nullable(Of Int64)
    ''' <summary>
    ''' Kept as a Double here. Any conversion to the wire representation happens inside
    ''' ETIWritePriceType and ETIReadPriceType, so this field always holds the unscaled value.
    ''' </summary>
    Public Price As System.Nullable(Of Double)
    ''' <summary>
    ''' Signed 32-bit. In versions 1 to 61 it follows the Price block, and from version 70 on it
    ''' comes after ExecutingTrader, because OrderQty moved ahead of it.
    ''' </summary>
    Public MarketSegmentID As System.Nullable(Of Int32)
    ''' <summary>
    ''' Converted by ETIWriteQty and ETIReadQty. It sits after MarketSegmentID up to version 61 and
    ''' directly after Price from version 70 on, so the two Case groups place it differently.
    ''' </summary>
    Public OrderQty As System.Nullable(Of Double)
    ''' <summary>
    ''' Passed through the LocalMktDate helpers rather than the plain UInt32 ones, in every version.
    ''' </summary>
    Public ExpireDate As System.Nullable(Of UInt32)
    ''' <summary>
    ''' Only versions 30 and later carry this, directly before TargetPartyIDSessionID. Versions 1, 2
    ''' and 25 neither write nor read it, so after parsing those versions it keeps whatever value it
    ''' already had.
    ''' </summary>
    Public MatchInstCrossID As System.Nullable(Of UInt32)
    ''' <summary>
    ''' Present in every version; it is the last fixed-width number before the party strings.
    ''' </summary>
    Public TargetPartyIDSessionID As System.Nullable(Of UInt32)
    ''' <summary>
    ''' Carried only by version 2, where it follows TargetPartyIDSessionID. Every other version
    ''' skips it entirely, yet BuildMessageXML still emits it.
    ''' </summary>
    Public RegulatoryID As System.Nullable(Of UInt32)
    ''' <summary>
    ''' Carried only by versions 25, 30, 40 and 50, where it sits between Price and MarketSegmentID.
    ''' From version 60 on, three party identifiers take this position.
    ''' </summary>
    Public ComplianceID As System.Nullable(Of UInt64)
    ' The Private FirmID used for Risk protections or Short Codes
    Public PartyIDTakeUpTradingFirm As String
    ' The Market Maker Protection ID
    Public PartyIDOrderOriginationFirm As String
    ' This is the Give-Up ID
    Public PartyIDBeneficiary As String
    ''' <summary>
    ''' The first of the one-byte fields. It is always directly followed by
    ''' SelfMatchPreventionInstruction in versions 121 and later, and by ProductComplex before that.
    ''' </summary>
    Public ApplSeqIndicator As System.Nullable(Of Byte)
    ''' <summary>
    ''' The only Byte field that is not nullable. InitMessageData therefore gives it 100 instead of
    ''' Nothing, and the parse Cases unwrap the reader's result. Only versions 121, 130, 131 and 140
    ''' put it on the wire.
    ''' </summary>
    Public SelfMatchPreventionInstruction As Byte
    ''' <summary>
    ''' Written in every version. In version 140 it follows CrossMatchInstruction, and otherwise it
    ''' follows ApplSeqIndicator or SelfMatchPreventionInstruction.
    ''' </summary>
    Public ProductComplex As System.Nullable(Of Byte)
    ''' <summary>
    ''' One byte in every version. Its place inside the one-byte run is fixed after ProductComplex.
    ''' </summary>
    Public Side As System.Nullable(Of Byte)
    ''' <summary>
    ''' One byte in every version, directly after Side.
    ''' </summary>
    Public OrdType As System.Nullable(Of Byte)
    ''' <summary>
    ''' One byte in every version. From version 60 on it is followed by ValueCheckTypeValue and
    ''' OrderAttributeLiquidityProvision before ExecInst.
    ''' </summary>
    Public PriceValidityCheckType As System.Nullable(Of Byte)
    ''' <summary>
    ''' One byte in every version. In versions 1 through 50 it follows PriceValidityCheckType
    ''' directly.
    ''' </summary>
    Public ExecInst As System.Nullable(Of Byte)
    ''' <summary>
    ''' One byte in every version, always between ExecInst and TradingCapacity.
    ''' </summary>
    Public TimeInForce As System.Nullable(Of Byte)
    ''' <summary>
    ''' The last one-byte field in versions 1 and 2. From version 25 on, OwnershipIndicator and
    ''' later fields follow it.
    ''' </summary>
    Public TradingCapacity As System.Nullable(Of Byte)
    ' Used if a CASH Order is following after the Multileg Order
    Public PartyIDLocationID As String
    ''' <summary>
    ''' Written with width 1 from version 2 on, right after PartyIDLocationID. Version 1 does not
    ''' carry it.
    ''' </summary>
    Public CustOrderHandlingInst As String
    ''' <summary>
    ''' Width 20, and only in version 2. The later versions put ComplianceText of the same width in
    ''' its place.
    ''' </summary>
    Public RegulatoryText As String
    ''' <summary>
    ''' Width 20 from version 25 on. It occupies the slot RegulatoryText has in version 2, directly
    ''' after CustOrderHandlingInst.
    ''' </summary>
    Public ComplianceText As String
    ''' <summary>
    ''' The three free texts are each written with width 12, always in the order 1, 2, 3, in every
    ''' version.
    ''' </summary>
    Public FreeText1 As String
    ''' <summary>
    ''' Width 12 in every version, between FreeText1 and FreeText3.
    ''' </summary>
    Public FreeText2 As String
    ''' <summary>
    ''' Width 12 in every version. In versions 1 through 50 it is the last field before the leg
    ''' count.
    ''' </summary>
    Public FreeText3 As String
    ''' <summary>
    ''' The repeating group. Its Count goes out as a single byte ahead of the entries, so more than
    ''' 255 entries cannot be sent. BuildMessageBytes and BuildMessageXML iterate it without a
    ''' Nothing check, so it must hold a list whenever either runs.
    ''' </summary>
    Public LegOrds As List(Of ETILegOrd)
    ''' <summary>
    ''' One byte from version 25 on, directly after TradingCapacity.
    ''' </summary>
    Public OwnershipIndicator As System.Nullable(Of Byte)
    ''' <summary>
    ''' One byte from the 80 group on (80, 81, 90, 91, 100, 101, 110 and later), placed between
    ''' OwnershipIndicator and PartyIDInvestmentDecisionMakerQualifier.
    ''' </summary>
    Public OrderOrigination As System.Nullable(Of Byte)
    ''' <summary>
    ''' Width 20 in versions 25 and 30 and width 32 from version 40 on. A reader using the wrong
    ''' width for the version misplaces every field after it.
    ''' </summary>
    Public PartyIDPositionAccount As String
    ''' <summary>
    ''' One of three UInt64 party identifiers that from version 60 on replace ComplianceID in the
    ''' block after Price. In versions 70 and later, OrderQty precedes them.
    ''' </summary>
    Public PartyIDClientID As System.Nullable(Of UInt64)
    ''' <summary>
    ''' Second of the three UInt64 party identifiers added in version 60. It is always between
    ''' PartyIDClientID and ExecutingTrader.
    ''' </summary>
    Public PartyIDInvestmentDecisionMaker As System.Nullable(Of UInt64)
    ''' <summary>
    ''' Third of the UInt64 identifiers added in version 60. It is directly followed by
    ''' MarketSegmentID in every version that carries it.
    ''' </summary>
    Public ExecutingTrader As System.Nullable(Of UInt64)
    ''' <summary>
    ''' One byte from version 60 on, inserted directly after PriceValidityCheckType.
    ''' </summary>
    Public ValueCheckTypeValue As System.Nullable(Of Byte)
    ''' <summary>
    ''' One byte from version 60 on, directly after ValueCheckTypeValue and before ExecInst.
    ''' </summary>
    Public OrderAttributeLiquidityProvision As System.Nullable(Of Byte)
    ''' <summary>
    ''' One byte from version 60 on. It follows OwnershipIndicator until version 71 and
    ''' OrderOrigination from the 80 group on.
    ''' </summary>
    Public PartyIDInvestmentDecisionMakerQualifier As System.Nullable(Of Byte)
    ''' <summary>
    ''' One byte from version 60 on. It is always the last one-byte field before PartyIDLocationID.
    ''' </summary>
    Public ExecutingTraderQualifier As System.Nullable(Of Byte)
    ''' <summary>
    ''' Width 20, written after FreeText3 from version 60 on. Version 131 leaves it out, so there
    ''' PartyEndClientIdentification follows FreeText3 directly.
    ''' </summary>
    Public FIXClOrdID As String
    ' AlphaNumericField including leading zeros
    Public PartyEndClientIdentification As String
    ''' <summary>
    ''' Only version 140 carries this byte, between SelfMatchPreventionInstruction and
    ''' ProductComplex. Unlike SelfMatchPreventionInstruction, it stays nullable when parsed.
    ''' </summary>
    Public CrossMatchInstruction As System.Nullable(Of Byte)

    ''' <summary>
    ''' Initialisiert eine neue Instanz des Objekts für das Senden von ETI Eurex Messages.
    ''' </summary>
    Public Sub New()
        ' Used to build an outgoing message. It only passes the message type and category to the
        ' base, so the version used by BuildMessageBytes must be available through MessageVersion
        ' by the time the bytes are built.
        MyBase.New(Messages.MessageType.EurexETIReplaceOrderMultiLeg, MessageCategory.Order)
    End Sub

    ''' <summary>
    ''' Initialisiert eine neue Instanz des Objekts für das Empfangen von ETI Eurex Messages.
    ''' </summary>
    ''' <param name="piMessageVersion">The version number of this message.</param>
    ''' <param name="pbData">Die Eingabedaten aus denen die Nachricht gebildet wird.</param>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        ' Used for a received message. The version and raw bytes go to the base constructor, and
        ' ParseMessageBytes later selects its layout from MessageVersion, not from anything inside
        ' pbData.
        MyBase.New(Messages.MessageType.EurexETIReplaceOrderMultiLeg, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Initialisiert die Mitgliedsvariablen der Nachricht.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        ' The base class resets its own fields first, then every field declared here is cleared,
        ' so a reused instance carries nothing over from a previous message.
        MyBase.InitMessageData()

        ' Setting a Nullable to Nothing leaves it without a value. Each ETIWrite helper decides
        ' how such an empty value is encoded, so a field left unset is still written in every
        ' version that carries it.
        OrderID = Nothing
        ClOrdID = Nothing
        OrigClOrdID = Nothing
        SecurityID = Nothing
        Price = Nothing
        MarketSegmentID = Nothing
        OrderQty = Nothing
        ExpireDate = Nothing
        MatchInstCrossID = Nothing
        TargetPartyIDSessionID = Nothing
        RegulatoryID = Nothing
        ComplianceID = Nothing
        PartyIDTakeUpTradingFirm = Nothing
        PartyIDOrderOriginationFirm = Nothing
        PartyIDBeneficiary = Nothing
        ApplSeqIndicator = Nothing
        ' A Byte cannot hold Nothing, so this field gets 100 instead. Versions 121, 130, 131 and
        ' 140 write 100 whenever the caller leaves it alone, and BuildMessageXML always shows a
        ' value for it.
        SelfMatchPreventionInstruction = 100
        ProductComplex = Nothing
        Side = Nothing
        OrdType = Nothing
        PriceValidityCheckType = Nothing
        ExecInst = Nothing
        TimeInForce = Nothing
        TradingCapacity = Nothing
        PartyIDLocationID = Nothing
        CustOrderHandlingInst = Nothing
        RegulatoryText = Nothing
        ComplianceText = Nothing
        FreeText1 = Nothing
        FreeText2 = Nothing
        FreeText3 = Nothing
        ' Mandatory field because it's a variable list
        LegOrds = New List(Of ETILegOrd)
        ' All fields from here on exist only in later versions. Clearing them regardless of
        ' version keeps values set for one layout from showing up in the XML of another.
        OwnershipIndicator = Nothing
        OrderOrigination = Nothing
        PartyIDPositionAccount = Nothing
        PartyIDClientID = Nothing
        PartyIDInvestmentDecisionMaker = Nothing
        ExecutingTrader = Nothing
        ValueCheckTypeValue = Nothing
        OrderAttributeLiquidityProvision = Nothing
        PartyIDInvestmentDecisionMakerQualifier = Nothing
        ExecutingTraderQualifier = Nothing
        FIXClOrdID = Nothing
        PartyEndClientIdentification = Nothing
        CrossMatchInstruction = Nothing
    End Sub

    ''' <summary>
    ''' Baut die Nachricht zusammen, die gesendet wird.
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function BuildMessageBytes() As Byte()
        ' The stream grows as fields are written. Its full content from position 0 becomes the
        ' method's result.
        Dim loMemoryStream As New MemoryStream
        ' UTF8 is the encoding this BinaryWriter uses for any Char or String written through it
        ' directly. All field encoding otherwise happens inside the ETIWrite helpers.
        Dim loWriter As New BinaryWriter(loMemoryStream, Text.Encoding.UTF8)
        ' A version that no Case lists matches nothing. The method then returns an empty array,
        ' without even the request header.
        Dim liVersion As Int16 = Me.MessageVersion

        ' Each Case writes the complete body for one version or group of versions in wire order. A
        ' field missing from a Case is neither written nor reserved, so adding a field means
        ' inserting it at its place, recomputing the pad after the count, and changing the
        ' matching Case in ParseMessageBytes the same way.
        Select Case liVersion
            ' Version 1 is the shortest layout. There is no CustOrderHandlingInst, no compliance
            ' or regulatory text and no MatchInstCrossID, and PartyIDOrderOriginationFirm is only
            ' 3 characters wide.
            Case 1
                ' The request header always comes first. Every Case starts with it, so the body
                ' offsets below are relative to its end.
                Me.WriteRequestHeader(loWriter)
                Me.ETIWriteUInt64(loWriter, Me.OrderID)
                Me.ETIWriteUInt64(loWriter, Me.ClOrdID)
                Me.ETIWriteUInt64(loWriter, Me.OrigClOrdID)
                Me.ETIWriteInt64(loWriter, Me.SecurityID)
                Me.ETIWritePriceType(loWriter, Me.Price)
                Me.ETIWriteInt32(loWriter, Me.MarketSegmentID)
                Me.ETIWriteQty(loWriter, Me.OrderQty)
                Me.ETIWriteLocalMktDate(loWriter, Me.ExpireDate)
                Me.ETIWriteUInt32(loWriter, Me.TargetPartyIDSessionID)
                ' Width 5 in every version. The width is part of the layout, so the reader must
                ' pass the same value.
                Me.ETIWriteString(loWriter, Me.PartyIDTakeUpTradingFirm, 5)
                ' Width 3 only in version 1 and 7 in every later version. Reading a version 1
                ' message with width 7 would shift every following field by four bytes.
                Me.ETIWriteString(loWriter, Me.PartyIDOrderOriginationFirm, 3)
                Me.ETIWriteString(loWriter, Me.PartyIDBeneficiary, 9)
                Me.ETIWriteUInt8(loWriter, Me.ApplSeqIndicator)
                Me.ETIWriteUInt8(loWriter, Me.ProductComplex)
                Me.ETIWriteUInt8(loWriter, Me.Side)
                Me.ETIWriteUInt8(loWriter, Me.OrdType)
                Me.ETIWriteUInt8(loWriter, Me.PriceValidityCheckType)
                Me.ETIWriteUInt8(loWriter, Me.ExecInst)
                Me.ETIWriteUInt8(loWriter, Me.TimeInForce)
                Me.ETIWriteUInt8(loWriter, Me.TradingCapacity)
                ' Two characters in every version. It is always the first string after the run of
                ' one-byte fields.
                Me.ETIWriteString(loWriter, Me.PartyIDLocationID, 2)
                Me.ETIWriteString(loWriter, Me.FreeText1, 12)
                Me.ETIWriteString(loWriter, Me.FreeText2, 12)
                Me.ETIWriteString(loWriter, Me.FreeText3, 12)
                ' CByte throws an OverflowException for more than 255 legs unless the project
                ' turns off integer overflow checks, so nothing of the leg list is written then.
                ' An empty list writes a count of 0 and no entries.
                Me.ETIWriteCounter8(loWriter, CByte(Me.LegOrds.Count))
                ' Padding to next 8-byte boundary
                Me.ETIWritePad(loWriter, 6)
                ' Each Case declares its own loop variable. In Visual Basic a Dim inside a Case
                ' block is scoped to that block, so the repeated name does not clash.
                Dim loETILegOrd As ETILegOrd

                ' Entries go out in list order. Each one is the 2-character LegAccount, the single
                ' LegPositionEffect character and 5 pad bytes, 8 bytes in all with those widths,
                ' so three legs add 24 bytes after the count block.
                For Each loETILegOrd In LegOrds
                    Me.ETIWriteString(loWriter, loETILegOrd.LegAccount, 2)
                    Me.ETIWriteChar(loWriter, loETILegOrd.LegPositionEffect)
                    ' Padding to next 8-byte boundary
                    Me.ETIWritePad(loWriter, 5)
                Next
            ' Compared with version 1, this adds RegulatoryID after TargetPartyIDSessionID and
            ' widens PartyIDOrderOriginationFirm to 7. It also adds CustOrderHandlingInst and the
            ' 20-character RegulatoryText after PartyIDLocationID, and the pad after the count
            ' drops to 3.
            Case 2
                Me.WriteRequestHeader(loWriter)
                Me.ETIWriteUInt64(loWriter, Me.OrderID)
                Me.ETIWriteUInt64(loWriter, Me.ClOrdID)
                Me.ETIWriteUInt64(loWriter, Me.OrigClOrdID)
                Me.ETIWriteInt64(loWriter, Me.SecurityID)
                Me.ETIWritePriceType(loWriter, Me.Price)
                Me.ETIWriteInt32(loWriter, Me.MarketSegmentID)
                Me.ETIWriteQty(loWriter, Me.OrderQty)
                Me.ETIWriteLocalMktDate(loWriter, Me.ExpireDate)
                Me.ETIWriteUInt32(loWriter, Me.TargetPartyIDSessionID)
                ' RegulatoryID appears only in this Case; every other version goes straight from
                ' TargetPartyIDSessionID to the party strings.
                Me.ETIWriteUInt32(loWriter, Me.RegulatoryID)
                Me.ETIWriteString(loWriter, Me.PartyIDTakeUpTradingFirm, 5)
                ' From here on this firm string is always 7 characters.
                Me.ETIWriteString(loWriter, Me.PartyIDOrderOriginationFirm, 7)
                Me.ETIWriteString(loWriter, Me.PartyIDBeneficiary, 9)
                Me.ETIWriteUInt8(loWriter, Me.ApplSeqIndicator)
                Me.ETIWriteUInt8(loWriter, Me.ProductComplex)
                Me.ETIWriteUInt8(loWriter, Me.Side)
                Me.ETIWriteUInt8(loWriter, Me.OrdType)
                Me.ETIWriteUInt8(loWriter, Me.PriceValidityCheckType)
                Me.ETIWriteUInt8(loWriter, Me.ExecInst)
                Me.ETIWriteUInt8(loWriter, Me.TimeInForce)
                Me.ETIWriteUInt8(loWriter, Me.TradingCapacity)
                Me.ETIWriteString(loWriter, Me.PartyIDLocationID, 2)
                ' First version to carry this one-character field. Every later version keeps it
                ' directly after PartyIDLocationID.
                Me.ETIWriteString(loWriter, Me.CustOrderHandlingInst, 1)
                ' Only version 2 writes RegulatoryText. From version 25 on, ComplianceText takes
                ' this slot with the same width of 20.
                Me.ETIWriteString(loWriter, Me.RegulatoryText, 20)
                Me.ETIWriteString(loWriter, Me.FreeText1, 12)
                Me.ETIWriteString(loWriter, Me.FreeText2, 12)
                Me.ETIWriteString(loWriter, Me.FreeText3, 12)
                ' Same count handling as in version 1. Only the padding that follows differs,
                ' because the fields before it changed.
                Me.ETIWriteCounter8(loWriter, CByte(Me.LegOrds.Count))
                ' Padding to next 8-byte boundary
                Me.ETIWritePad(loWriter, 3)
                Dim loETILegOrd As ETILegOrd

                For Each loETILegOrd In LegOrds
                    Me.ETIWriteString(loWriter, loETILegOrd.LegAccount, 2)
                    Me.ETIWriteChar(loWriter, loETILegOrd.LegPositionEffect)
                    ' Padding to next 8-byte boundary
                    Me.ETIWritePad(loWriter, 5)
                Next
            ' Compared with version 2, RegulatoryID and RegulatoryText are gone. ComplianceID
            ' follows Price, OwnershipIndicator follows TradingCapacity, and ComplianceText and a
            ' 20-character PartyIDPositionAccount follow CustOrderHandlingInst, with a pad of 2
            ' after the count.
            Case 25
                Me.WriteRequestHeader(loWriter)
                Me.ETIWriteUInt64(loWriter, Me.OrderID)
                Me.ETIWriteUInt64(loWriter, Me.ClOrdID)
                Me.ETIWriteUInt64(loWriter, Me.OrigClOrdID)
                Me.ETIWriteInt64(loWriter, Me.SecurityID)
                Me.ETIWritePriceType(loWriter, Me.Price)
                ' ComplianceID sits between Price and MarketSegmentID in versions 25 through 50
                ' only.
                Me.ETIWriteUInt64(loWriter, Me.ComplianceID)
                Me.ETIWriteInt32(loWriter, Me.MarketSegmentID)
                Me.ETIWriteQty(loWriter, Me.OrderQty)
                Me.ETIWriteLocalMktDate(loWriter, Me.ExpireDate)
                Me.ETIWriteUInt32(loWriter, Me.TargetPartyIDSessionID)
                Me.ETIWriteString(loWriter, Me.PartyIDTakeUpTradingFirm, 5)
                Me.ETIWriteString(loWriter, Me.PartyIDOrderOriginationFirm, 7)
                Me.ETIWriteString(loWriter, Me.PartyIDBeneficiary, 9)
                Me.ETIWriteUInt8(loWriter, Me.ApplSeqIndicator)
                Me.ETIWriteUInt8(loWriter, Me.ProductComplex)
                Me.ETIWriteUInt8(loWriter, Me.Side)
                Me.ETIWriteUInt8(loWriter, Me.OrdType)
                Me.ETIWriteUInt8(loWriter, Me.PriceValidityCheckType)
                Me.ETIWriteUInt8(loWriter, Me.ExecInst)
                Me.ETIWriteUInt8(loWriter, Me.TimeInForce)
                Me.ETIWriteUInt8(loWriter, Me.TradingCapacity)
                ' First version with OwnershipIndicator, written right after TradingCapacity.
                Me.ETIWriteUInt8(loWriter, Me.OwnershipIndicator)
                Me.ETIWriteString(loWriter, Me.PartyIDLocationID, 2)
                Me.ETIWriteString(loWriter, Me.CustOrderHandlingInst, 1)
                ' Replaces version 2's RegulatoryText in the same position and with the same width
                ' of 20.
                Me.ETIWriteString(loWriter, Me.ComplianceText, 20)
                ' Width 20 here and in version 30, and 32 from version 40 on.
                Me.ETIWriteString(loWriter, Me.PartyIDPositionAccount, 20)
                Me.ETIWriteString(loWriter, Me.FreeText1, 12)
                Me.ETIWriteString(loWriter, Me.FreeText2, 12)
                Me.ETIWriteString(loWriter, Me.FreeText3, 12)
                Me.ETIWriteCounter8(loWriter, CByte(Me.LegOrds.Count))
                ' Padding to next 8-byte boundary
                Me.ETIWritePad(loWriter, 2)
                Dim loETILegOrd As ETILegOrd

                For Each loETILegOrd In LegOrds
                    Me.ETIWriteString(loWriter, loETILegOrd.LegAccount, 2)
                    Me.ETIWriteChar(loWriter, loETILegOrd.LegPositionEffect)
                    ' Padding to next 8-byte boundary
                    Me.ETIWritePad(loWriter, 5)
                Next
            ' Same as version 25 plus MatchInstCrossID before TargetPartyIDSessionID. The
            ' four-byte UInt32 plus the pad rising from 2 to 6 make the block before the legs 8
            ' bytes longer than in version 25.
            Case 30
                Me.WriteRequestHeader(loWriter)
                Me.ETIWriteUInt64(loWriter, Me.OrderID)
                Me.ETIWriteUInt64(loWriter, Me.ClOrdID)
                Me.ETIWriteUInt64(loWriter, Me.OrigClOrdID)
                Me.ETIWriteInt64(loWriter, Me.SecurityID)
                Me.ETIWritePriceType(loWriter, Me.Price)
                Me.ETIWriteUInt64(loWriter, Me.ComplianceID)
                Me.ETIWriteInt32(loWriter, Me.MarketSegmentID)
                Me.ETIWriteQty(loWriter, Me.OrderQty)
                Me.ETIWriteLocalMktDate(loWriter, Me.ExpireDate)
                ' First version to carry MatchInstCrossID. Every later version keeps it directly
                ' before TargetPartyIDSessionID.
                Me.ETIWriteUInt32(loWriter, Me.MatchInstCrossID)
                Me.ETIWriteUInt32(loWriter, Me.TargetPartyIDSessionID)
                Me.ETIWriteString(loWriter, Me.PartyIDTakeUpTradingFirm, 5)
                Me.ETIWriteString(loWriter, Me.PartyIDOrderOriginationFirm, 7)
                Me.ETIWriteString(loWriter, Me.PartyIDBeneficiary, 9)
                Me.ETIWriteUInt8(loWriter, Me.ApplSeqIndicator)
                Me.ETIWriteUInt8(loWriter, Me.ProductComplex)
                Me.ETIWriteUInt8(loWriter, Me.Side)
                Me.ETIWriteUInt8(loWriter, Me.OrdType)
                Me.ETIWriteUInt8(loWriter, Me.PriceValidityCheckType)
                Me.ETIWriteUInt8(loWriter, Me.ExecInst)
                Me.ETIWriteUInt8(loWriter, Me.TimeInForce)
                Me.ETIWriteUInt8(loWriter, Me.TradingCapacity)
                Me.ETIWriteUInt8(loWriter, Me.OwnershipIndicator)
                Me.ETIWriteString(loWriter, Me.PartyIDLocationID, 2)
                Me.ETIWriteString(loWriter, Me.CustOrderHandlingInst, 1)
                Me.ETIWriteString(loWriter, Me.ComplianceText, 20)
                Me.ETIWriteString(loWriter, Me.PartyIDPositionAccount, 20)
                Me.ETIWriteString(loWriter, Me.FreeText1, 12)
                Me.ETIWriteString(loWriter, Me.FreeText2, 12)
                Me.ETIWriteString(loWriter, Me.FreeText3, 12)
                Me.ETIWriteCounter8(loWriter, CByte(Me.LegOrds.Count))
                ' Padding to next 8-byte boundary
                Me.ETIWritePad(loWriter, 6)
                Dim loETILegOrd As ETILegOrd

                For Each loETILegOrd In LegOrds
                    Me.ETIWriteString(loWriter, loETILegOrd.LegAccount, 2)
                    Me.ETIWriteChar(loWriter, loETILegOrd.LegPositionEffect)
                    ' Padding to next 8-byte boundary
                    Me.ETIWritePad(loWriter, 5)
                Next
            ' Versions 40 and 50 share one layout. It is version 30 with PartyIDPositionAccount
            ' widened from 20 to 32: 12 more characters minus 4 pad bytes (6 down to 2) adds 8
            ' bytes before the legs.
            Case 40, 50
                Me.WriteRequestHeader(loWriter)
                Me.ETIWriteUInt64(loWriter, Me.OrderID)
                Me.ETIWriteUInt64(loWriter, Me.ClOrdID)
                Me.ETIWriteUInt64(loWriter, Me.OrigClOrdID)
                Me.ETIWriteInt64(loWriter, Me.SecurityID)
                Me.ETIWritePriceType(loWriter, Me.Price)
                Me.ETIWriteUInt64(loWriter, Me.ComplianceID)
                Me.ETIWriteInt32(loWriter, Me.MarketSegmentID)
                Me.ETIWriteQty(loWriter, Me.OrderQty)
                Me.ETIWriteLocalMktDate(loWriter, Me.ExpireDate)
                Me.ETIWriteUInt32(loWriter, Me.MatchInstCrossID)
                Me.ETIWriteUInt32(loWriter, Me.TargetPartyIDSessionID)
                Me.ETIWriteString(loWriter, Me.PartyIDTakeUpTradingFirm, 5)
                Me.ETIWriteString(loWriter, Me.PartyIDOrderOriginationFirm, 7)
                Me.ETIWriteString(loWriter, Me.PartyIDBeneficiary, 9)
                Me.ETIWriteUInt8(loWriter, Me.ApplSeqIndicator)
                Me.ETIWriteUInt8(loWriter, Me.ProductComplex)
                Me.ETIWriteUInt8(loWriter, Me.Side)
                Me.ETIWriteUInt8(loWriter, Me.OrdType)
                Me.ETIWriteUInt8(loWriter, Me.PriceValidityCheckType)
                Me.ETIWriteUInt8(loWriter, Me.ExecInst)
                Me.ETIWriteUInt8(loWriter, Me.TimeInForce)
                Me.ETIWriteUInt8(loWriter, Me.TradingCapacity)
                Me.ETIWriteUInt8(loWriter, Me.OwnershipIndicator)
                Me.ETIWriteString(loWriter, Me.PartyIDLocationID, 2)
                Me.ETIWriteString(loWriter, Me.CustOrderHandlingInst, 1)
                Me.ETIWriteString(loWriter, Me.ComplianceText, 20)
                ' Width 32 from this version on; versions 25 and 30 use 20.
                Me.ETIWriteString(loWriter, Me.PartyIDPositionAccount, 32)
                Me.ETIWriteString(loWriter, Me.FreeText1, 12)
                Me.ETIWriteString(loWriter, Me.FreeText2, 12)
                Me.ETIWriteString(loWriter, Me.FreeText3, 12)
                Me.ETIWriteCounter8(loWriter, CByte(Me.LegOrds.Count))
                ' Padding to next 8-byte boundary
                Me.ETIWritePad(loWriter, 2)
                Dim loETILegOrd As ETILegOrd

                For Each loETILegOrd In LegOrds
                    Me.ETIWriteString(loWriter, loETILegOrd.LegAccount, 2)
                    Me.ETIWriteChar(loWriter, loETILegOrd.LegPositionEffect)
                    ' Padding to next 8-byte boundary
                    Me.ETIWritePad(loWriter, 5)
                Next
            ' Versions 60 and 61 share a layout. ComplianceID is replaced by PartyIDClientID,
            ' PartyIDInvestmentDecisionMaker and ExecutingTrader after Price, two bytes follow
            ' PriceValidityCheckType, two qualifiers follow OwnershipIndicator, and FIXClOrdID
            ' follows FreeText3.
            Case 60, 61
                Me.WriteRequestHeader(loWriter)
                Me.ETIWriteUInt64(loWriter, Me.OrderID)
                Me.ETIWriteUInt64(loWriter, Me.ClOrdID)
                Me.ETIWriteUInt64(loWriter, Me.OrigClOrdID)
                Me.ETIWriteInt64(loWriter, Me.SecurityID)
                Me.ETIWritePriceType(loWriter, Me.Price)
                ' These three UInt64 values take the place ComplianceID held in versions 25
                ' through 50, and ComplianceID is no longer written at all.
                Me.ETIWriteUInt64(loWriter, Me.PartyIDClientID)
                Me.ETIWriteUInt64(loWriter, Me.PartyIDInvestmentDecisionMaker)
                Me.ETIWriteUInt64(loWriter, Me.ExecutingTrader)
                ' MarketSegmentID and OrderQty still follow the party identifiers in this order
                ' here. Versions 70 and later move OrderQty ahead of them.
                Me.ETIWriteInt32(loWriter, Me.MarketSegmentID)
                Me.ETIWriteQty(loWriter, Me.OrderQty)
                Me.ETIWriteLocalMktDate(loWriter, Me.ExpireDate)
                Me.ETIWriteUInt32(loWriter, Me.MatchInstCrossID)
                Me.ETIWriteUInt32(loWriter, Me.TargetPartyIDSessionID)
                Me.ETIWriteString(loWriter, Me.PartyIDTakeUpTradingFirm, 5)
                Me.ETIWriteString(loWriter, Me.PartyIDOrderOriginationFirm, 7)
                Me.ETIWriteString(loWriter, Me.PartyIDBeneficiary, 9)
                Me.ETIWriteUInt8(loWriter, Me.ApplSeqIndicator)
                Me.ETIWriteUInt8(loWriter, Me.ProductComplex)
                Me.ETIWriteUInt8(loWriter, Me.Side)
                Me.ETIWriteUInt8(loWriter, Me.OrdType)
                Me.ETIWriteUInt8(loWriter, Me.PriceValidityCheckType)
                ' ValueCheckTypeValue and OrderAttributeLiquidityProvision enter the one-byte run
                ' here, between PriceValidityCheckType and ExecInst.
                Me.ETIWriteUInt8(loWriter, Me.ValueCheckTypeValue)
                Me.ETIWriteUInt8(loWriter, Me.OrderAttributeLiquidityProvision)
                Me.ETIWriteUInt8(loWriter, Me.ExecInst)
                Me.ETIWriteUInt8(loWriter, Me.TimeInForce)
                Me.ETIWriteUInt8(loWriter, Me.TradingCapacity)
                Me.ETIWriteUInt8(loWriter, Me.OwnershipIndicator)
                ' The two qualifier bytes follow OwnershipIndicator in versions 60 to 71. From the
                ' 80 group on, OrderOrigination is inserted before them.
                Me.ETIWriteUInt8(loWriter, Me.PartyIDInvestmentDecisionMakerQualifier)
                Me.ETIWriteUInt8(loWriter, Me.ExecutingTraderQualifier)
                Me.ETIWriteString(loWriter, Me.PartyIDLocationID, 2)
                Me.ETIWriteString(loWriter, Me.CustOrderHandlingInst, 1)
                Me.ETIWriteString(loWriter, Me.ComplianceText, 20)
                Me.ETIWriteString(loWriter, Me.PartyIDPositionAccount, 32)
                Me.ETIWriteString(loWriter, Me.FreeText1, 12)
                Me.ETIWriteString(loWriter, Me.FreeText2, 12)
                Me.ETIWriteString(loWriter, Me.FreeText3, 12)
                ' First version with FIXClOrdID, 20 characters, placed after the three free texts
                ' and before the leg count.
                Me.ETIWriteString(loWriter, Me.FIXClOrdID, 20)
                Me.ETIWriteCounter8(loWriter, CByte(Me.LegOrds.Count))
                ' Padding to next 8-byte boundary
                Me.ETIWritePad(loWriter, 2)
                Dim loETILegOrd As ETILegOrd

                For Each loETILegOrd In LegOrds
                    Me.ETIWriteString(loWriter, loETILegOrd.LegAccount, 2)
                    Me.ETIWriteChar(loWriter, loETILegOrd.LegPositionEffect)
                    ' Padding to next 8-byte boundary
                    Me.ETIWritePad(loWriter, 5)
                Next
            ' Versions 70 and 71 reuse the 60/61 field set but move OrderQty directly after Price,
            ' ahead of the three party identifiers. The pad after the count becomes 6.
            Case 70, 71
                Me.WriteRequestHeader(loWriter)
                Me.ETIWriteUInt64(loWriter, Me.OrderID)
                Me.ETIWriteUInt64(loWriter, Me.ClOrdID)
                Me.ETIWriteUInt64(loWriter, Me.OrigClOrdID)
                Me.ETIWriteInt64(loWriter, Me.SecurityID)
                Me.ETIWritePriceType(loWriter, Me.Price)
                ' OrderQty comes before PartyIDClientID from here on, while in versions 1 to 61 it
                ' follows MarketSegmentID.
                Me.ETIWriteQty(loWriter, Me.OrderQty)
                Me.ETIWriteUInt64(loWriter, Me.PartyIDClientID)
                Me.ETIWriteUInt64(loWriter, Me.PartyIDInvestmentDecisionMaker)
                Me.ETIWriteUInt64(loWriter, Me.ExecutingTrader)
                Me.ETIWriteInt32(loWriter, Me.MarketSegmentID)
                Me.ETIWriteLocalMktDate(loWriter, Me.ExpireDate)
                Me.ETIWriteUInt32(loWriter, Me.MatchInstCrossID)
                Me.ETIWriteUInt32(loWriter, Me.TargetPartyIDSessionID)
                Me.ETIWriteString(loWriter, Me.PartyIDTakeUpTradingFirm, 5)
                Me.ETIWriteString(loWriter, Me.PartyIDOrderOriginationFirm, 7)
                Me.ETIWriteString(loWriter, Me.PartyIDBeneficiary, 9)
                Me.ETIWriteUInt8(loWriter, Me.ApplSeqIndicator)
                Me.ETIWriteUInt8(loWriter, Me.ProductComplex)
                Me.ETIWriteUInt8(loWriter, Me.Side)
                Me.ETIWriteUInt8(loWriter, Me.OrdType)
                Me.ETIWriteUInt8(loWriter, Me.PriceValidityCheckType)
                Me.ETIWriteUInt8(loWriter, Me.ValueCheckTypeValue)
                Me.ETIWriteUInt8(loWriter, Me.OrderAttributeLiquidityProvision)
                Me.ETIWriteUInt8(loWriter, Me.ExecInst)
                Me.ETIWriteUInt8(loWriter, Me.TimeInForce)
                Me.ETIWriteUInt8(loWriter, Me.TradingCapacity)
                Me.ETIWriteUInt8(loWriter, Me.OwnershipIndicator)
                Me.ETIWriteUInt8(loWriter, Me.PartyIDInvestmentDecisionMakerQualifier)
                Me.ETIWriteUInt8(loWriter, Me.ExecutingTraderQualifier)
                Me.ETIWriteString(loWriter, Me.PartyIDLocationID, 2)
                Me.ETIWriteString(loWriter, Me.CustOrderHandlingInst, 1)
                Me.ETIWriteString(loWriter, Me.ComplianceText, 20)
                Me.ETIWriteString(loWriter, Me.PartyIDPositionAccount, 32)
                Me.ETIWriteString(loWriter, Me.FreeText1, 12)
                Me.ETIWriteString(loWriter, Me.FreeText2, 12)
                Me.ETIWriteString(loWriter, Me.FreeText3, 12)
                Me.ETIWriteString(loWriter, Me.FIXClOrdID, 20)
                Me.ETIWriteCounter8(loWriter, CByte(Me.LegOrds.Count))
                ' Padding to next 8-byte boundary
                Me.ETIWritePad(loWriter, 6)
                Dim loETILegOrd As ETILegOrd

                For Each loETILegOrd In LegOrds
                    Me.ETIWriteString(loWriter, loETILegOrd.LegAccount, 2)
                    Me.ETIWriteChar(loWriter, loETILegOrd.LegPositionEffect)
                    ' Padding to next 8-byte boundary
                    Me.ETIWritePad(loWriter, 5)
                Next
            ' Seven versions share this layout, which is version 70/71 plus the one-byte
            ' OrderOrigination. The pad shrinks from 6 to 5, so the one extra byte leaves the legs
            ' on the same boundary as in version 70.
            Case 80, 81, 90, 91, 100, 101, 110
                Me.WriteRequestHeader(loWriter)
                Me.ETIWriteUInt64(loWriter, Me.OrderID)
                Me.ETIWriteUInt64(loWriter, Me.ClOrdID)
                Me.ETIWriteUInt64(loWriter, Me.OrigClOrdID)
                Me.ETIWriteInt64(loWriter, Me.SecurityID)
                Me.ETIWritePriceType(loWriter, Me.Price)
                Me.ETIWriteQty(loWriter, Me.OrderQty)
                Me.ETIWriteUInt64(loWriter, Me.PartyIDClientID)
                Me.ETIWriteUInt64(loWriter, Me.PartyIDInvestmentDecisionMaker)
                Me.ETIWriteUInt64(loWriter, Me.ExecutingTrader)
                Me.ETIWriteInt32(loWriter, Me.MarketSegmentID)
                Me.ETIWriteLocalMktDate(loWriter, Me.ExpireDate)
                Me.ETIWriteUInt32(loWriter, Me.MatchInstCrossID)
                Me.ETIWriteUInt32(loWriter, Me.TargetPartyIDSessionID)
                Me.ETIWriteString(loWriter, Me.PartyIDTakeUpTradingFirm, 5)
                Me.ETIWriteString(loWriter, Me.PartyIDOrderOriginationFirm, 7)
                Me.ETIWriteString(loWriter, Me.PartyIDBeneficiary, 9)
                Me.ETIWriteUInt8(loWriter, Me.ApplSeqIndicator)
                Me.ETIWriteUInt8(loWriter, Me.ProductComplex)
                Me.ETIWriteUInt8(loWriter, Me.Side)
                Me.ETIWriteUInt8(loWriter, Me.OrdType)
                Me.ETIWriteUInt8(loWriter, Me.PriceValidityCheckType)
                Me.ETIWriteUInt8(loWriter, Me.ValueCheckTypeValue)
                Me.ETIWriteUInt8(loWriter, Me.OrderAttributeLiquidityProvision)
                Me.ETIWriteUInt8(loWriter, Me.ExecInst)
                Me.ETIWriteUInt8(loWriter, Me.TimeInForce)
                Me.ETIWriteUInt8(loWriter, Me.TradingCapacity)
                Me.ETIWriteUInt8(loWriter, Me.OwnershipIndicator)
                ' First version with OrderOrigination, between OwnershipIndicator and the
                ' investment decision maker qualifier.
                Me.ETIWriteUInt8(loWriter, Me.OrderOrigination)
                Me.ETIWriteUInt8(loWriter, Me.PartyIDInvestmentDecisionMakerQualifier)
                Me.ETIWriteUInt8(loWriter, Me.ExecutingTraderQualifier)
                Me.ETIWriteString(loWriter, Me.PartyIDLocationID, 2)
                Me.ETIWriteString(loWriter, Me.CustOrderHandlingInst, 1)
                Me.ETIWriteString(loWriter, Me.ComplianceText, 20)
                Me.ETIWriteString(loWriter, Me.PartyIDPositionAccount, 32)
                Me.ETIWriteString(loWriter, Me.FreeText1, 12)
                Me.ETIWriteString(loWriter, Me.FreeText2, 12)
                Me.ETIWriteString(loWriter, Me.FreeText3, 12)
                Me.ETIWriteString(loWriter, Me.FIXClOrdID, 20)
                Me.ETIWriteCounter8(loWriter, CByte(Me.LegOrds.Count))
                ' Padding to next 8-byte boundary
                Me.ETIWritePad(loWriter, 5)
                Dim loETILegOrd As ETILegOrd

                For Each loETILegOrd In LegOrds
                    Me.ETIWriteString(loWriter, loETILegOrd.LegAccount, 2)
                    Me.ETIWriteChar(loWriter, loETILegOrd.LegPositionEffect)
                    ' Padding to next 8-byte boundary
                    Me.ETIWritePad(loWriter, 5)
                Next
            ' Version 111 adds a 5-character PartyEndClientIdentification after FIXClOrdID and
            ' writes no pad after the count. The 5 characters take the place of the 5 pad bytes
            ' used by the 80 group.
            Case 111
                Me.WriteRequestHeader(loWriter)
                Me.ETIWriteUInt64(loWriter, Me.OrderID)
                Me.ETIWriteUInt64(loWriter, Me.ClOrdID)
                Me.ETIWriteUInt64(loWriter, Me.OrigClOrdID)
                Me.ETIWriteInt64(loWriter, Me.SecurityID)
                Me.ETIWritePriceType(loWriter, Me.Price)
                Me.ETIWriteQty(loWriter, Me.OrderQty)
                Me.ETIWriteUInt64(loWriter, Me.PartyIDClientID)
                Me.ETIWriteUInt64(loWriter, Me.PartyIDInvestmentDecisionMaker)
                Me.ETIWriteUInt64(loWriter, Me.ExecutingTrader)
                Me.ETIWriteInt32(loWriter, Me.MarketSegmentID)
                Me.ETIWriteLocalMktDate(loWriter, Me.ExpireDate)
                Me.ETIWriteUInt32(loWriter, Me.MatchInstCrossID)
                Me.ETIWriteUInt32(loWriter, Me.TargetPartyIDSessionID)
                Me.ETIWriteString(loWriter, Me.PartyIDTakeUpTradingFirm, 5)
                Me.ETIWriteString(loWriter, Me.PartyIDOrderOriginationFirm, 7)
                Me.ETIWriteString(loWriter, Me.PartyIDBeneficiary, 9)
                Me.ETIWriteUInt8(loWriter, Me.ApplSeqIndicator)
                Me.ETIWriteUInt8(loWriter, Me.ProductComplex)
                Me.ETIWriteUInt8(loWriter, Me.Side)
                Me.ETIWriteUInt8(loWriter, Me.OrdType)
                Me.ETIWriteUInt8(loWriter, Me.PriceValidityCheckType)
                Me.ETIWriteUInt8(loWriter, Me.ValueCheckTypeValue)
                Me.ETIWriteUInt8(loWriter, Me.OrderAttributeLiquidityProvision)
                Me.ETIWriteUInt8(loWriter, Me.ExecInst)
                Me.ETIWriteUInt8(loWriter, Me.TimeInForce)
                Me.ETIWriteUInt8(loWriter, Me.TradingCapacity)
                Me.ETIWriteUInt8(loWriter, Me.OwnershipIndicator)
                Me.ETIWriteUInt8(loWriter, Me.OrderOrigination)
                Me.ETIWriteUInt8(loWriter, Me.PartyIDInvestmentDecisionMakerQualifier)
                Me.ETIWriteUInt8(loWriter, Me.ExecutingTraderQualifier)
                Me.ETIWriteString(loWriter, Me.PartyIDLocationID, 2)
                Me.ETIWriteString(loWriter, Me.CustOrderHandlingInst, 1)
                Me.ETIWriteString(loWriter, Me.ComplianceText, 20)
                Me.ETIWriteString(loWriter, Me.PartyIDPositionAccount, 32)
                Me.ETIWriteString(loWriter, Me.FreeText1, 12)
                Me.ETIWriteString(loWriter, Me.FreeText2, 12)
                Me.ETIWriteString(loWriter, Me.FreeText3, 12)
                Me.ETIWriteString(loWriter, Me.FIXClOrdID, 20)
                ' Width 5 only in this version; from version 120 on, the same field is 20
                ' characters.
                Me.ETIWriteString(loWriter, Me.PartyEndClientIdentification, 5)
                ' In this version the leg entries start directly after the count, with no pad call
                ' in between.
                Me.ETIWriteCounter8(loWriter, CByte(Me.LegOrds.Count))
                Dim loETILegOrd As ETILegOrd

                For Each loETILegOrd In LegOrds
                    Me.ETIWriteString(loWriter, loETILegOrd.LegAccount, 2)

                    Me.ETIWriteChar(loWriter, loETILegOrd.LegPositionEffect)
                    ' Padding to next 8-byte boundary
                    Me.ETIWritePad(loWriter, 5)
                Next
            ' Same as version 111 but with PartyEndClientIdentification widened to 20 and a pad of
            ' 1. The 15 extra characters plus 1 pad byte add 16 bytes before the legs.
            Case 120
                Me.WriteRequestHeader(loWriter)
                Me.ETIWriteUInt64(loWriter, Me.OrderID)
                Me.ETIWriteUInt64(loWriter, Me.ClOrdID)
                Me.ETIWriteUInt64(loWriter, Me.OrigClOrdID)
                Me.ETIWriteInt64(loWriter, Me.SecurityID)
                Me.ETIWritePriceType(loWriter, Me.Price)
                Me.ETIWriteQty(loWriter, Me.OrderQty)
                Me.ETIWriteUInt64(loWriter, Me.PartyIDClientID)
                Me.ETIWriteUInt64(loWriter, Me.PartyIDInvestmentDecisionMaker)
                Me.ETIWriteUInt64(loWriter, Me.ExecutingTrader)
                Me.ETIWriteInt32(loWriter, Me.MarketSegmentID)
                Me.ETIWriteLocalMktDate(loWriter, Me.ExpireDate)
                Me.ETIWriteUInt32(loWriter, Me.MatchInstCrossID)
                Me.ETIWriteUInt32(loWriter, Me.TargetPartyIDSessionID)
                Me.ETIWriteString(loWriter, Me.PartyIDTakeUpTradingFirm, 5)
                Me.ETIWriteString(loWriter, Me.PartyIDOrderOriginationFirm, 7)
                Me.ETIWriteString(loWriter, Me.PartyIDBeneficiary, 9)
                Me.ETIWriteUInt8(loWriter, Me.ApplSeqIndicator)
                Me.ETIWriteUInt8(loWriter, Me.ProductComplex)
                Me.ETIWriteUInt8(loWriter, Me.Side)
                Me.ETIWriteUInt8(loWriter, Me.OrdType)
                Me.ETIWriteUInt8(loWriter, Me.PriceValidityCheckType)
                Me.ETIWriteUInt8(loWriter, Me.ValueCheckTypeValue)
                Me.ETIWriteUInt8(loWriter, Me.OrderAttributeLiquidityProvision)
                Me.ETIWriteUInt8(loWriter, Me.ExecInst)
                Me.ETIWriteUInt8(loWriter, Me.TimeInForce)
                Me.ETIWriteUInt8(loWriter, Me.TradingCapacity)
                Me.ETIWriteUInt8(loWriter, Me.OwnershipIndicator)
                Me.ETIWriteUInt8(loWriter, Me.OrderOrigination)
                Me.ETIWriteUInt8(loWriter, Me.PartyIDInvestmentDecisionMakerQualifier)
                Me.ETIWriteUInt8(loWriter, Me.ExecutingTraderQualifier)
                Me.ETIWriteString(loWriter, Me.PartyIDLocationID, 2)
                Me.ETIWriteString(loWriter, Me.CustOrderHandlingInst, 1)
                Me.ETIWriteString(loWriter, Me.ComplianceText, 20)
                Me.ETIWriteString(loWriter, Me.PartyIDPositionAccount, 32)
                Me.ETIWriteString(loWriter, Me.FreeText1, 12)
                Me.ETIWriteString(loWriter, Me.FreeText2, 12)
                Me.ETIWriteString(loWriter, Me.FreeText3, 12)
                Me.ETIWriteString(loWriter, Me.FIXClOrdID, 20)
                ' 20 characters from this version on.
                Me.ETIWriteString(loWriter, Me.PartyEndClientIdentification, 20)
                Me.ETIWriteCounter8(loWriter, CByte(Me.LegOrds.Count))
                ' Padding to next 8-byte boundary
                Me.ETIWritePad(loWriter, 1)
                Dim loETILegOrd As ETILegOrd

                For Each loETILegOrd In LegOrds
                    Me.ETIWriteString(loWriter, loETILegOrd.LegAccount, 2)
                    Me.ETIWriteChar(loWriter, loETILegOrd.LegPositionEffect)
                    ' Padding to next 8-byte boundary
                    Me.ETIWritePad(loWriter, 5)
                Next
            ' Versions 121 and 130 add SelfMatchPreventionInstruction after ApplSeqIndicator. The
            ' one extra byte is balanced by the pad dropping from 1 to 0, so the legs sit where
            ' they do in version 120.
            Case 121, 130
                Me.WriteRequestHeader(loWriter)
                Me.ETIWriteUInt64(loWriter, Me.OrderID)
                Me.ETIWriteUInt64(loWriter, Me.ClOrdID)
                Me.ETIWriteUInt64(loWriter, Me.OrigClOrdID)
                Me.ETIWriteInt64(loWriter, Me.SecurityID)
                Me.ETIWritePriceType(loWriter, Me.Price)
                Me.ETIWriteQty(loWriter, Me.OrderQty)
                Me.ETIWriteUInt64(loWriter, Me.PartyIDClientID)
                Me.ETIWriteUInt64(loWriter, Me.PartyIDInvestmentDecisionMaker)
                Me.ETIWriteUInt64(loWriter, Me.ExecutingTrader)
                Me.ETIWriteInt32(loWriter, Me.MarketSegmentID)
                Me.ETIWriteLocalMktDate(loWriter, Me.ExpireDate)
                Me.ETIWriteUInt32(loWriter, Me.MatchInstCrossID)
                Me.ETIWriteUInt32(loWriter, Me.TargetPartyIDSessionID)
                Me.ETIWriteString(loWriter, Me.PartyIDTakeUpTradingFirm, 5)
                Me.ETIWriteString(loWriter, Me.PartyIDOrderOriginationFirm, 7)
                Me.ETIWriteString(loWriter, Me.PartyIDBeneficiary, 9)
                Me.ETIWriteUInt8(loWriter, Me.ApplSeqIndicator)
                ' The field is a plain Byte, so it always has a value to write. A caller that
                ' never sets it sends the 100 from InitMessageData.
                Me.ETIWriteUInt8(loWriter, Me.SelfMatchPreventionInstruction)
                Me.ETIWriteUInt8(loWriter, Me.ProductComplex)
                Me.ETIWriteUInt8(loWriter, Me.Side)
                Me.ETIWriteUInt8(loWriter, Me.OrdType)
                Me.ETIWriteUInt8(loWriter, Me.PriceValidityCheckType)
                Me.ETIWriteUInt8(loWriter, Me.ValueCheckTypeValue)
                Me.ETIWriteUInt8(loWriter, Me.OrderAttributeLiquidityProvision)
                Me.ETIWriteUInt8(loWriter, Me.ExecInst)
                Me.ETIWriteUInt8(loWriter, Me.TimeInForce)
                Me.ETIWriteUInt8(loWriter, Me.TradingCapacity)
                Me.ETIWriteUInt8(loWriter, Me.OwnershipIndicator)
                Me.ETIWriteUInt8(loWriter, Me.OrderOrigination)
                Me.ETIWriteUInt8(loWriter, Me.PartyIDInvestmentDecisionMakerQualifier)
                Me.ETIWriteUInt8(loWriter, Me.ExecutingTraderQualifier)
                Me.ETIWriteString(loWriter, Me.PartyIDLocationID, 2)
                Me.ETIWriteString(loWriter, Me.CustOrderHandlingInst, 1)
                Me.ETIWriteString(loWriter, Me.ComplianceText, 20)
                Me.ETIWriteString(loWriter, Me.PartyIDPositionAccount, 32)
                Me.ETIWriteString(loWriter, Me.FreeText1, 12)
                Me.ETIWriteString(loWriter, Me.FreeText2, 12)
                Me.ETIWriteString(loWriter, Me.FreeText3, 12)
                Me.ETIWriteString(loWriter, Me.FIXClOrdID, 20)
                Me.ETIWriteString(loWriter, Me.PartyEndClientIdentification, 20)
                ' The pad call that follows passes 0, so the leg entries begin right after the
                ' count.
                Me.ETIWriteCounter8(loWriter, CByte(Me.LegOrds.Count))
                ' Padding to next 8-byte boundary
                Me.ETIWritePad(loWriter, 0)
                Dim loETILegOrd As ETILegOrd

                For Each loETILegOrd In LegOrds
                    Me.ETIWriteString(loWriter, loETILegOrd.LegAccount, 2)
                    Me.ETIWriteChar(loWriter, loETILegOrd.LegPositionEffect)
                    ' Padding to next 8-byte boundary
                    Me.ETIWritePad(loWriter, 5)
                Next
            ' Version 131 is version 121/130 without FIXClOrdID. Dropping those 20 characters and
            ' raising the pad from 0 to 4 shortens the block before the legs by 16 bytes.
            Case 131
                Me.WriteRequestHeader(loWriter)
                Me.ETIWriteUInt64(loWriter, Me.OrderID)
                Me.ETIWriteUInt64(loWriter, Me.ClOrdID)
                Me.ETIWriteUInt64(loWriter, Me.OrigClOrdID)
                Me.ETIWriteInt64(loWriter, Me.SecurityID)
                Me.ETIWritePriceType(loWriter, Me.Price)
                Me.ETIWriteQty(loWriter, Me.OrderQty)
                Me.ETIWriteUInt64(loWriter, Me.PartyIDClientID)
                Me.ETIWriteUInt64(loWriter, Me.PartyIDInvestmentDecisionMaker)
                Me.ETIWriteUInt64(loWriter, Me.ExecutingTrader)
                Me.ETIWriteInt32(loWriter, Me.MarketSegmentID)
                Me.ETIWriteLocalMktDate(loWriter, Me.ExpireDate)
                Me.ETIWriteUInt32(loWriter, Me.MatchInstCrossID)
                Me.ETIWriteUInt32(loWriter, Me.TargetPartyIDSessionID)
                Me.ETIWriteString(loWriter, Me.PartyIDTakeUpTradingFirm, 5)
                Me.ETIWriteString(loWriter, Me.PartyIDOrderOriginationFirm, 7)
                Me.ETIWriteString(loWriter, Me.PartyIDBeneficiary, 9)
                Me.ETIWriteUInt8(loWriter, Me.ApplSeqIndicator)
                Me.ETIWriteUInt8(loWriter, Me.SelfMatchPreventionInstruction)
                Me.ETIWriteUInt8(loWriter, Me.ProductComplex)
                Me.ETIWriteUInt8(loWriter, Me.Side)
                Me.ETIWriteUInt8(loWriter, Me.OrdType)
                Me.ETIWriteUInt8(loWriter, Me.PriceValidityCheckType)
                Me.ETIWriteUInt8(loWriter, Me.ValueCheckTypeValue)
                Me.ETIWriteUInt8(loWriter, Me.OrderAttributeLiquidityProvision)
                Me.ETIWriteUInt8(loWriter, Me.ExecInst)
                Me.ETIWriteUInt8(loWriter, Me.TimeInForce)
                Me.ETIWriteUInt8(loWriter, Me.TradingCapacity)
                Me.ETIWriteUInt8(loWriter, Me.OwnershipIndicator)
                Me.ETIWriteUInt8(loWriter, Me.OrderOrigination)
                Me.ETIWriteUInt8(loWriter, Me.PartyIDInvestmentDecisionMakerQualifier)
                Me.ETIWriteUInt8(loWriter, Me.ExecutingTraderQualifier)
                Me.ETIWriteString(loWriter, Me.PartyIDLocationID, 2)
                Me.ETIWriteString(loWriter, Me.CustOrderHandlingInst, 1)
                Me.ETIWriteString(loWriter, Me.ComplianceText, 20)
                Me.ETIWriteString(loWriter, Me.PartyIDPositionAccount, 32)
                Me.ETIWriteString(loWriter, Me.FreeText1, 12)
                Me.ETIWriteString(loWriter, Me.FreeText2, 12)
                Me.ETIWriteString(loWriter, Me.FreeText3, 12)
                ' FIXClOrdID is not written in this version, so PartyEndClientIdentification comes
                ' directly after FreeText3.
                Me.ETIWriteString(loWriter, Me.PartyEndClientIdentification, 20)
                Me.ETIWriteCounter8(loWriter, CByte(Me.LegOrds.Count))
                ' Padding to next 8-byte boundary
                Me.ETIWritePad(loWriter, 4)
                Dim loETILegOrd As ETILegOrd

                For Each loETILegOrd In LegOrds
                    Me.ETIWriteString(loWriter, loETILegOrd.LegAccount, 2)
                    Me.ETIWriteChar(loWriter, loETILegOrd.LegPositionEffect)
                    ' Padding to next 8-byte boundary
                    Me.ETIWritePad(loWriter, 5)
                Next
            ' Version 140 restores FIXClOrdID and adds CrossMatchInstruction after
            ' SelfMatchPreventionInstruction. Compared with version 121/130, the one extra byte
            ' and a pad of 7 instead of 0 add 8 bytes before the legs.
            Case 140
                Me.WriteRequestHeader(loWriter)
                Me.ETIWriteUInt64(loWriter, Me.OrderID)
                Me.ETIWriteUInt64(loWriter, Me.ClOrdID)
                Me.ETIWriteUInt64(loWriter, Me.OrigClOrdID)
                Me.ETIWriteInt64(loWriter, Me.SecurityID)
                Me.ETIWritePriceType(loWriter, Me.Price)
                Me.ETIWriteQty(loWriter, Me.OrderQty)
                Me.ETIWriteUInt64(loWriter, Me.PartyIDClientID)
                Me.ETIWriteUInt64(loWriter, Me.PartyIDInvestmentDecisionMaker)
                Me.ETIWriteUInt64(loWriter, Me.ExecutingTrader)
                Me.ETIWriteInt32(loWriter, Me.MarketSegmentID)
                Me.ETIWriteLocalMktDate(loWriter, Me.ExpireDate)
                Me.ETIWriteUInt32(loWriter, Me.MatchInstCrossID)
                Me.ETIWriteUInt32(loWriter, Me.TargetPartyIDSessionID)
                Me.ETIWriteString(loWriter, Me.PartyIDTakeUpTradingFirm, 5)
                Me.ETIWriteString(loWriter, Me.PartyIDOrderOriginationFirm, 7)
                Me.ETIWriteString(loWriter, Me.PartyIDBeneficiary, 9)
                Me.ETIWriteUInt8(loWriter, Me.ApplSeqIndicator)
                Me.ETIWriteUInt8(loWriter, Me.SelfMatchPreventionInstruction)
                ' Only version 140 writes CrossMatchInstruction, and unlike
                ' SelfMatchPreventionInstruction it is nullable.
                Me.ETIWriteUInt8(loWriter, Me.CrossMatchInstruction)
                Me.ETIWriteUInt8(loWriter, Me.ProductComplex)
                Me.ETIWriteUInt8(loWriter, Me.Side)
                Me.ETIWriteUInt8(loWriter, Me.OrdType)
                Me.ETIWriteUInt8(loWriter, Me.PriceValidityCheckType)
                Me.ETIWriteUInt8(loWriter, Me.ValueCheckTypeValue)
                Me.ETIWriteUInt8(loWriter, Me.OrderAttributeLiquidityProvision)
                Me.ETIWriteUInt8(loWriter, Me.ExecInst)
                Me.ETIWriteUInt8(loWriter, Me.TimeInForce)
                Me.ETIWriteUInt8(loWriter, Me.TradingCapacity)
                Me.ETIWriteUInt8(loWriter, Me.OwnershipIndicator)
                Me.ETIWriteUInt8(loWriter, Me.OrderOrigination)
                Me.ETIWriteUInt8(loWriter, Me.PartyIDInvestmentDecisionMakerQualifier)
                Me.ETIWriteUInt8(loWriter, Me.ExecutingTraderQualifier)
                Me.ETIWriteString(loWriter, Me.PartyIDLocationID, 2)
                Me.ETIWriteString(loWriter, Me.CustOrderHandlingInst, 1)
                Me.ETIWriteString(loWriter, Me.ComplianceText, 20)
                Me.ETIWriteString(loWriter, Me.PartyIDPositionAccount, 32)
                Me.ETIWriteString(loWriter, Me.FreeText1, 12)
                Me.ETIWriteString(loWriter, Me.FreeText2, 12)
                Me.ETIWriteString(loWriter, Me.FreeText3, 12)
                Me.ETIWriteString(loWriter, Me.FIXClOrdID, 20)
                Me.ETIWriteString(loWriter, Me.PartyEndClientIdentification, 20)
                Me.ETIWriteCounter8(loWriter, CByte(Me.LegOrds.Count))
                ' Padding to next 8-byte boundary
                Me.ETIWritePad(loWriter, 7)
                Dim loETILegOrd As ETILegOrd

                For Each loETILegOrd In LegOrds
                    Me.ETIWriteString(loWriter, loETILegOrd.LegAccount, 2)
                    Me.ETIWriteChar(loWriter, loETILegOrd.LegPositionEffect)
                    ' Padding to next 8-byte boundary
                    Me.ETIWritePad(loWriter, 5)
                Next
        End Select

        ' ToArray copies everything written so far from position 0, header included. For an
        ' unlisted version that is nothing, so the result is an empty array.
        Return loMemoryStream.ToArray()
    End Function

    '''<summary>
    ''' Liest die empfangene Nachricht ein.
    '''</summary>
    '''<param name="pbData"></param>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' The reader works only on pbData. Any bytes beyond the selected version's layout are left
        ' unread.
        Dim loMemoryStream As New MemoryStream(pbData)
        Dim loReader As New BinaryReader(loMemoryStream, Text.Encoding.UTF8)
        Dim liVersion As Int16
        ' Mandatory field because it's a variable list
        LegOrds = New List(Of ETILegOrd)
        ' The layout is chosen by MessageVersion, not by anything read from pbData. An unlisted
        ' version reads nothing, leaves every other field as it was, and ends with an empty
        ' LegOrds.
        liVersion = Me.MessageVersion

        ' Each Case must read exactly the fields, widths and pads that the Case with the same
        ' version numbers in BuildMessageBytes writes, or every later field is taken from the
        ' wrong offset.
        Select Case liVersion
            ' Mirrors version 1 of BuildMessageBytes. Fields that version 1 lacks, such as
            ' MatchInstCrossID, CustOrderHandlingInst or the compliance fields, are not touched
            ' and keep their previous values.
            Case 1
                Me.ReadRequestHeader(loReader)
                Me.OrderID = Me.ETIReadUInt64(loReader)
                Me.ClOrdID = Me.ETIReadUInt64(loReader)
                Me.OrigClOrdID = Me.ETIReadUInt64(loReader)
                Me.SecurityID = Me.ETIReadInt64(loReader)
                Me.Price = Me.ETIReadPriceType(loReader)
                Me.MarketSegmentID = Me.ETIReadInt32(loReader)
                Me.OrderQty = Me.ETIReadQty(loReader)
                Me.ExpireDate = Me.ETIReadLocalMktDate(loReader)
                Me.TargetPartyIDSessionID = Me.ETIReadUInt32(loReader)
                Me.PartyIDTakeUpTradingFirm = Me.ETIReadString(loReader, 5)
                ' Width 3 as in the version 1 writer. The later Cases read 7.
                Me.PartyIDOrderOriginationFirm = Me.ETIReadString(loReader, 3)
                Me.PartyIDBeneficiary = Me.ETIReadString(loReader, 9)
                Me.ApplSeqIndicator = Me.ETIReadUInt8(loReader)
                Me.ProductComplex = Me.ETIReadUInt8(loReader)
                Me.Side = Me.ETIReadUInt8(loReader)
                Me.OrdType = Me.ETIReadUInt8(loReader)
                Me.PriceValidityCheckType = Me.ETIReadUInt8(loReader)
                Me.ExecInst = Me.ETIReadUInt8(loReader)
                Me.TimeInForce = Me.ETIReadUInt8(loReader)
                Me.TradingCapacity = Me.ETIReadUInt8(loReader)
                Me.PartyIDLocationID = Me.ETIReadString(loReader, 2)
                Me.FreeText1 = Me.ETIReadString(loReader, 12)
                Me.FreeText2 = Me.ETIReadString(loReader, 12)
                Me.FreeText3 = Me.ETIReadString(loReader, 12)
                ' The count comes back as a nullable Byte. Convert.ToInt32 receives it boxed, and
                ' a count without a value boxes to Nothing, which Convert.ToInt32 turns into 0, so
                ' no legs are read.
                Dim lCounter As System.Nullable(Of Byte) = Me.ETIReadCounter8(loReader)
                ' Padding to next 8-byte boundary
                Me.ETIReadPad(loReader, 6)
                Dim i As Integer

                ' For a count of 3 the loop runs with i = 0, 1 and 2. A count of 0 gives 0 To -1,
                ' which runs no iterations, and the byte source caps the count at 255.
                For i = 0 To Convert.ToInt32(lCounter) - 1
                    ' Each entry is added to LegOrds before its fields are read. If a read throws
                    ' partway, a half-filled entry is already in the list.
                    Dim loETILegOrd = New ETILegOrd
                    Me.LegOrds.Add(loETILegOrd)
                    loETILegOrd.LegAccount = Me.ETIReadString(loReader, 2)
                    loETILegOrd.LegPositionEffect = Me.ETIReadChar(loReader)
                    ' Padding to next 8-byte boundary
                    Me.ETIReadPad(loReader, 5)
                Next
            ' Mirrors version 2 of BuildMessageBytes, including RegulatoryID and RegulatoryText,
            ' which no other Case reads.
            Case 2
                Me.ReadRequestHeader(loReader)
                Me.OrderID = Me.ETIReadUInt64(loReader)
                Me.ClOrdID = Me.ETIReadUInt64(loReader)
                Me.OrigClOrdID = Me.ETIReadUInt64(loReader)
                Me.SecurityID = Me.ETIReadInt64(loReader)
                Me.Price = Me.ETIReadPriceType(loReader)
                Me.MarketSegmentID = Me.ETIReadInt32(loReader)
                Me.OrderQty = Me.ETIReadQty(loReader)
                Me.ExpireDate = Me.ETIReadLocalMktDate(loReader)
                Me.TargetPartyIDSessionID = Me.ETIReadUInt32(loReader)
                ' Read only in version 2, between TargetPartyIDSessionID and the firm strings.
                Me.RegulatoryID = Me.ETIReadUInt32(loReader)
                Me.PartyIDTakeUpTradingFirm = Me.ETIReadString(loReader, 5)
                Me.PartyIDOrderOriginationFirm = Me.ETIReadString(loReader, 7)
                Me.PartyIDBeneficiary = Me.ETIReadString(loReader, 9)
                Me.ApplSeqIndicator = Me.ETIReadUInt8(loReader)
                Me.ProductComplex = Me.ETIReadUInt8(loReader)
                Me.Side = Me.ETIReadUInt8(loReader)
                Me.OrdType = Me.ETIReadUInt8(loReader)
                Me.PriceValidityCheckType = Me.ETIReadUInt8(loReader)
                Me.ExecInst = Me.ETIReadUInt8(loReader)
                Me.TimeInForce = Me.ETIReadUInt8(loReader)
                Me.TradingCapacity = Me.ETIReadUInt8(loReader)
                Me.PartyIDLocationID = Me.ETIReadString(loReader, 2)
                ' CustOrderHandlingInst is read from version 2 on with width 1, directly followed
                ' here by the 20-character RegulatoryText.
                Me.CustOrderHandlingInst = Me.ETIReadString(loReader, 1)
                Me.RegulatoryText = Me.ETIReadString(loReader, 20)
                Me.FreeText1 = Me.ETIReadString(loReader, 12)
                Me.FreeText2 = Me.ETIReadString(loReader, 12)
                Me.FreeText3 = Me.ETIReadString(loReader, 12)
                ' Three pad bytes follow this count, matching the writer's version 2 Case.
                Dim lCounter As System.Nullable(Of Byte) = Me.ETIReadCounter8(loReader)
                ' Padding to next 8-byte boundary
                Me.ETIReadPad(loReader, 3)
                Dim i As Integer

                For i = 0 To Convert.ToInt32(lCounter) - 1
                    Dim loETILegOrd = New ETILegOrd
                    Me.LegOrds.Add(loETILegOrd)
                    loETILegOrd.LegAccount = Me.ETIReadString(loReader, 2)
                    loETILegOrd.LegPositionEffect = Me.ETIReadChar(loReader)
                    ' Padding to next 8-byte boundary
                    Me.ETIReadPad(loReader, 5)
                Next
            ' Mirrors version 25 of BuildMessageBytes, with ComplianceID after Price,
            ' OwnershipIndicator after TradingCapacity and two 20-character strings after
            ' CustOrderHandlingInst.
            Case 25
                Me.ReadRequestHeader(loReader)
                Me.OrderID = Me.ETIReadUInt64(loReader)
                Me.ClOrdID = Me.ETIReadUInt64(loReader)
                Me.OrigClOrdID = Me.ETIReadUInt64(loReader)
                Me.SecurityID = Me.ETIReadInt64(loReader)
                Me.Price = Me.ETIReadPriceType(loReader)
                ' ComplianceID is read only in versions 25 through 50, at this position between
                ' Price and MarketSegmentID.
                Me.ComplianceID = Me.ETIReadUInt64(loReader)
                Me.MarketSegmentID = Me.ETIReadInt32(loReader)
                Me.OrderQty = Me.ETIReadQty(loReader)
                Me.ExpireDate = Me.ETIReadLocalMktDate(loReader)
                Me.TargetPartyIDSessionID = Me.ETIReadUInt32(loReader)
                Me.PartyIDTakeUpTradingFirm = Me.ETIReadString(loReader, 5)
                Me.PartyIDOrderOriginationFirm = Me.ETIReadString(loReader, 7)
                Me.PartyIDBeneficiary = Me.ETIReadString(loReader, 9)
                Me.ApplSeqIndicator = Me.ETIReadUInt8(loReader)
                Me.ProductComplex = Me.ETIReadUInt8(loReader)
                Me.Side = Me.ETIReadUInt8(loReader)
                Me.OrdType = Me.ETIReadUInt8(loReader)
                Me.PriceValidityCheckType = Me.ETIReadUInt8(loReader)
                Me.ExecInst = Me.ETIReadUInt8(loReader)
                Me.TimeInForce = Me.ETIReadUInt8(loReader)
                Me.TradingCapacity = Me.ETIReadUInt8(loReader)
                ' OwnershipIndicator is read from version 25 on, directly after TradingCapacity.
                Me.OwnershipIndicator = Me.ETIReadUInt8(loReader)
                Me.PartyIDLocationID = Me.ETIReadString(loReader, 2)
                Me.CustOrderHandlingInst = Me.ETIReadString(loReader, 1)
                Me.ComplianceText = Me.ETIReadString(loReader, 20)
                ' Width 20 as in the writer for versions 25 and 30.
                Me.PartyIDPositionAccount = Me.ETIReadString(loReader, 20)
                Me.FreeText1 = Me.ETIReadString(loReader, 12)
                Me.FreeText2 = Me.ETIReadString(loReader, 12)
                Me.FreeText3 = Me.ETIReadString(loReader, 12)
                Dim lCounter As System.Nullable(Of Byte) = Me.ETIReadCounter8(loReader)
                ' Padding to next 8-byte boundary
                Me.ETIReadPad(loReader, 2)
                Dim i As Integer

                For i = 0 To Convert.ToInt32(lCounter) - 1
                    Dim loETILegOrd = New ETILegOrd
                    Me.LegOrds.Add(loETILegOrd)
                    loETILegOrd.LegAccount = Me.ETIReadString(loReader, 2)
                    loETILegOrd.LegPositionEffect = Me.ETIReadChar(loReader)
                    ' Padding to next 8-byte boundary
                    Me.ETIReadPad(loReader, 5)
                Next
            ' Mirrors version 30 of BuildMessageBytes: version 25 plus MatchInstCrossID, with 6
            ' pad bytes after the count.
            Case 30
                Me.ReadRequestHeader(loReader)
                Me.OrderID = Me.ETIReadUInt64(loReader)
                Me.ClOrdID = Me.ETIReadUInt64(loReader)
                Me.OrigClOrdID = Me.ETIReadUInt64(loReader)
                Me.SecurityID = Me.ETIReadInt64(loReader)
                Me.Price = Me.ETIReadPriceType(loReader)
                Me.ComplianceID = Me.ETIReadUInt64(loReader)
                Me.MarketSegmentID = Me.ETIReadInt32(loReader)
                Me.OrderQty = Me.ETIReadQty(loReader)
                Me.ExpireDate = Me.ETIReadLocalMktDate(loReader)
                ' Read from version 30 on. For versions 1, 2 and 25 this field is never assigned
                ' by parsing.
                Me.MatchInstCrossID = Me.ETIReadUInt32(loReader)
                Me.TargetPartyIDSessionID = Me.ETIReadUInt32(loReader)
                Me.PartyIDTakeUpTradingFirm = Me.ETIReadString(loReader, 5)
                Me.PartyIDOrderOriginationFirm = Me.ETIReadString(loReader, 7)
                Me.PartyIDBeneficiary = Me.ETIReadString(loReader, 9)
                Me.ApplSeqIndicator = Me.ETIReadUInt8(loReader)
                Me.ProductComplex = Me.ETIReadUInt8(loReader)
                Me.Side = Me.ETIReadUInt8(loReader)
                Me.OrdType = Me.ETIReadUInt8(loReader)
                Me.PriceValidityCheckType = Me.ETIReadUInt8(loReader)
                Me.ExecInst = Me.ETIReadUInt8(loReader)
                Me.TimeInForce = Me.ETIReadUInt8(loReader)
                Me.TradingCapacity = Me.ETIReadUInt8(loReader)
                Me.OwnershipIndicator = Me.ETIReadUInt8(loReader)
                Me.PartyIDLocationID = Me.ETIReadString(loReader, 2)
                Me.CustOrderHandlingInst = Me.ETIReadString(loReader, 1)
                Me.ComplianceText = Me.ETIReadString(loReader, 20)
                Me.PartyIDPositionAccount = Me.ETIReadString(loReader, 20)
                Me.FreeText1 = Me.ETIReadString(loReader, 12)
                Me.FreeText2 = Me.ETIReadString(loReader, 12)
                Me.FreeText3 = Me.ETIReadString(loReader, 12)
                Dim lCounter As System.Nullable(Of Byte) = Me.ETIReadCounter8(loReader)
                ' Padding to next 8-byte boundary
                Me.ETIReadPad(loReader, 6)
                Dim i As Integer

                For i = 0 To Convert.ToInt32(lCounter) - 1
                    Dim loETILegOrd = New ETILegOrd
                    Me.LegOrds.Add(loETILegOrd)
                    loETILegOrd.LegAccount = Me.ETIReadString(loReader, 2)
                    loETILegOrd.LegPositionEffect = Me.ETIReadChar(loReader)
                    ' Padding to next 8-byte boundary
                    Me.ETIReadPad(loReader, 5)
                Next
            ' Mirrors versions 40 and 50 of BuildMessageBytes, with PartyIDPositionAccount 32 wide
            ' and a pad of 2.
            Case 40, 50
                Me.ReadRequestHeader(loReader)
                Me.OrderID = Me.ETIReadUInt64(loReader)
                Me.ClOrdID = Me.ETIReadUInt64(loReader)
                Me.OrigClOrdID = Me.ETIReadUInt64(loReader)
                Me.SecurityID = Me.ETIReadInt64(loReader)
                Me.Price = Me.ETIReadPriceType(loReader)
                Me.ComplianceID = Me.ETIReadUInt64(loReader)
                Me.MarketSegmentID = Me.ETIReadInt32(loReader)
                Me.OrderQty = Me.ETIReadQty(loReader)
                Me.ExpireDate = Me.ETIReadLocalMktDate(loReader)
                Me.MatchInstCrossID = Me.ETIReadUInt32(loReader)
                Me.TargetPartyIDSessionID = Me.ETIReadUInt32(loReader)
                Me.PartyIDTakeUpTradingFirm = Me.ETIReadString(loReader, 5)
                Me.PartyIDOrderOriginationFirm = Me.ETIReadString(loReader, 7)
                Me.PartyIDBeneficiary = Me.ETIReadString(loReader, 9)
                Me.ApplSeqIndicator = Me.ETIReadUInt8(loReader)
                Me.ProductComplex = Me.ETIReadUInt8(loReader)
                Me.Side = Me.ETIReadUInt8(loReader)
                Me.OrdType = Me.ETIReadUInt8(loReader)
                Me.PriceValidityCheckType = Me.ETIReadUInt8(loReader)
                Me.ExecInst = Me.ETIReadUInt8(loReader)
                Me.TimeInForce = Me.ETIReadUInt8(loReader)
                Me.TradingCapacity = Me.ETIReadUInt8(loReader)
                Me.OwnershipIndicator = Me.ETIReadUInt8(loReader)
                Me.PartyIDLocationID = Me.ETIReadString(loReader, 2)
                Me.CustOrderHandlingInst = Me.ETIReadString(loReader, 1)
                Me.ComplianceText = Me.ETIReadString(loReader, 20)
                ' Width 32 from version 40 on.
                Me.PartyIDPositionAccount = Me.ETIReadString(loReader, 32)
                Me.FreeText1 = Me.ETIReadString(loReader, 12)
                Me.FreeText2 = Me.ETIReadString(loReader, 12)
                Me.FreeText3 = Me.ETIReadString(loReader, 12)
                Dim lCounter As System.Nullable(Of Byte) = Me.ETIReadCounter8(loReader)
                ' Padding to next 8-byte boundary
                Me.ETIReadPad(loReader, 2)
                Dim i As Integer

                For i = 0 To Convert.ToInt32(lCounter) - 1
                    Dim loETILegOrd = New ETILegOrd
                    Me.LegOrds.Add(loETILegOrd)
                    loETILegOrd.LegAccount = Me.ETIReadString(loReader, 2)
                    loETILegOrd.LegPositionEffect = Me.ETIReadChar(loReader)
                    ' Padding to next 8-byte boundary
                    Me.ETIReadPad(loReader, 5)
                Next
            ' Mirrors versions 60 and 61 of BuildMessageBytes. The three UInt64 party identifiers
            ' replace ComplianceID, and FIXClOrdID follows the free texts.
            Case 60, 61
                Me.ReadRequestHeader(loReader)
                Me.OrderID = Me.ETIReadUInt64(loReader)
                Me.ClOrdID = Me.ETIReadUInt64(loReader)
                Me.OrigClOrdID = Me.ETIReadUInt64(loReader)
                Me.SecurityID = Me.ETIReadInt64(loReader)
                Me.Price = Me.ETIReadPriceType(loReader)
                ' These three identifiers are read right after Price in versions 60 and 61.
                ' ComplianceID is not read from version 60 on.
                Me.PartyIDClientID = Me.ETIReadUInt64(loReader)
                Me.PartyIDInvestmentDecisionMaker = Me.ETIReadUInt64(loReader)
                Me.ExecutingTrader = Me.ETIReadUInt64(loReader)
                Me.MarketSegmentID = Me.ETIReadInt32(loReader)
                Me.OrderQty = Me.ETIReadQty(loReader)
                Me.ExpireDate = Me.ETIReadLocalMktDate(loReader)
                Me.MatchInstCrossID = Me.ETIReadUInt32(loReader)
                Me.TargetPartyIDSessionID = Me.ETIReadUInt32(loReader)
                Me.PartyIDTakeUpTradingFirm = Me.ETIReadString(loReader, 5)
                Me.PartyIDOrderOriginationFirm = Me.ETIReadString(loReader, 7)
                Me.PartyIDBeneficiary = Me.ETIReadString(loReader, 9)
                Me.ApplSeqIndicator = Me.ETIReadUInt8(loReader)
                Me.ProductComplex = Me.ETIReadUInt8(loReader)
                Me.Side = Me.ETIReadUInt8(loReader)
                Me.OrdType = Me.ETIReadUInt8(loReader)
                Me.PriceValidityCheckType = Me.ETIReadUInt8(loReader)
                ' ValueCheckTypeValue and OrderAttributeLiquidityProvision are read between
                ' PriceValidityCheckType and ExecInst from version 60 on.
                Me.ValueCheckTypeValue = Me.ETIReadUInt8(loReader)
                Me.OrderAttributeLiquidityProvision = Me.ETIReadUInt8(loReader)
                Me.ExecInst = Me.ETIReadUInt8(loReader)
                Me.TimeInForce = Me.ETIReadUInt8(loReader)
                Me.TradingCapacity = Me.ETIReadUInt8(loReader)
                Me.OwnershipIndicator = Me.ETIReadUInt8(loReader)
                ' The two qualifier bytes directly follow OwnershipIndicator in versions 60 to 71.
                Me.PartyIDInvestmentDecisionMakerQualifier = Me.ETIReadUInt8(loReader)
                Me.ExecutingTraderQualifier = Me.ETIReadUInt8(loReader)
                Me.PartyIDLocationID = Me.ETIReadString(loReader, 2)
                Me.CustOrderHandlingInst = Me.ETIReadString(loReader, 1)
                Me.ComplianceText = Me.ETIReadString(loReader, 20)
                Me.PartyIDPositionAccount = Me.ETIReadString(loReader, 32)
                Me.FreeText1 = Me.ETIReadString(loReader, 12)
                Me.FreeText2 = Me.ETIReadString(loReader, 12)
                Me.FreeText3 = Me.ETIReadString(loReader, 12)
                ' FIXClOrdID, 20 characters, is read from version 60 on, except in version 131.
                Me.FIXClOrdID = Me.ETIReadString(loReader, 20)
                Dim lCounter As System.Nullable(Of Byte) = Me.ETIReadCounter8(loReader)
                ' Padding to next 8-byte boundary
                Me.ETIReadPad(loReader, 2)
                Dim i As Integer

                For i = 0 To Convert.ToInt32(lCounter) - 1
                    Dim loETILegOrd = New ETILegOrd
                    Me.LegOrds.Add(loETILegOrd)
                    loETILegOrd.LegAccount = Me.ETIReadString(loReader, 2)
                    loETILegOrd.LegPositionEffect = Me.ETIReadChar(loReader)
                    ' Padding to next 8-byte boundary
                    Me.ETIReadPad(loReader, 5)
                Next
            ' Mirrors versions 70 and 71 of BuildMessageBytes. OrderQty is read straight after
            ' Price, and 6 pad bytes follow the count.
            Case 70, 71
                Me.ReadRequestHeader(loReader)
                Me.OrderID = Me.ETIReadUInt64(loReader)
                Me.ClOrdID = Me.ETIReadUInt64(loReader)
                Me.OrigClOrdID = Me.ETIReadUInt64(loReader)
                Me.SecurityID = Me.ETIReadInt64(loReader)
                Me.Price = Me.ETIReadPriceType(loReader)
                ' OrderQty precedes the party identifiers from version 70 on, so its read must
                ' stay ahead of PartyIDClientID here.
                Me.OrderQty = Me.ETIReadQty(loReader)
                Me.PartyIDClientID = Me.ETIReadUInt64(loReader)
                Me.PartyIDInvestmentDecisionMaker = Me.ETIReadUInt64(loReader)
                Me.ExecutingTrader = Me.ETIReadUInt64(loReader)
                Me.MarketSegmentID = Me.ETIReadInt32(loReader)
                Me.ExpireDate = Me.ETIReadLocalMktDate(loReader)
                Me.MatchInstCrossID = Me.ETIReadUInt32(loReader)
                Me.TargetPartyIDSessionID = Me.ETIReadUInt32(loReader)
                Me.PartyIDTakeUpTradingFirm = Me.ETIReadString(loReader, 5)
                Me.PartyIDOrderOriginationFirm = Me.ETIReadString(loReader, 7)
                Me.PartyIDBeneficiary = Me.ETIReadString(loReader, 9)
                Me.ApplSeqIndicator = Me.ETIReadUInt8(loReader)
                Me.ProductComplex = Me.ETIReadUInt8(loReader)
                Me.Side = Me.ETIReadUInt8(loReader)
                Me.OrdType = Me.ETIReadUInt8(loReader)
                Me.PriceValidityCheckType = Me.ETIReadUInt8(loReader)
                Me.ValueCheckTypeValue = Me.ETIReadUInt8(loReader)
                Me.OrderAttributeLiquidityProvision = Me.ETIReadUInt8(loReader)
                Me.ExecInst = Me.ETIReadUInt8(loReader)
                Me.TimeInForce = Me.ETIReadUInt8(loReader)
                Me.TradingCapacity = Me.ETIReadUInt8(loReader)
                Me.OwnershipIndicator = Me.ETIReadUInt8(loReader)
                Me.PartyIDInvestmentDecisionMakerQualifier = Me.ETIReadUInt8(loReader)
                Me.ExecutingTraderQualifier = Me.ETIReadUInt8(loReader)
                Me.PartyIDLocationID = Me.ETIReadString(loReader, 2)
                Me.CustOrderHandlingInst = Me.ETIReadString(loReader, 1)
                Me.ComplianceText = Me.ETIReadString(loReader, 20)
                Me.PartyIDPositionAccount = Me.ETIReadString(loReader, 32)
                Me.FreeText1 = Me.ETIReadString(loReader, 12)
                Me.FreeText2 = Me.ETIReadString(loReader, 12)
                Me.FreeText3 = Me.ETIReadString(loReader, 12)
                Me.FIXClOrdID = Me.ETIReadString(loReader, 20)
                Dim lCounter As System.Nullable(Of Byte) = Me.ETIReadCounter8(loReader)
                ' Padding to next 8-byte boundary
                Me.ETIReadPad(loReader, 6)
                Dim i As Integer

                For i = 0 To Convert.ToInt32(lCounter) - 1
                    Dim loETILegOrd = New ETILegOrd
                    Me.LegOrds.Add(loETILegOrd)
                    loETILegOrd.LegAccount = Me.ETIReadString(loReader, 2)
                    loETILegOrd.LegPositionEffect = Me.ETIReadChar(loReader)
                    ' Padding to next 8-byte boundary
                    Me.ETIReadPad(loReader, 5)
                Next
            ' Mirrors the seven versions sharing this layout in BuildMessageBytes: version 70/71
            ' plus OrderOrigination, with 5 pad bytes after the count.
            Case 80, 81, 90, 91, 100, 101, 110
                Me.ReadRequestHeader(loReader)
                Me.OrderID = Me.ETIReadUInt64(loReader)
                Me.ClOrdID = Me.ETIReadUInt64(loReader)
                Me.OrigClOrdID = Me.ETIReadUInt64(loReader)
                Me.SecurityID = Me.ETIReadInt64(loReader)
                Me.Price = Me.ETIReadPriceType(loReader)
                Me.OrderQty = Me.ETIReadQty(loReader)
                Me.PartyIDClientID = Me.ETIReadUInt64(loReader)
                Me.PartyIDInvestmentDecisionMaker = Me.ETIReadUInt64(loReader)
                Me.ExecutingTrader = Me.ETIReadUInt64(loReader)
                Me.MarketSegmentID = Me.ETIReadInt32(loReader)
                Me.ExpireDate = Me.ETIReadLocalMktDate(loReader)
                Me.MatchInstCrossID = Me.ETIReadUInt32(loReader)
                Me.TargetPartyIDSessionID = Me.ETIReadUInt32(loReader)
                Me.PartyIDTakeUpTradingFirm = Me.ETIReadString(loReader, 5)
                Me.PartyIDOrderOriginationFirm = Me.ETIReadString(loReader, 7)
                Me.PartyIDBeneficiary = Me.ETIReadString(loReader, 9)
                Me.ApplSeqIndicator = Me.ETIReadUInt8(loReader)
                Me.ProductComplex = Me.ETIReadUInt8(loReader)
                Me.Side = Me.ETIReadUInt8(loReader)
                Me.OrdType = Me.ETIReadUInt8(loReader)
                Me.PriceValidityCheckType = Me.ETIReadUInt8(loReader)
                Me.ValueCheckTypeValue = Me.ETIReadUInt8(loReader)
                Me.OrderAttributeLiquidityProvision = Me.ETIReadUInt8(loReader)
                Me.ExecInst = Me.ETIReadUInt8(loReader)
                Me.TimeInForce = Me.ETIReadUInt8(loReader)
                Me.TradingCapacity = Me.ETIReadUInt8(loReader)
                Me.OwnershipIndicator = Me.ETIReadUInt8(loReader)
                ' OrderOrigination is read from the 80 group on, between OwnershipIndicator and
                ' the decision maker qualifier.
                Me.OrderOrigination = Me.ETIReadUInt8(loReader)
                Me.PartyIDInvestmentDecisionMakerQualifier = Me.ETIReadUInt8(loReader)
                Me.ExecutingTraderQualifier = Me.ETIReadUInt8(loReader)
                Me.PartyIDLocationID = Me.ETIReadString(loReader, 2)
                Me.CustOrderHandlingInst = Me.ETIReadString(loReader, 1)
                Me.ComplianceText = Me.ETIReadString(loReader, 20)
                Me.PartyIDPositionAccount = Me.ETIReadString(loReader, 32)
                Me.FreeText1 = Me.ETIReadString(loReader, 12)
                Me.FreeText2 = Me.ETIReadString(loReader, 12)
                Me.FreeText3 = Me.ETIReadString(loReader, 12)
                Me.FIXClOrdID = Me.ETIReadString(loReader, 20)
                Dim lCounter As System.Nullable(Of Byte) = Me.ETIReadCounter8(loReader)
                ' Padding to next 8-byte boundary
                Me.ETIReadPad(loReader, 5)
                Dim i As Integer

                For i = 0 To Convert.ToInt32(lCounter) - 1
                    Dim loETILegOrd = New ETILegOrd
                    Me.LegOrds.Add(loETILegOrd)
                    loETILegOrd.LegAccount = Me.ETIReadString(loReader, 2)
                    loETILegOrd.LegPositionEffect = Me.ETIReadChar(loReader)
                    ' Padding to next 8-byte boundary
                    Me.ETIReadPad(loReader, 5)
                Next
            ' Mirrors version 111 of BuildMessageBytes, with a 5-character
            ' PartyEndClientIdentification and no pad between the count and the legs.
            Case 111
                Me.ReadRequestHeader(loReader)
                Me.OrderID = Me.ETIReadUInt64(loReader)
                Me.ClOrdID = Me.ETIReadUInt64(loReader)
                Me.OrigClOrdID = Me.ETIReadUInt64(loReader)
                Me.SecurityID = Me.ETIReadInt64(loReader)
                Me.Price = Me.ETIReadPriceType(loReader)
                Me.OrderQty = Me.ETIReadQty(loReader)
                Me.PartyIDClientID = Me.ETIReadUInt64(loReader)
                Me.PartyIDInvestmentDecisionMaker = Me.ETIReadUInt64(loReader)
                Me.ExecutingTrader = Me.ETIReadUInt64(loReader)
                Me.MarketSegmentID = Me.ETIReadInt32(loReader)
                Me.ExpireDate = Me.ETIReadLocalMktDate(loReader)
                Me.MatchInstCrossID = Me.ETIReadUInt32(loReader)
                Me.TargetPartyIDSessionID = Me.ETIReadUInt32(loReader)
                Me.PartyIDTakeUpTradingFirm = Me.ETIReadString(loReader, 5)
                Me.PartyIDOrderOriginationFirm = Me.ETIReadString(loReader, 7)
                Me.PartyIDBeneficiary = Me.ETIReadString(loReader, 9)
                Me.ApplSeqIndicator = Me.ETIReadUInt8(loReader)
                Me.ProductComplex = Me.ETIReadUInt8(loReader)
                Me.Side = Me.ETIReadUInt8(loReader)
                Me.OrdType = Me.ETIReadUInt8(loReader)
                Me.PriceValidityCheckType = Me.ETIReadUInt8(loReader)
                Me.ValueCheckTypeValue = Me.ETIReadUInt8(loReader)
                Me.OrderAttributeLiquidityProvision = Me.ETIReadUInt8(loReader)
                Me.ExecInst = Me.ETIReadUInt8(loReader)
                Me.TimeInForce = Me.ETIReadUInt8(loReader)
                Me.TradingCapacity = Me.ETIReadUInt8(loReader)
                Me.OwnershipIndicator = Me.ETIReadUInt8(loReader)
                Me.OrderOrigination = Me.ETIReadUInt8(loReader)
                Me.PartyIDInvestmentDecisionMakerQualifier = Me.ETIReadUInt8(loReader)
                Me.ExecutingTraderQualifier = Me.ETIReadUInt8(loReader)
                Me.PartyIDLocationID = Me.ETIReadString(loReader, 2)
                Me.CustOrderHandlingInst = Me.ETIReadString(loReader, 1)
                Me.ComplianceText = Me.ETIReadString(loReader, 20)
                Me.PartyIDPositionAccount = Me.ETIReadString(loReader, 32)
                Me.FreeText1 = Me.ETIReadString(loReader, 12)
                Me.FreeText2 = Me.ETIReadString(loReader, 12)
                Me.FreeText3 = Me.ETIReadString(loReader, 12)
                Me.FIXClOrdID = Me.ETIReadString(loReader, 20)
                ' Width 5 only in version 111; later Cases read 20.
                Me.PartyEndClientIdentification = Me.ETIReadString(loReader, 5)
                ' No pad read follows in this version, so the first leg entry starts at the very
                ' next byte.
                Dim lCounter As System.Nullable(Of Byte) = Me.ETIReadCounter8(loReader)
                Dim i As Integer

                For i = 0 To Convert.ToInt32(lCounter) - 1
                    Dim loETILegOrd = New ETILegOrd
                    Me.LegOrds.Add(loETILegOrd)
                    loETILegOrd.LegAccount = Me.ETIReadString(loReader, 2)
                    loETILegOrd.LegPositionEffect = Me.ETIReadChar(loReader)
                    ' Padding to next 8-byte boundary
                    Me.ETIReadPad(loReader, 5)
                Next
            ' Mirrors version 120 of BuildMessageBytes, with PartyEndClientIdentification 20 wide
            ' and one pad byte after the count.
            Case 120
                Me.ReadRequestHeader(loReader)
                Me.OrderID = Me.ETIReadUInt64(loReader)
                Me.ClOrdID = Me.ETIReadUInt64(loReader)
                Me.OrigClOrdID = Me.ETIReadUInt64(loReader)
                Me.SecurityID = Me.ETIReadInt64(loReader)
                Me.Price = Me.ETIReadPriceType(loReader)
                Me.OrderQty = Me.ETIReadQty(loReader)
                Me.PartyIDClientID = Me.ETIReadUInt64(loReader)
                Me.PartyIDInvestmentDecisionMaker = Me.ETIReadUInt64(loReader)
                Me.ExecutingTrader = Me.ETIReadUInt64(loReader)
                Me.MarketSegmentID = Me.ETIReadInt32(loReader)
                Me.ExpireDate = Me.ETIReadLocalMktDate(loReader)
                Me.MatchInstCrossID = Me.ETIReadUInt32(loReader)
                Me.TargetPartyIDSessionID = Me.ETIReadUInt32(loReader)
                Me.PartyIDTakeUpTradingFirm = Me.ETIReadString(loReader, 5)
                Me.PartyIDOrderOriginationFirm = Me.ETIReadString(loReader, 7)
                Me.PartyIDBeneficiary = Me.ETIReadString(loReader, 9)
                Me.ApplSeqIndicator = Me.ETIReadUInt8(loReader)
                Me.ProductComplex = Me.ETIReadUInt8(loReader)
                Me.Side = Me.ETIReadUInt8(loReader)
                Me.OrdType = Me.ETIReadUInt8(loReader)
                Me.PriceValidityCheckType = Me.ETIReadUInt8(loReader)
                Me.ValueCheckTypeValue = Me.ETIReadUInt8(loReader)
                Me.OrderAttributeLiquidityProvision = Me.ETIReadUInt8(loReader)
                Me.ExecInst = Me.ETIReadUInt8(loReader)
                Me.TimeInForce = Me.ETIReadUInt8(loReader)
                Me.TradingCapacity = Me.ETIReadUInt8(loReader)
                Me.OwnershipIndicator = Me.ETIReadUInt8(loReader)
                Me.OrderOrigination = Me.ETIReadUInt8(loReader)
                Me.PartyIDInvestmentDecisionMakerQualifier = Me.ETIReadUInt8(loReader)
                Me.ExecutingTraderQualifier = Me.ETIReadUInt8(loReader)
                Me.PartyIDLocationID = Me.ETIReadString(loReader, 2)
                Me.CustOrderHandlingInst = Me.ETIReadString(loReader, 1)
                Me.ComplianceText = Me.ETIReadString(loReader, 20)
                Me.PartyIDPositionAccount = Me.ETIReadString(loReader, 32)
                Me.FreeText1 = Me.ETIReadString(loReader, 12)
                Me.FreeText2 = Me.ETIReadString(loReader, 12)
                Me.FreeText3 = Me.ETIReadString(loReader, 12)
                Me.FIXClOrdID = Me.ETIReadString(loReader, 20)
                ' Width 20 from version 120 on.
                Me.PartyEndClientIdentification = Me.ETIReadString(loReader, 20)
                Dim lCounter As System.Nullable(Of Byte) = Me.ETIReadCounter8(loReader)
                ' Padding to next 8-byte boundary
                Me.ETIReadPad(loReader, 1)
                Dim i As Integer

                For i = 0 To Convert.ToInt32(lCounter) - 1
                    Dim loETILegOrd = New ETILegOrd
                    Me.LegOrds.Add(loETILegOrd)
                    loETILegOrd.LegAccount = Me.ETIReadString(loReader, 2)
                    loETILegOrd.LegPositionEffect = Me.ETIReadChar(loReader)
                    ' Padding to next 8-byte boundary
                    Me.ETIReadPad(loReader, 5)
                Next
            ' Mirrors versions 121 and 130 of BuildMessageBytes, with
            ' SelfMatchPreventionInstruction after ApplSeqIndicator and a pad of 0 after the
            ' count.
            Case 121, 130
                Me.ReadRequestHeader(loReader)
                Me.OrderID = Me.ETIReadUInt64(loReader)
                Me.ClOrdID = Me.ETIReadUInt64(loReader)
                Me.OrigClOrdID = Me.ETIReadUInt64(loReader)
                Me.SecurityID = Me.ETIReadInt64(loReader)
                Me.Price = Me.ETIReadPriceType(loReader)
                Me.OrderQty = Me.ETIReadQty(loReader)
                Me.PartyIDClientID = Me.ETIReadUInt64(loReader)
                Me.PartyIDInvestmentDecisionMaker = Me.ETIReadUInt64(loReader)
                Me.ExecutingTrader = Me.ETIReadUInt64(loReader)
                Me.MarketSegmentID = Me.ETIReadInt32(loReader)
                Me.ExpireDate = Me.ETIReadLocalMktDate(loReader)
                Me.MatchInstCrossID = Me.ETIReadUInt32(loReader)
                Me.TargetPartyIDSessionID = Me.ETIReadUInt32(loReader)
                Me.PartyIDTakeUpTradingFirm = Me.ETIReadString(loReader, 5)
                Me.PartyIDOrderOriginationFirm = Me.ETIReadString(loReader, 7)
                Me.PartyIDBeneficiary = Me.ETIReadString(loReader, 9)
                Me.ApplSeqIndicator = Me.ETIReadUInt8(loReader)
                ' The target is a plain Byte, so the read result is unwrapped explicitly as
                ' Option Strict requires. If the reader returns a Nullable without a value,
                ' the field keeps its current value instead of storing Nothing.
                Me.SelfMatchPreventionInstruction = Me.ETIReadUInt8(loReader).GetValueOrDefault(Me.SelfMatchPreventionInstruction)
                Me.ProductComplex = Me.ETIReadUInt8(loReader)
                Me.Side = Me.ETIReadUInt8(loReader)
                Me.OrdType = Me.ETIReadUInt8(loReader)
                Me.PriceValidityCheckType = Me.ETIReadUInt8(loReader)
                Me.ValueCheckTypeValue = Me.ETIReadUInt8(loReader)
                Me.OrderAttributeLiquidityProvision = Me.ETIReadUInt8(loReader)
                Me.ExecInst = Me.ETIReadUInt8(loReader)
                Me.TimeInForce = Me.ETIReadUInt8(loReader)
                Me.TradingCapacity = Me.ETIReadUInt8(loReader)
                Me.OwnershipIndicator = Me.ETIReadUInt8(loReader)
                Me.OrderOrigination = Me.ETIReadUInt8(loReader)
                Me.PartyIDInvestmentDecisionMakerQualifier = Me.ETIReadUInt8(loReader)
                Me.ExecutingTraderQualifier = Me.ETIReadUInt8(loReader)
                Me.PartyIDLocationID = Me.ETIReadString(loReader, 2)
                Me.CustOrderHandlingInst = Me.ETIReadString(loReader, 1)
                Me.ComplianceText = Me.ETIReadString(loReader, 20)
                Me.PartyIDPositionAccount = Me.ETIReadString(loReader, 32)
                Me.FreeText1 = Me.ETIReadString(loReader, 12)
                Me.FreeText2 = Me.ETIReadString(loReader, 12)
                Me.FreeText3 = Me.ETIReadString(loReader, 12)
                Me.FIXClOrdID = Me.ETIReadString(loReader, 20)
                Me.PartyEndClientIdentification = Me.ETIReadString(loReader, 20)
                ' Only a zero-length pad follows, matching the writer, so the legs come straight
                ' after the count.
                Dim lCounter As System.Nullable(Of Byte) = Me.ETIReadCounter8(loReader)
                ' Padding to next 8-byte boundary
                Me.ETIReadPad(loReader, 0)
                Dim i As Integer

                For i = 0 To Convert.ToInt32(lCounter) - 1
                    Dim loETILegOrd = New ETILegOrd
                    Me.LegOrds.Add(loETILegOrd)
                    loETILegOrd.LegAccount = Me.ETIReadString(loReader, 2)
                    loETILegOrd.LegPositionEffect = Me.ETIReadChar(loReader)
                    ' Padding to next 8-byte boundary
                    Me.ETIReadPad(loReader, 5)
                Next
            ' Mirrors version 131 of BuildMessageBytes: FIXClOrdID is absent, so that field keeps
            ' its previous value, and 4 pad bytes follow the count.
            Case 131
                Me.ReadRequestHeader(loReader)
                Me.OrderID = Me.ETIReadUInt64(loReader)
                Me.ClOrdID = Me.ETIReadUInt64(loReader)
                Me.OrigClOrdID = Me.ETIReadUInt64(loReader)
                Me.SecurityID = Me.ETIReadInt64(loReader)
                Me.Price = Me.ETIReadPriceType(loReader)
                Me.OrderQty = Me.ETIReadQty(loReader)
                Me.PartyIDClientID = Me.ETIReadUInt64(loReader)
                Me.PartyIDInvestmentDecisionMaker = Me.ETIReadUInt64(loReader)
                Me.ExecutingTrader = Me.ETIReadUInt64(loReader)
                Me.MarketSegmentID = Me.ETIReadInt32(loReader)
                Me.ExpireDate = Me.ETIReadLocalMktDate(loReader)
                Me.MatchInstCrossID = Me.ETIReadUInt32(loReader)
                Me.TargetPartyIDSessionID = Me.ETIReadUInt32(loReader)
                Me.PartyIDTakeUpTradingFirm = Me.ETIReadString(loReader, 5)
                Me.PartyIDOrderOriginationFirm = Me.ETIReadString(loReader, 7)
                Me.PartyIDBeneficiary = Me.ETIReadString(loReader, 9)
                Me.ApplSeqIndicator = Me.ETIReadUInt8(loReader)
                ' Same unwrap as in the 121/130 Case. A Nullable without a value keeps the
                ' field's current value here.
                Me.SelfMatchPreventionInstruction = Me.ETIReadUInt8(loReader).GetValueOrDefault(Me.SelfMatchPreventionInstruction)
                Me.ProductComplex = Me.ETIReadUInt8(loReader)
                Me.Side = Me.ETIReadUInt8(loReader)
                Me.OrdType = Me.ETIReadUInt8(loReader)
                Me.PriceValidityCheckType = Me.ETIReadUInt8(loReader)
                Me.ValueCheckTypeValue = Me.ETIReadUInt8(loReader)
                Me.OrderAttributeLiquidityProvision = Me.ETIReadUInt8(loReader)
                Me.ExecInst = Me.ETIReadUInt8(loReader)
                Me.TimeInForce = Me.ETIReadUInt8(loReader)
                Me.TradingCapacity = Me.ETIReadUInt8(loReader)
                Me.OwnershipIndicator = Me.ETIReadUInt8(loReader)
                Me.OrderOrigination = Me.ETIReadUInt8(loReader)
                Me.PartyIDInvestmentDecisionMakerQualifier = Me.ETIReadUInt8(loReader)
                Me.ExecutingTraderQualifier = Me.ETIReadUInt8(loReader)
                Me.PartyIDLocationID = Me.ETIReadString(loReader, 2)
                Me.CustOrderHandlingInst = Me.ETIReadString(loReader, 1)
                Me.ComplianceText = Me.ETIReadString(loReader, 20)
                Me.PartyIDPositionAccount = Me.ETIReadString(loReader, 32)
                Me.FreeText1 = Me.ETIReadString(loReader, 12)
                Me.FreeText2 = Me.ETIReadString(loReader, 12)
                Me.FreeText3 = Me.ETIReadString(loReader, 12)
                ' Read directly after FreeText3, since this version carries no FIXClOrdID.
                Me.PartyEndClientIdentification = Me.ETIReadString(loReader, 20)
                Dim lCounter As System.Nullable(Of Byte) = Me.ETIReadCounter8(loReader)
                ' Padding to next 8-byte boundary
                Me.ETIReadPad(loReader, 4)
                Dim i As Integer

                For i = 0 To Convert.ToInt32(lCounter) - 1
                    Dim loETILegOrd = New ETILegOrd
                    Me.LegOrds.Add(loETILegOrd)
                    loETILegOrd.LegAccount = Me.ETIReadString(loReader, 2)
                    loETILegOrd.LegPositionEffect = Me.ETIReadChar(loReader)
                    ' Padding to next 8-byte boundary
                    Me.ETIReadPad(loReader, 5)
                Next
            ' Mirrors version 140 of BuildMessageBytes, the only layout with
            ' CrossMatchInstruction, followed by FIXClOrdID, PartyEndClientIdentification and 7
            ' pad bytes after the count.
            Case 140
                Me.ReadRequestHeader(loReader)
                Me.OrderID = Me.ETIReadUInt64(loReader)
                Me.ClOrdID = Me.ETIReadUInt64(loReader)
                Me.OrigClOrdID = Me.ETIReadUInt64(loReader)
                Me.SecurityID = Me.ETIReadInt64(loReader)
                Me.Price = Me.ETIReadPriceType(loReader)
                Me.OrderQty = Me.ETIReadQty(loReader)
                Me.PartyIDClientID = Me.ETIReadUInt64(loReader)
                Me.PartyIDInvestmentDecisionMaker = Me.ETIReadUInt64(loReader)
                Me.ExecutingTrader = Me.ETIReadUInt64(loReader)
                Me.MarketSegmentID = Me.ETIReadInt32(loReader)
                Me.ExpireDate = Me.ETIReadLocalMktDate(loReader)
                Me.MatchInstCrossID = Me.ETIReadUInt32(loReader)
                Me.TargetPartyIDSessionID = Me.ETIReadUInt32(loReader)
                Me.PartyIDTakeUpTradingFirm = Me.ETIReadString(loReader, 5)
                Me.PartyIDOrderOriginationFirm = Me.ETIReadString(loReader, 7)
                Me.PartyIDBeneficiary = Me.ETIReadString(loReader, 9)
                Me.ApplSeqIndicator = Me.ETIReadUInt8(loReader)
                ' Same unwrap as in the 121/130 Case. CrossMatchInstruction, read
                ' next, stays nullable.
                Me.SelfMatchPreventionInstruction = Me.ETIReadUInt8(loReader).GetValueOrDefault(Me.SelfMatchPreventionInstruction)
                Me.CrossMatchInstruction = Me.ETIReadUInt8(loReader)
                Me.ProductComplex = Me.ETIReadUInt8(loReader)
                Me.Side = Me.ETIReadUInt8(loReader)
                Me.OrdType = Me.ETIReadUInt8(loReader)
                Me.PriceValidityCheckType = Me.ETIReadUInt8(loReader)
                Me.ValueCheckTypeValue = Me.ETIReadUInt8(loReader)
                Me.OrderAttributeLiquidityProvision = Me.ETIReadUInt8(loReader)
                Me.ExecInst = Me.ETIReadUInt8(loReader)
                Me.TimeInForce = Me.ETIReadUInt8(loReader)
                Me.TradingCapacity = Me.ETIReadUInt8(loReader)
                Me.OwnershipIndicator = Me.ETIReadUInt8(loReader)
                Me.OrderOrigination = Me.ETIReadUInt8(loReader)
                Me.PartyIDInvestmentDecisionMakerQualifier = Me.ETIReadUInt8(loReader)
                Me.ExecutingTraderQualifier = Me.ETIReadUInt8(loReader)
                Me.PartyIDLocationID = Me.ETIReadString(loReader, 2)
                Me.CustOrderHandlingInst = Me.ETIReadString(loReader, 1)
                Me.ComplianceText = Me.ETIReadString(loReader, 20)
                Me.PartyIDPositionAccount = Me.ETIReadString(loReader, 32)
                Me.FreeText1 = Me.ETIReadString(loReader, 12)
                Me.FreeText2 = Me.ETIReadString(loReader, 12)
                Me.FreeText3 = Me.ETIReadString(loReader, 12)
                Me.FIXClOrdID = Me.ETIReadString(loReader, 20)
                Me.PartyEndClientIdentification = Me.ETIReadString(loReader, 20)
                ' Seven pad bytes follow this count in version 140, matching the writer.
                Dim lCounter As System.Nullable(Of Byte) = Me.ETIReadCounter8(loReader)
                ' Padding to next 8-byte boundary
                Me.ETIReadPad(loReader, 7)
                Dim i As Integer

                For i = 0 To Convert.ToInt32(lCounter) - 1
                    Dim loETILegOrd = New ETILegOrd
                    Me.LegOrds.Add(loETILegOrd)
                    loETILegOrd.LegAccount = Me.ETIReadString(loReader, 2)
                    loETILegOrd.LegPositionEffect = Me.ETIReadChar(loReader)
                    ' Padding to next 8-byte boundary
                    Me.ETIReadPad(loReader, 5)
                Next
        End Select
    End Sub

    '''<summary>
    ''' Liefert den Inhalt der Nachricht als XML-Daten.
    '''</summary>
    Protected Overrides Function BuildMessageXML() As String
        ' The XML is built for tracing only and is independent of the binary layout. Every field
        ' appears whatever MessageVersion is.
        Dim loXMLDocument As New Xml.XmlDocument
        ' The root element is named after MessageType, in no namespace.
        Dim loData As Xml.XmlNode = loXMLDocument.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")

        ' Appending the root makes it the document element before any attributes or children are
        ' added to it.
        loXMLDocument.AppendChild(loData)

        ' Request header attributes go on the same root element first, ahead of the message
        ' fields.
        Me.TraceRequestHeader(loData)
        ' Every field is passed as it stands, Nullable or Nothing included, in a fixed order that
        ' differs from the wire order. Fields the current version does not carry show whatever
        ' they held, Nothing after InitMessageData.
        XMLUtil.SaveAttribute(loData, "OrderID", Me.OrderID)
        XMLUtil.SaveAttribute(loData, "ClOrdID", Me.ClOrdID)
        XMLUtil.SaveAttribute(loData, "OrigClOrdID", Me.OrigClOrdID)
        XMLUtil.SaveAttribute(loData, "SecurityID", Me.SecurityID)
        XMLUtil.SaveAttribute(loData, "Price", Me.Price)
        XMLUtil.SaveAttribute(loData, "MarketSegmentID", Me.MarketSegmentID)
        XMLUtil.SaveAttribute(loData, "OrderQty", Me.OrderQty)
        XMLUtil.SaveAttribute(loData, "ExpireDate", Me.ExpireDate)
        XMLUtil.SaveAttribute(loData, "MatchInstCrossID", Me.MatchInstCrossID)
        XMLUtil.SaveAttribute(loData, "TargetPartyIDSessionID", Me.TargetPartyIDSessionID)
        ' RegulatoryID and RegulatoryText are filled by parsing only for version 2, and
        ' ComplianceID only for versions 25 to 50, yet all three are traced for every version.
        XMLUtil.SaveAttribute(loData, "RegulatoryID", Me.RegulatoryID)
        XMLUtil.SaveAttribute(loData, "ComplianceID", Me.ComplianceID)
        XMLUtil.SaveAttribute(loData, "PartyIDClientID", Me.PartyIDClientID)
        XMLUtil.SaveAttribute(loData, "PartyIDInvestmentDecisionMaker", Me.PartyIDInvestmentDecisionMaker)
        XMLUtil.SaveAttribute(loData, "ExecutingTrader", Me.ExecutingTrader)
        XMLUtil.SaveAttribute(loData, "PartyIDTakeUpTradingFirm", Me.PartyIDTakeUpTradingFirm)
        XMLUtil.SaveAttribute(loData, "PartyIDOrderOriginationFirm", Me.PartyIDOrderOriginationFirm)
        XMLUtil.SaveAttribute(loData, "PartyIDBeneficiary", Me.PartyIDBeneficiary)
        XMLUtil.SaveAttribute(loData, "ApplSeqIndicator", Me.ApplSeqIndicator)
        ' This non-nullable field always passes a value, so its attribute shows 100 even for
        ' versions that never carry it, unless a caller or parser changed it.
        XMLUtil.SaveAttribute(loData, "SelfMatchPreventionInstruction", Me.SelfMatchPreventionInstruction)
        ' Only version 140 fills this field from the wire, but it is traced for every version.
        XMLUtil.SaveAttribute(loData, "CrossMatchInstruction", Me.CrossMatchInstruction)
        XMLUtil.SaveAttribute(loData, "ProductComplex", Me.ProductComplex)
        XMLUtil.SaveAttribute(loData, "Side", Me.Side)
        XMLUtil.SaveAttribute(loData, "OrdType", Me.OrdType)
        XMLUtil.SaveAttribute(loData, "PriceValidityCheckType", Me.PriceValidityCheckType)
        XMLUtil.SaveAttribute(loData, "ValueCheckTypeValue", Me.ValueCheckTypeValue)
        XMLUtil.SaveAttribute(loData, "OrderAttributeLiquidityProvision", Me.OrderAttributeLiquidityProvision)
        XMLUtil.SaveAttribute(loData, "ExecInst", Me.ExecInst)
        XMLUtil.SaveAttribute(loData, "TimeInForce", Me.TimeInForce)
        XMLUtil.SaveAttribute(loData, "TradingCapacity", Me.TradingCapacity)
        XMLUtil.SaveAttribute(loData, "PartyIDLocationID", Me.PartyIDLocationID)
        XMLUtil.SaveAttribute(loData, "OwnershipIndicator", Me.OwnershipIndicator)
        XMLUtil.SaveAttribute(loData, "OrderOrigination", Me.OrderOrigination)
        XMLUtil.SaveAttribute(loData, "PartyIDInvestmentDecisionMakerQualifier", Me.PartyIDInvestmentDecisionMakerQualifier)
        XMLUtil.SaveAttribute(loData, "ExecutingTraderQualifier", Me.ExecutingTraderQualifier)
        XMLUtil.SaveAttribute(loData, "CustOrderHandlingInst", Me.CustOrderHandlingInst)
        ' RegulatoryText and ComplianceText are both traced, although any one version carries at
        ' most one of them.
        XMLUtil.SaveAttribute(loData, "RegulatoryText", Me.RegulatoryText)
        XMLUtil.SaveAttribute(loData, "ComplianceText", Me.ComplianceText)
        XMLUtil.SaveAttribute(loData, "PartyIDPositionAccount", Me.PartyIDPositionAccount)
        XMLUtil.SaveAttribute(loData, "FreeText1", Me.FreeText1)
        XMLUtil.SaveAttribute(loData, "FreeText2", Me.FreeText2)
        XMLUtil.SaveAttribute(loData, "FreeText3", Me.FreeText3)
        XMLUtil.SaveAttribute(loData, "FIXClOrdID", Me.FIXClOrdID)
        XMLUtil.SaveAttribute(loData, "PartyEndClientIdentification", Me.PartyEndClientIdentification)
        ' Variable length list
        Dim loETILegOrd As ETILegOrd

        ' Each leg becomes its own LegOrd child element, in list order, after all attributes of
        ' the root. An empty list adds no children.
        For Each loETILegOrd In LegOrds
            ' Child elements are created in the same empty namespace as the root.
            Dim loData1 As Xml.XmlNode = loXMLDocument.CreateNode(Xml.XmlNodeType.Element, "LegOrd", "")
            loData.AppendChild(loData1)
            XMLUtil.SaveAttribute(loData1, "LegAccount", loETILegOrd.LegAccount)
            ' The character is passed to SaveAttribute unchanged, with no conversion here.
            XMLUtil.SaveAttribute(loData1, "LegPositionEffect", loETILegOrd.LegPositionEffect)
        Next

        ' Only the root element's markup is returned. No XML declaration was added to the
        ' document, so none appears.
        Return loData.OuterXml
    End Function

    '''<inheritdoc/> 
    Public Overrides ReadOnly Property UsesMsgSeqNum As Boolean
        Get
            ' The answer is the same for every instance and every MessageVersion.
            Return True
        End Get
    End Property
End Class
