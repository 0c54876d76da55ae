' Holds the fields of a single new-order request and converts them between object form, a
' fixed-layout binary record and an XML trace string. The byte layout depends on MessageVersion:
' BuildMessageBytes writes and ParseMessageBytes reads the same ordered field list for each
' version, so the two Select Case blocks must always match branch for branch. Every field is a
' nullable or a String so that "not set" can be told apart from zero, and InitMessageData puts all
' of them back into that state. BuildMessageXML ignores the version and traces every field,
' including ones the current version's layout never carries.
Imports System.Xml
Imports System.IO
Imports System.Text

<CLSCompliant(False)> _
Public Class MsgEurexETINewOrderSingle
  Inherits MsgEurexETIBase

  ''' <summary>
  ''' Price and StopPx are kept as Double? here and handed to the price-type writer and reader for
  ''' their wire form; OrderQty goes through the separate quantity writer and reader rather than the
  ''' price ones.
  ''' </summary>
  Public Price As Double?
  Public StopPx As Double?
  ''' <summary>
  ''' ClOrdID is written as a UInt64 in every version branch, always in the numeric area before the
  ''' fixed-width strings.
  ''' </summary>
  Public ClOrdID As ULong?
  Public OrderQty As Double?
  ''' <summary>
  ''' ExpireDate is a UInteger that goes through the LocalMktDate writer and reader rather than the
  ''' plain UInt32 ones, so its wire handling can differ from SimpleSecurityID's.
  ''' </summary>
  Public ExpireDate As UInteger?
  Public MarketSegmentID As Integer?
  Public SimpleSecurityID As UInteger?
  ''' <summary>
  ''' MatchInstCrossID is part of the layout only from version 30 onward; in versions 1, 2 and 25 it
  ''' is neither written nor read.
  ''' </summary>
  Public MatchInstCrossID As UInteger?
  ''' <summary>
  ''' These three party strings are written at fixed widths of 5, then 3 or 7, then 9; the middle
  ''' one is 3 wide only in version 1 and 7 wide in every later branch.
  ''' </summary>
  Public PartyIDTakeUpTradingFirm As String
  Public PartyIDOrderOriginationFirm As String
  Public PartyIDBeneficiary As String
  ''' <summary>
  ''' The single-byte codes from here to TradingCapacity appear in every version, but from version
  ''' 60 three extra byte fields are inserted between PriceValidityCheckType and TimeInForce.
  ''' </summary>
  Public ApplSeqIndicator As Byte?
  Public Side As Byte?
  Public OrdType As Byte?
  Public PriceValidityCheckType As Byte?
  Public TimeInForce As Byte?
  Public ExecInst As Byte?
  Public TradingSessionSubID As Byte?
  Public TradingCapacity As Byte?
  ''' <summary>
  ''' OrderOrigination exists on the wire only in the 80/81/90/91/100 layout, where it sits right
  ''' after TradingCapacity.
  ''' </summary>
  Public OrderOrigination As Byte?

  ''' <summary>
  ''' Account is a 2-wide string in every version and PositionEffect is a single Char, written
  ''' through the char helper rather than as a 1-wide string.
  ''' </summary>
  Public Account As String
  Public PositionEffect As Char?
  ''' <summary>
  ''' RegulatoryText is carried only by versions 1 and 2; from version 25 the same 20-wide slot
  ''' holds ComplianceText instead.
  ''' </summary>
  Public RegulatoryText As String
  Public ComplianceText As String
  ''' <summary>
  ''' The three free-text fields are 12 wide each and are written in this order in every version
  ''' branch.
  ''' </summary>
  Public FreeText1 As String
  Public FreeText2 As String
  Public FreeText3 As String

  ''' <summary>
  ''' RegulatoryID is part of the version 2 layout only, as a UInt32 after SimpleSecurityID;
  ''' ComplianceID is a UInt64 after ClOrdID in versions 25, 30, 40 and 50 and is dropped again from
  ''' version 60.
  ''' </summary>
  Public RegulatoryID As UInteger?
  Public ComplianceID As ULong?

  ''' <summary>
  ''' PartyIDLocationID (2 wide) and CustOrderHandlingInst (1 wide) join the layout in version 2;
  ''' PartyIDPositionAccount joins in version 25 at 20 wide and grows to 32 wide from version 40.
  ''' </summary>
  Public PartyIDLocationID As String
  Public CustOrderHandlingInst As String
  Public PartyIDPositionAccount As String
  ''' <summary>
  ''' These three UInt64 identifiers and the byte fields after them belong only to the version 60
  ''' and later layouts.
  ''' </summary>
  Public PartyIDClientID As ULong?
  Public PartyIDInvestmentDecisionMaker As ULong?
  Public ExecutingTrader As ULong?
  Public ValueCheckTypeValue As Byte?
  Public OrderAttributeLiquidityProvision As Byte?
  Public OrderAttributeRiskReduction As Byte?
  Public PartyIDInvestmentDecisionMakerQualifier As Byte?
  Public ExecutingTraderQualifier As Byte?

  ''' <summary>
  ''' FIXClOrdID is a 20-wide string at the very end of the version 60 and later layouts, after
  ''' FreeText3 and before any padding.
  ''' </summary>
  Public FIXClOrdID As String

  ''' <summary>
  ''' Creates an empty message of this type and category; the version-less base constructor is used,
  ''' so the layout chosen later depends on whatever MessageVersion the base then holds.
  ''' </summary>
  Public Sub New()
    MyBase.New(MessageType.EurexETINewOrderSingle, MessageCategory.Order)
  End Sub

  ''' <summary>
  ''' Creates a message for a given layout version together with raw bytes; the version passed here
  ''' is what the Select Case in ParseMessageBytes and BuildMessageBytes later switches on.
  ''' </summary>
  Public Sub New(piMessageVersion As Short, pbData() As Byte)
    MyBase.New(MessageType.EurexETINewOrderSingle, MessageCategory.Order, piMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Resets every field to "no value": New T? gives a Nullable whose HasValue is False, and the
  ''' strings become Nothing. The base reset runs first so its own state is cleared before this
  ''' class's fields are touched. Any field added to the class needs a line here as well, or it
  ''' keeps its old value across a reset.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    MyBase.initMessageData()
    Me.Price = New Double?
    Me.StopPx = New Double?
    Me.ClOrdID = New ULong?
    Me.OrderQty = New Double?
    Me.ExpireDate = New UInteger?
    Me.MarketSegmentID = New Integer?
    Me.SimpleSecurityID = New UInteger?
    Me.MatchInstCrossID = New UInteger?
    Me.PartyIDTakeUpTradingFirm = Nothing
    Me.PartyIDOrderOriginationFirm = Nothing
    Me.PartyIDBeneficiary = Nothing
    Me.ApplSeqIndicator = New Byte?
    Me.Side = New Byte?
    Me.OrdType = New Byte?
    Me.PriceValidityCheckType = New Byte?
    Me.TimeInForce = New Byte?
    Me.ExecInst = New Byte?
    Me.TradingSessionSubID = New Byte?
    Me.TradingCapacity = New Byte?
    Me.OrderOrigination = New Byte?
    Me.Account = Nothing
    Me.PositionEffect = New Char?
    Me.RegulatoryText = Nothing
    Me.ComplianceText = Nothing
    Me.FreeText1 = Nothing
    Me.FreeText2 = Nothing
    Me.FreeText3 = Nothing

    Me.RegulatoryID = New UInteger?
    Me.ComplianceID = New ULong?

    Me.PartyIDLocationID = Nothing
    Me.CustOrderHandlingInst = Nothing
    Me.PartyIDPositionAccount = Nothing
    Me.PartyIDClientID = New ULong?
    Me.PartyIDInvestmentDecisionMaker = New ULong?
    Me.ExecutingTrader = New ULong?
    Me.ValueCheckTypeValue = New Byte?
    Me.OrderAttributeLiquidityProvision = New Byte?
    Me.OrderAttributeRiskReduction = New Byte?
    Me.PartyIDInvestmentDecisionMakerQualifier = New Byte?
    Me.ExecutingTraderQualifier = New Byte?

    Me.FIXClOrdID = Nothing

  End Sub

  ''' <summary>
  ''' Serialises the fields into a byte array in the layout of the current MessageVersion. Each
  ''' ETIWrite helper appends to the same BinaryWriter in call order, so the byte offset of every
  ''' field is fixed purely by the order and width of the calls before it. Strings take an explicit
  ''' width, and trailing ETIWritePad calls add filler bytes after the last field.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim poMemoryStream As New MemoryStream
    ' The writer is built with UTF-8 encoding, which applies to any text the helpers pass through
    ' the writer's own string or char methods.
    Dim poBinaryWriter As New BinaryWriter(poMemoryStream, Encoding.UTF8)

    ' Versions that share a wire layout are grouped into one Case (40 and 50, 60 and 61, 70 and
    ' 71, and 80 through 100). There is no Case Else, so an unlisted version writes nothing and
    ' the method returns an empty array.
    Select Case Me.MessageVersion
      Case 1
        ' The request header always goes first in every branch, before any body field.
        WriteRequestHeader(poBinaryWriter)
        ETIWritePriceType(poBinaryWriter, Price)
        ETIWritePriceType(poBinaryWriter, Me.StopPx)
        ETIWriteUInt64(poBinaryWriter, Me.ClOrdID)
        ETIWriteQty(poBinaryWriter, Me.OrderQty)
        ETIWriteLocalMktdate(poBinaryWriter, Me.ExpireDate)
        ETIWriteInt32(poBinaryWriter, Me.MarketSegmentID)
        ETIWriteUInt32(poBinaryWriter, Me.SimpleSecurityID)
        ' The width argument is the field size in the layout; for example, a longer
        ' PartyIDTakeUpTradingFirm value still occupies the 5-wide slot here.
        ETIWriteString(poBinaryWriter, Me.PartyIDTakeUpTradingFirm, 5)
        ETIWriteString(poBinaryWriter, Me.PartyIDOrderOriginationFirm, 3)
        ETIWriteString(poBinaryWriter, Me.PartyIDBeneficiary, 9)
        ETIWriteUInt8(poBinaryWriter, Me.ApplSeqIndicator)
        ETIWriteUInt8(poBinaryWriter, Me.Side)
        ETIWriteUInt8(poBinaryWriter, Me.OrdType)
        ETIWriteUInt8(poBinaryWriter, Me.PriceValidityCheckType)
        ETIWriteUInt8(poBinaryWriter, Me.TimeInForce)
        ETIWriteUInt8(poBinaryWriter, Me.ExecInst)
        ETIWriteUInt8(poBinaryWriter, Me.TradingSessionSubID)
        ETIWriteUInt8(poBinaryWriter, Me.TradingCapacity)
        ' Account and PositionEffect come after the eight single-byte codes in every version, and
        ' version 1 has no location or handling-instruction fields between them and
        ' RegulatoryText.
        ETIWriteString(poBinaryWriter, Me.Account, 2)
        ETIWriteChar(poBinaryWriter, Me.PositionEffect)
        ETIWriteString(poBinaryWriter, Me.RegulatoryText, 20)
        ETIWriteString(poBinaryWriter, Me.FreeText1, 12)
        ETIWriteString(poBinaryWriter, Me.FreeText2, 12)
        ETIWriteString(poBinaryWriter, Me.FreeText3, 12)
        ' Version 1 ends with 4 pad bytes after the three free-text fields.
        ETIWritePad(poBinaryWriter, 4)
      Case 2
        WriteRequestHeader(poBinaryWriter)
        ETIWritePriceType(poBinaryWriter, Price)
        ETIWritePriceType(poBinaryWriter, Me.StopPx)
        ETIWriteUInt64(poBinaryWriter, Me.ClOrdID)
        ETIWriteQty(poBinaryWriter, Me.OrderQty)
        ETIWriteLocalMktdate(poBinaryWriter, Me.ExpireDate)
        ETIWriteInt32(poBinaryWriter, Me.MarketSegmentID)
        ETIWriteUInt32(poBinaryWriter, Me.SimpleSecurityID)
        ' Version 2 is the only branch that writes RegulatoryID, placing it between
        ' SimpleSecurityID and the party strings.
        ETIWriteUInt32(poBinaryWriter, Me.RegulatoryID)
        ETIWriteString(poBinaryWriter, Me.PartyIDTakeUpTradingFirm, 5)
        ' From version 2 the order-origination-firm slot is 7 wide instead of 3, so every later
        ' field shifts 4 positions compared with version 1.
        ETIWriteString(poBinaryWriter, Me.PartyIDOrderOriginationFirm, 7)
        ETIWriteString(poBinaryWriter, Me.PartyIDBeneficiary, 9)
        ETIWriteUInt8(poBinaryWriter, Me.ApplSeqIndicator)
        ETIWriteUInt8(poBinaryWriter, Me.Side)
        ETIWriteUInt8(poBinaryWriter, Me.OrdType)
        ETIWriteUInt8(poBinaryWriter, Me.PriceValidityCheckType)
        ETIWriteUInt8(poBinaryWriter, Me.TimeInForce)
        ETIWriteUInt8(poBinaryWriter, Me.ExecInst)
        ETIWriteUInt8(poBinaryWriter, Me.TradingSessionSubID)
        ETIWriteUInt8(poBinaryWriter, Me.TradingCapacity)
        ETIWriteString(poBinaryWriter, Me.Account, 2)
        ETIWriteChar(poBinaryWriter, Me.PositionEffect)
        ' Version 2 inserts the 2-wide location ID and 1-wide handling instruction between
        ' PositionEffect and RegulatoryText, and its trailing pad drops from 4 to 1.
        ETIWriteString(poBinaryWriter, Me.PartyIDLocationID, 2)
        ETIWriteString(poBinaryWriter, Me.CustOrderHandlingInst, 1)
        ETIWriteString(poBinaryWriter, Me.RegulatoryText, 20)
        ETIWriteString(poBinaryWriter, Me.FreeText1, 12)
        ETIWriteString(poBinaryWriter, Me.FreeText2, 12)
        ETIWriteString(poBinaryWriter, Me.FreeText3, 12)
        ETIWritePad(poBinaryWriter, 1)
      Case 25
        WriteRequestHeader(poBinaryWriter)
        ETIWritePriceType(poBinaryWriter, Price)
        ETIWritePriceType(poBinaryWriter, Me.StopPx)
        ETIWriteUInt64(poBinaryWriter, Me.ClOrdID)
        ' From version 25, ComplianceID takes its place directly after ClOrdID and RegulatoryID is
        ' no longer written.
        ETIWriteUInt64(poBinaryWriter, Me.ComplianceID)
        ETIWriteQty(poBinaryWriter, Me.OrderQty)
        ETIWriteLocalMktdate(poBinaryWriter, Me.ExpireDate)
        ETIWriteInt32(poBinaryWriter, Me.MarketSegmentID)
        ETIWriteUInt32(poBinaryWriter, Me.SimpleSecurityID)
        ETIWriteString(poBinaryWriter, Me.PartyIDTakeUpTradingFirm, 5)
        ETIWriteString(poBinaryWriter, Me.PartyIDOrderOriginationFirm, 7)
        ETIWriteString(poBinaryWriter, Me.PartyIDBeneficiary, 9)
        ETIWriteUInt8(poBinaryWriter, Me.ApplSeqIndicator)
        ETIWriteUInt8(poBinaryWriter, Me.Side)
        ETIWriteUInt8(poBinaryWriter, Me.OrdType)
        ETIWriteUInt8(poBinaryWriter, Me.PriceValidityCheckType)
        ETIWriteUInt8(poBinaryWriter, Me.TimeInForce)
        ETIWriteUInt8(poBinaryWriter, Me.ExecInst)
        ETIWriteUInt8(poBinaryWriter, Me.TradingSessionSubID)
        ETIWriteUInt8(poBinaryWriter, Me.TradingCapacity)
        ETIWriteString(poBinaryWriter, Me.Account, 2)
        ' Version 25 puts the 20-wide position account between Account and PositionEffect.
        ETIWriteString(poBinaryWriter, Me.PartyIDPositionAccount, 20)
        ETIWriteChar(poBinaryWriter, Me.PositionEffect)
        ETIWriteString(poBinaryWriter, Me.PartyIDLocationID, 2)
        ETIWriteString(poBinaryWriter, Me.CustOrderHandlingInst, 1)
        ' ComplianceText fills the 20-wide slot that RegulatoryText used in versions 1 and 2.
        ETIWriteString(poBinaryWriter, Me.ComplianceText, 20)
        ETIWriteString(poBinaryWriter, Me.FreeText1, 12)
        ETIWriteString(poBinaryWriter, Me.FreeText2, 12)
        ETIWriteString(poBinaryWriter, Me.FreeText3, 12)
        ETIWritePad(poBinaryWriter, 1)
      Case 30
        WriteRequestHeader(poBinaryWriter)
        ETIWritePriceType(poBinaryWriter, Price)
        ETIWritePriceType(poBinaryWriter, Me.StopPx)
        ETIWriteUInt64(poBinaryWriter, Me.ClOrdID)
        ETIWriteUInt64(poBinaryWriter, Me.ComplianceID)
        ETIWriteQty(poBinaryWriter, Me.OrderQty)
        ETIWriteLocalMktdate(poBinaryWriter, Me.ExpireDate)
        ETIWriteInt32(poBinaryWriter, Me.MarketSegmentID)
        ETIWriteUInt32(poBinaryWriter, Me.SimpleSecurityID)
        ' Version 30 adds MatchInstCrossID after SimpleSecurityID; otherwise its field list is the
        ' same as version 25.
        ETIWriteUInt32(poBinaryWriter, Me.MatchInstCrossID)
        ETIWriteString(poBinaryWriter, Me.PartyIDTakeUpTradingFirm, 5)
        ETIWriteString(poBinaryWriter, Me.PartyIDOrderOriginationFirm, 7)
        ETIWriteString(poBinaryWriter, Me.PartyIDBeneficiary, 9)
        ETIWriteUInt8(poBinaryWriter, Me.ApplSeqIndicator)
        ETIWriteUInt8(poBinaryWriter, Me.Side)
        ETIWriteUInt8(poBinaryWriter, Me.OrdType)
        ETIWriteUInt8(poBinaryWriter, Me.PriceValidityCheckType)
        ETIWriteUInt8(poBinaryWriter, Me.TimeInForce)
        ETIWriteUInt8(poBinaryWriter, Me.ExecInst)
        ETIWriteUInt8(poBinaryWriter, Me.TradingSessionSubID)
        ETIWriteUInt8(poBinaryWriter, Me.TradingCapacity)
        ETIWriteString(poBinaryWriter, Me.Account, 2)
        ETIWriteString(poBinaryWriter, Me.PartyIDPositionAccount, 20)
        ETIWriteChar(poBinaryWriter, Me.PositionEffect)
        ETIWriteString(poBinaryWriter, Me.PartyIDLocationID, 2)
        ETIWriteString(poBinaryWriter, Me.CustOrderHandlingInst, 1)
        ETIWriteString(poBinaryWriter, Me.ComplianceText, 20)
        ETIWriteString(poBinaryWriter, Me.FreeText1, 12)
        ETIWriteString(poBinaryWriter, Me.FreeText2, 12)
        ETIWriteString(poBinaryWriter, Me.FreeText3, 12)
        ' Version 30's trailing pad is 5, compared with 1 in version 25.
        ETIWritePad(poBinaryWriter, 5)

      Case 40, 50
        WriteRequestHeader(poBinaryWriter)
        ETIWritePriceType(poBinaryWriter, Price)
        ETIWritePriceType(poBinaryWriter, Me.StopPx)
        ETIWriteUInt64(poBinaryWriter, Me.ClOrdID)
        ETIWriteUInt64(poBinaryWriter, Me.ComplianceID)
        ETIWriteQty(poBinaryWriter, Me.OrderQty)
        ETIWriteLocalMktdate(poBinaryWriter, Me.ExpireDate)
        ETIWriteInt32(poBinaryWriter, Me.MarketSegmentID)
        ETIWriteUInt32(poBinaryWriter, Me.SimpleSecurityID)
        ETIWriteUInt32(poBinaryWriter, Me.MatchInstCrossID)
        ETIWriteString(poBinaryWriter, Me.PartyIDTakeUpTradingFirm, 5)
        ETIWriteString(poBinaryWriter, Me.PartyIDOrderOriginationFirm, 7)
        ETIWriteString(poBinaryWriter, Me.PartyIDBeneficiary, 9)
        ETIWriteUInt8(poBinaryWriter, Me.ApplSeqIndicator)
        ETIWriteUInt8(poBinaryWriter, Me.Side)
        ETIWriteUInt8(poBinaryWriter, Me.OrdType)
        ETIWriteUInt8(poBinaryWriter, Me.PriceValidityCheckType)
        ETIWriteUInt8(poBinaryWriter, Me.TimeInForce)
        ETIWriteUInt8(poBinaryWriter, Me.ExecInst)
        ETIWriteUInt8(poBinaryWriter, Me.TradingSessionSubID)
        ETIWriteUInt8(poBinaryWriter, Me.TradingCapacity)
        ETIWriteString(poBinaryWriter, Me.Account, 2)
        ' Versions 40 and 50 widen the position account from 20 to 32 and bring the pad back from
        ' 5 to 1; the fields before it are unchanged from version 30.
        ETIWriteString(poBinaryWriter, Me.PartyIDPositionAccount, 32)
        ETIWriteChar(poBinaryWriter, Me.PositionEffect)
        ETIWriteString(poBinaryWriter, Me.PartyIDLocationID, 2)
        ETIWriteString(poBinaryWriter, Me.CustOrderHandlingInst, 1)
        ETIWriteString(poBinaryWriter, Me.ComplianceText, 20)
        ETIWriteString(poBinaryWriter, Me.FreeText1, 12)
        ETIWriteString(poBinaryWriter, Me.FreeText2, 12)
        ETIWriteString(poBinaryWriter, Me.FreeText3, 12)
        ETIWritePad(poBinaryWriter, 1)

      Case 60, 61
        WriteRequestHeader(poBinaryWriter)
        ETIWritePriceType(poBinaryWriter, Price)
        ETIWritePriceType(poBinaryWriter, Me.StopPx)
        ETIWriteUInt64(poBinaryWriter, Me.ClOrdID)
        ' From versions 60 and 61 these three UInt64 identifiers follow ClOrdID where ComplianceID
        ' used to be, and ComplianceID is no longer written.
        ETIWriteUInt64(poBinaryWriter, Me.PartyIDClientID)
        ETIWriteUInt64(poBinaryWriter, Me.PartyIDInvestmentDecisionMaker)
        ETIWriteUInt64(poBinaryWriter, Me.ExecutingTrader)
        ETIWriteQty(poBinaryWriter, Me.OrderQty)
        ETIWriteLocalMktdate(poBinaryWriter, Me.ExpireDate)
        ETIWriteInt32(poBinaryWriter, Me.MarketSegmentID)
        ETIWriteUInt32(poBinaryWriter, Me.SimpleSecurityID)
        ETIWriteUInt32(poBinaryWriter, Me.MatchInstCrossID)
        ETIWriteString(poBinaryWriter, Me.PartyIDTakeUpTradingFirm, 5)
        ETIWriteString(poBinaryWriter, Me.PartyIDOrderOriginationFirm, 7)
        ETIWriteString(poBinaryWriter, Me.PartyIDBeneficiary, 9)
        ETIWriteUInt8(poBinaryWriter, Me.ApplSeqIndicator)
        ETIWriteUInt8(poBinaryWriter, Me.Side)
        ETIWriteUInt8(poBinaryWriter, Me.OrdType)
        ETIWriteUInt8(poBinaryWriter, Me.PriceValidityCheckType)
        ' Three new byte fields sit between PriceValidityCheckType and TimeInForce, so TimeInForce
        ' and everything after it move compared with version 50.
        ETIWriteUInt8(poBinaryWriter, Me.ValueCheckTypeValue)
        ETIWriteUInt8(poBinaryWriter, Me.OrderAttributeLiquidityProvision)
        ETIWriteUInt8(poBinaryWriter, Me.OrderAttributeRiskReduction)
        ETIWriteUInt8(poBinaryWriter, Me.TimeInForce)
        ETIWriteUInt8(poBinaryWriter, Me.ExecInst)
        ETIWriteUInt8(poBinaryWriter, Me.TradingSessionSubID)
        ETIWriteUInt8(poBinaryWriter, Me.TradingCapacity)
        ' The two qualifier bytes follow TradingCapacity and come before Account.
        ETIWriteUInt8(poBinaryWriter, Me.PartyIDInvestmentDecisionMakerQualifier)
        ETIWriteUInt8(poBinaryWriter, Me.ExecutingTraderQualifier)
        ETIWriteString(poBinaryWriter, Me.Account, 2)
        ETIWriteString(poBinaryWriter, Me.PartyIDPositionAccount, 32)
        ETIWriteChar(poBinaryWriter, Me.PositionEffect)
        ETIWriteString(poBinaryWriter, Me.PartyIDLocationID, 2)
        ETIWriteString(poBinaryWriter, Me.CustOrderHandlingInst, 1)
        ETIWriteString(poBinaryWriter, Me.ComplianceText, 20)
        ETIWriteString(poBinaryWriter, Me.FreeText1, 12)
        ETIWriteString(poBinaryWriter, Me.FreeText2, 12)
        ETIWriteString(poBinaryWriter, Me.FreeText3, 12)
        ' FIXClOrdID is the last field in versions 60 and 61, and this branch writes no trailing
        ' pad.
        ETIWriteString(poBinaryWriter, Me.FIXClOrdID, 20)
      Case 70, 71
        WriteRequestHeader(poBinaryWriter)
        ETIWritePriceType(poBinaryWriter, Price)
        'OrderQty has to go before StopPx
        ETIWriteQty(poBinaryWriter, Me.OrderQty)
        ' Versions 70 and 71 write OrderQty between Price and StopPx, whereas versions 60 and 61
        ' write it after ExecutingTrader; the parse branch reads it in the same position.
        ETIWritePriceType(poBinaryWriter, Me.StopPx)
        ETIWriteUInt64(poBinaryWriter, Me.ClOrdID)
        ETIWriteUInt64(poBinaryWriter, Me.PartyIDClientID)
        ETIWriteUInt64(poBinaryWriter, Me.PartyIDInvestmentDecisionMaker)
        ETIWriteUInt64(poBinaryWriter, Me.ExecutingTrader)
        ' ExpireDate now follows ExecutingTrader directly, because OrderQty has moved up to the
        ' front.
        ETIWriteLocalMktdate(poBinaryWriter, Me.ExpireDate)
        ETIWriteInt32(poBinaryWriter, Me.MarketSegmentID)
        ETIWriteUInt32(poBinaryWriter, Me.SimpleSecurityID)
        ETIWriteUInt32(poBinaryWriter, Me.MatchInstCrossID)
        ETIWriteString(poBinaryWriter, Me.PartyIDTakeUpTradingFirm, 5)
        ETIWriteString(poBinaryWriter, Me.PartyIDOrderOriginationFirm, 7)
        ETIWriteString(poBinaryWriter, Me.PartyIDBeneficiary, 9)
        ETIWriteUInt8(poBinaryWriter, Me.ApplSeqIndicator)
        ETIWriteUInt8(poBinaryWriter, Me.Side)
        ETIWriteUInt8(poBinaryWriter, Me.OrdType)
        ETIWriteUInt8(poBinaryWriter, Me.PriceValidityCheckType)
        ETIWriteUInt8(poBinaryWriter, Me.ValueCheckTypeValue)
        ETIWriteUInt8(poBinaryWriter, Me.OrderAttributeLiquidityProvision)
        ETIWriteUInt8(poBinaryWriter, Me.OrderAttributeRiskReduction)
        ETIWriteUInt8(poBinaryWriter, Me.TimeInForce)
        ETIWriteUInt8(poBinaryWriter, Me.ExecInst)
        ETIWriteUInt8(poBinaryWriter, Me.TradingSessionSubID)
        ETIWriteUInt8(poBinaryWriter, Me.TradingCapacity)
        ETIWriteUInt8(poBinaryWriter, Me.PartyIDInvestmentDecisionMakerQualifier)
        ETIWriteUInt8(poBinaryWriter, Me.ExecutingTraderQualifier)
        ETIWriteString(poBinaryWriter, Me.Account, 2)
        ETIWriteString(poBinaryWriter, Me.PartyIDPositionAccount, 32)
        ETIWriteChar(poBinaryWriter, Me.PositionEffect)
        ETIWriteString(poBinaryWriter, Me.PartyIDLocationID, 2)
        ETIWriteString(poBinaryWriter, Me.CustOrderHandlingInst, 1)
        ETIWriteString(poBinaryWriter, Me.ComplianceText, 20)
        ETIWriteString(poBinaryWriter, Me.FreeText1, 12)
        ETIWriteString(poBinaryWriter, Me.FreeText2, 12)
        ETIWriteString(poBinaryWriter, Me.FreeText3, 12)
        ETIWriteString(poBinaryWriter, Me.FIXClOrdID, 20)
        ' Versions 70 and 71 end with 4 pad bytes after FIXClOrdID.
        ETIWritePad(poBinaryWriter, 4)
      Case 80, 81, 90, 91, 100
        WriteRequestHeader(poBinaryWriter)
        ETIWritePriceType(poBinaryWriter, Price)
        ETIWriteQty(poBinaryWriter, Me.OrderQty)
        ETIWritePriceType(poBinaryWriter, Me.StopPx)
        ETIWriteUInt64(poBinaryWriter, Me.ClOrdID)
        ETIWriteUInt64(poBinaryWriter, Me.PartyIDClientID)
        ETIWriteUInt64(poBinaryWriter, Me.PartyIDInvestmentDecisionMaker)
        ETIWriteUInt64(poBinaryWriter, Me.ExecutingTrader)
        ETIWriteLocalMktdate(poBinaryWriter, Me.ExpireDate)
        ETIWriteInt32(poBinaryWriter, Me.MarketSegmentID)
        ETIWriteUInt32(poBinaryWriter, Me.SimpleSecurityID)
        ETIWriteUInt32(poBinaryWriter, Me.MatchInstCrossID)
        ETIWriteString(poBinaryWriter, Me.PartyIDTakeUpTradingFirm, 5)
        ETIWriteString(poBinaryWriter, Me.PartyIDOrderOriginationFirm, 7)
        ETIWriteString(poBinaryWriter, Me.PartyIDBeneficiary, 9)
        ETIWriteUInt8(poBinaryWriter, Me.ApplSeqIndicator)
        ETIWriteUInt8(poBinaryWriter, Me.Side)
        ETIWriteUInt8(poBinaryWriter, Me.OrdType)
        ETIWriteUInt8(poBinaryWriter, Me.PriceValidityCheckType)
        ETIWriteUInt8(poBinaryWriter, Me.ValueCheckTypeValue)
        ETIWriteUInt8(poBinaryWriter, Me.OrderAttributeLiquidityProvision)
        ETIWriteUInt8(poBinaryWriter, Me.OrderAttributeRiskReduction)
        ETIWriteUInt8(poBinaryWriter, Me.TimeInForce)
        ETIWriteUInt8(poBinaryWriter, Me.ExecInst)
        ETIWriteUInt8(poBinaryWriter, Me.TradingSessionSubID)
        ETIWriteUInt8(poBinaryWriter, Me.TradingCapacity)
        ' Versions 80 through 100 differ from 70/71 only by this OrderOrigination byte after
        ' TradingCapacity and a pad of 3 instead of 4. If UInt8 fields are one byte each, the
        ' record length therefore stays the same.
        ETIWriteUInt8(poBinaryWriter, Me.OrderOrigination)
        ETIWriteUInt8(poBinaryWriter, Me.PartyIDInvestmentDecisionMakerQualifier)
        ETIWriteUInt8(poBinaryWriter, Me.ExecutingTraderQualifier)
        ETIWriteString(poBinaryWriter, Me.Account, 2)
        ETIWriteString(poBinaryWriter, Me.PartyIDPositionAccount, 32)
        ETIWriteChar(poBinaryWriter, Me.PositionEffect)
        ETIWriteString(poBinaryWriter, Me.PartyIDLocationID, 2)
        ETIWriteString(poBinaryWriter, Me.CustOrderHandlingInst, 1)
        ETIWriteString(poBinaryWriter, Me.ComplianceText, 20)
        ETIWriteString(poBinaryWriter, Me.FreeText1, 12)
        ETIWriteString(poBinaryWriter, Me.FreeText2, 12)
        ETIWriteString(poBinaryWriter, Me.FreeText3, 12)
        ETIWriteString(poBinaryWriter, Me.FIXClOrdID, 20)
        ' The pad of 3 here belongs to the 80 through 100 layout; changing a field width in this
        ' branch needs a matching pad change here and in the parse branch.
        ETIWritePad(poBinaryWriter, 3)
    End Select

    ' ToArray returns only the bytes actually written, so its length is the sum of all helper
    ' writes for the chosen branch, or zero for an unlisted version.
    Return poMemoryStream.ToArray
  End Function

  ''' <summary>
  ''' Rebuilds the fields from a byte array laid out for the current MessageVersion by reading
  ''' through it once from the start. Each read consumes exactly the width its matching write
  ''' produced, so a helper, width or order that differs from BuildMessageBytes shifts every later
  ''' field. Fields that a version does not carry are not assigned and keep their current values.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Dim poMemoryStream As New MemoryStream(pbData)
    Dim poBinaryReader As New BinaryReader(poMemoryStream, Encoding.UTF8)

    ' As in BuildMessageBytes, an unlisted version matches no Case, so no bytes are read and no
    ' field is changed.
    Select Case Me.MessageVersion
      Case 1
        ' The header is read before the body so the stream is positioned at Price for the first
        ' body read.
        ReadRequestHeader(poBinaryReader)
        Me.Price = ETIReadPriceType(poBinaryReader)
        Me.StopPx = ETIReadPriceType(poBinaryReader)
        Me.ClOrdID = ETIReadUInt64(poBinaryReader)
        Me.OrderQty = ETIReadQty(poBinaryReader)
        Me.ExpireDate = ETIReadLocalMktDate(poBinaryReader)
        Me.MarketSegmentID = ETIReadInt32(poBinaryReader)
        Me.SimpleSecurityID = ETIReadUInt32(poBinaryReader)
        Me.PartyIDTakeUpTradingFirm = ETIReadString(poBinaryReader, 5)
        ' Version 1 reads the order-origination firm as 3 wide, matching the version 1 write;
        ' every later branch uses 7.
        Me.PartyIDOrderOriginationFirm = ETIReadString(poBinaryReader, 3)
        Me.PartyIDBeneficiary = ETIReadString(poBinaryReader, 9)
        Me.ApplSeqIndicator = ETIReadUInt8(poBinaryReader)
        Me.Side = ETIReadUInt8(poBinaryReader)
        Me.OrdType = ETIReadUInt8(poBinaryReader)
        Me.PriceValidityCheckType = ETIReadUInt8(poBinaryReader)
        Me.TimeInForce = ETIReadUInt8(poBinaryReader)
        Me.ExecInst = ETIReadUInt8(poBinaryReader)
        Me.TradingSessionSubID = ETIReadUInt8(poBinaryReader)
        Me.TradingCapacity = ETIReadUInt8(poBinaryReader)
        Me.Account = ETIReadString(poBinaryReader, 2)
        Me.PositionEffect = ETIReadChar(poBinaryReader)
        Me.RegulatoryText = ETIReadString(poBinaryReader, 20)
        Me.FreeText1 = ETIReadString(poBinaryReader, 12)
        Me.FreeText2 = ETIReadString(poBinaryReader, 12)
        Me.FreeText3 = ETIReadString(poBinaryReader, 12)
        ' The pad bytes are read and discarded so that the reader consumes the whole version 1
        ' record.
        ETIReadPad(poBinaryReader, 4)
      Case 2
        ReadRequestHeader(poBinaryReader)
        Me.Price = ETIReadPriceType(poBinaryReader)
        Me.StopPx = ETIReadPriceType(poBinaryReader)
        Me.ClOrdID = ETIReadUInt64(poBinaryReader)
        Me.OrderQty = ETIReadQty(poBinaryReader)
        Me.ExpireDate = ETIReadLocalMktDate(poBinaryReader)
        Me.MarketSegmentID = ETIReadInt32(poBinaryReader)
        Me.SimpleSecurityID = ETIReadUInt32(poBinaryReader)
        ' RegulatoryID is filled only for version 2; for any other version it keeps the value it
        ' had before parsing.
        Me.RegulatoryID = ETIReadUInt32(poBinaryReader)
        Me.PartyIDTakeUpTradingFirm = ETIReadString(poBinaryReader, 5)
        Me.PartyIDOrderOriginationFirm = ETIReadString(poBinaryReader, 7)
        Me.PartyIDBeneficiary = ETIReadString(poBinaryReader, 9)
        Me.ApplSeqIndicator = ETIReadUInt8(poBinaryReader)
        Me.Side = ETIReadUInt8(poBinaryReader)
        Me.OrdType = ETIReadUInt8(poBinaryReader)
        Me.PriceValidityCheckType = ETIReadUInt8(poBinaryReader)
        Me.TimeInForce = ETIReadUInt8(poBinaryReader)
        Me.ExecInst = ETIReadUInt8(poBinaryReader)
        Me.TradingSessionSubID = ETIReadUInt8(poBinaryReader)
        Me.TradingCapacity = ETIReadUInt8(poBinaryReader)
        Me.Account = ETIReadString(poBinaryReader, 2)
        Me.PositionEffect = ETIReadChar(poBinaryReader)
        Me.PartyIDLocationID = ETIReadString(poBinaryReader, 2)
        Me.CustOrderHandlingInst = ETIReadString(poBinaryReader, 1)
        Me.RegulatoryText = ETIReadString(poBinaryReader, 20)
        Me.FreeText1 = ETIReadString(poBinaryReader, 12)
        Me.FreeText2 = ETIReadString(poBinaryReader, 12)
        Me.FreeText3 = ETIReadString(poBinaryReader, 12)
        ' A single pad byte closes the version 2 record, matching the write side.
        ETIReadPad(poBinaryReader, 1)
      Case 25
        ReadRequestHeader(poBinaryReader)
        Me.Price = ETIReadPriceType(poBinaryReader)
        Me.StopPx = ETIReadPriceType(poBinaryReader)
        Me.ClOrdID = ETIReadUInt64(poBinaryReader)
        Me.ComplianceID = ETIReadUInt64(poBinaryReader) 'Changed
        Me.OrderQty = ETIReadQty(poBinaryReader)
        Me.ExpireDate = ETIReadLocalMktDate(poBinaryReader)
        Me.MarketSegmentID = ETIReadInt32(poBinaryReader)
        Me.SimpleSecurityID = ETIReadUInt32(poBinaryReader)
        Me.PartyIDTakeUpTradingFirm = ETIReadString(poBinaryReader, 5)
        Me.PartyIDOrderOriginationFirm = ETIReadString(poBinaryReader, 7)
        Me.PartyIDBeneficiary = ETIReadString(poBinaryReader, 9)
        Me.ApplSeqIndicator = ETIReadUInt8(poBinaryReader)
        Me.Side = ETIReadUInt8(poBinaryReader)
        Me.OrdType = ETIReadUInt8(poBinaryReader)
        Me.PriceValidityCheckType = ETIReadUInt8(poBinaryReader)
        Me.TimeInForce = ETIReadUInt8(poBinaryReader)
        Me.ExecInst = ETIReadUInt8(poBinaryReader)
        Me.TradingSessionSubID = ETIReadUInt8(poBinaryReader)
        Me.TradingCapacity = ETIReadUInt8(poBinaryReader)
        Me.Account = ETIReadString(poBinaryReader, 2)
        Me.PartyIDPositionAccount = ETIReadString(poBinaryReader, 20) 'New
        Me.PositionEffect = ETIReadChar(poBinaryReader)
        Me.PartyIDLocationID = ETIReadString(poBinaryReader, 2)
        Me.CustOrderHandlingInst = ETIReadString(poBinaryReader, 1)
        ' From version 25 the 20-wide slot is read into ComplianceText, so RegulatoryText is not
        ' updated by this branch.
        Me.ComplianceText = ETIReadString(poBinaryReader, 20)
        Me.FreeText1 = ETIReadString(poBinaryReader, 12)
        Me.FreeText2 = ETIReadString(poBinaryReader, 12)
        Me.FreeText3 = ETIReadString(poBinaryReader, 12)
        ETIReadPad(poBinaryReader, 1)
      Case 30
        ReadRequestHeader(poBinaryReader)
        Me.Price = ETIReadPriceType(poBinaryReader)
        Me.StopPx = ETIReadPriceType(poBinaryReader)
        Me.ClOrdID = ETIReadUInt64(poBinaryReader)
        Me.ComplianceID = ETIReadUInt64(poBinaryReader)
        Me.OrderQty = ETIReadQty(poBinaryReader)
        Me.ExpireDate = ETIReadLocalMktDate(poBinaryReader)
        Me.MarketSegmentID = ETIReadInt32(poBinaryReader)
        Me.SimpleSecurityID = ETIReadUInt32(poBinaryReader)
        ' Version 30 reads MatchInstCrossID here; versions 1, 2 and 25 leave that field unchanged.
        Me.MatchInstCrossID = ETIReadUInt32(poBinaryReader)
        Me.PartyIDTakeUpTradingFirm = ETIReadString(poBinaryReader, 5)
        Me.PartyIDOrderOriginationFirm = ETIReadString(poBinaryReader, 7)
        Me.PartyIDBeneficiary = ETIReadString(poBinaryReader, 9)
        Me.ApplSeqIndicator = ETIReadUInt8(poBinaryReader)
        Me.Side = ETIReadUInt8(poBinaryReader)
        Me.OrdType = ETIReadUInt8(poBinaryReader)
        Me.PriceValidityCheckType = ETIReadUInt8(poBinaryReader)
        Me.TimeInForce = ETIReadUInt8(poBinaryReader)
        Me.ExecInst = ETIReadUInt8(poBinaryReader)
        Me.TradingSessionSubID = ETIReadUInt8(poBinaryReader)
        Me.TradingCapacity = ETIReadUInt8(poBinaryReader)
        Me.Account = ETIReadString(poBinaryReader, 2)
        Me.PartyIDPositionAccount = ETIReadString(poBinaryReader, 20)
        Me.PositionEffect = ETIReadChar(poBinaryReader)
        Me.PartyIDLocationID = ETIReadString(poBinaryReader, 2)
        Me.CustOrderHandlingInst = ETIReadString(poBinaryReader, 1)
        Me.ComplianceText = ETIReadString(poBinaryReader, 20)
        Me.FreeText1 = ETIReadString(poBinaryReader, 12)
        Me.FreeText2 = ETIReadString(poBinaryReader, 12)
        Me.FreeText3 = ETIReadString(poBinaryReader, 12)
        ' The 5 pad bytes mirror the version 30 write.
        ETIReadPad(poBinaryReader, 5)

      Case 40, 50
        ReadRequestHeader(poBinaryReader)
        Me.Price = ETIReadPriceType(poBinaryReader)
        Me.StopPx = ETIReadPriceType(poBinaryReader)
        Me.ClOrdID = ETIReadUInt64(poBinaryReader)
        Me.ComplianceID = ETIReadUInt64(poBinaryReader)
        Me.OrderQty = ETIReadQty(poBinaryReader)
        Me.ExpireDate = ETIReadLocalMktDate(poBinaryReader)
        Me.MarketSegmentID = ETIReadInt32(poBinaryReader)
        Me.SimpleSecurityID = ETIReadUInt32(poBinaryReader)
        Me.MatchInstCrossID = ETIReadUInt32(poBinaryReader)
        Me.PartyIDTakeUpTradingFirm = ETIReadString(poBinaryReader, 5)
        Me.PartyIDOrderOriginationFirm = ETIReadString(poBinaryReader, 7)
        Me.PartyIDBeneficiary = ETIReadString(poBinaryReader, 9)
        Me.ApplSeqIndicator = ETIReadUInt8(poBinaryReader)
        Me.Side = ETIReadUInt8(poBinaryReader)
        Me.OrdType = ETIReadUInt8(poBinaryReader)
        Me.PriceValidityCheckType = ETIReadUInt8(poBinaryReader)
        Me.TimeInForce = ETIReadUInt8(poBinaryReader)
        Me.ExecInst = ETIReadUInt8(poBinaryReader)
        Me.TradingSessionSubID = ETIReadUInt8(poBinaryReader)
        Me.TradingCapacity = ETIReadUInt8(poBinaryReader)
        Me.Account = ETIReadString(poBinaryReader, 2)
        ' The 32-wide position-account read is what separates 40/50 from 30, together with the pad
        ' of 1 instead of 5.
        Me.PartyIDPositionAccount = ETIReadString(poBinaryReader, 32)
        Me.PositionEffect = ETIReadChar(poBinaryReader)
        Me.PartyIDLocationID = ETIReadString(poBinaryReader, 2)
        Me.CustOrderHandlingInst = ETIReadString(poBinaryReader, 1)
        Me.ComplianceText = ETIReadString(poBinaryReader, 20)
        Me.FreeText1 = ETIReadString(poBinaryReader, 12)
        Me.FreeText2 = ETIReadString(poBinaryReader, 12)
        Me.FreeText3 = ETIReadString(poBinaryReader, 12)
        ETIReadPad(poBinaryReader, 1)
      Case 60, 61

        ReadRequestHeader(poBinaryReader)
        Me.Price = ETIReadPriceType(poBinaryReader)
        Me.StopPx = ETIReadPriceType(poBinaryReader)
        Me.ClOrdID = ETIReadUInt64(poBinaryReader)
        ' For 60 and later, the three UInt64 identifiers are read where ComplianceID used to be,
        ' so ComplianceID is not set by these branches.
        Me.PartyIDClientID = ETIReadUInt64(poBinaryReader)
        Me.PartyIDInvestmentDecisionMaker = ETIReadUInt64(poBinaryReader)
        Me.ExecutingTrader = ETIReadUInt64(poBinaryReader)
        Me.OrderQty = ETIReadQty(poBinaryReader)
        Me.ExpireDate = ETIReadLocalMktDate(poBinaryReader)
        Me.MarketSegmentID = ETIReadInt32(poBinaryReader)
        Me.SimpleSecurityID = ETIReadUInt32(poBinaryReader)
        Me.MatchInstCrossID = ETIReadUInt32(poBinaryReader)
        Me.PartyIDTakeUpTradingFirm = ETIReadString(poBinaryReader, 5)
        Me.PartyIDOrderOriginationFirm = ETIReadString(poBinaryReader, 7)
        Me.PartyIDBeneficiary = ETIReadString(poBinaryReader, 9)
        Me.ApplSeqIndicator = ETIReadUInt8(poBinaryReader)
        Me.Side = ETIReadUInt8(poBinaryReader)
        Me.OrdType = ETIReadUInt8(poBinaryReader)
        Me.PriceValidityCheckType = ETIReadUInt8(poBinaryReader)
        ' The three extra bytes are read in the same order they are written, between
        ' PriceValidityCheckType and TimeInForce.
        Me.ValueCheckTypeValue = ETIReadUInt8(poBinaryReader)
        Me.OrderAttributeLiquidityProvision = ETIReadUInt8(poBinaryReader)
        Me.OrderAttributeRiskReduction = ETIReadUInt8(poBinaryReader)
        Me.TimeInForce = ETIReadUInt8(poBinaryReader)
        Me.ExecInst = ETIReadUInt8(poBinaryReader)
        Me.TradingSessionSubID = ETIReadUInt8(poBinaryReader)
        Me.TradingCapacity = ETIReadUInt8(poBinaryReader)
        Me.PartyIDInvestmentDecisionMakerQualifier = ETIReadUInt8(poBinaryReader)
        Me.ExecutingTraderQualifier = ETIReadUInt8(poBinaryReader)
        Me.Account = ETIReadString(poBinaryReader, 2)
        Me.PartyIDPositionAccount = ETIReadString(poBinaryReader, 32)
        Me.PositionEffect = ETIReadChar(poBinaryReader)
        Me.PartyIDLocationID = ETIReadString(poBinaryReader, 2)
        Me.CustOrderHandlingInst = ETIReadString(poBinaryReader, 1)
        Me.ComplianceText = ETIReadString(poBinaryReader, 20)
        Me.FreeText1 = ETIReadString(poBinaryReader, 12)
        Me.FreeText2 = ETIReadString(poBinaryReader, 12)
        Me.FreeText3 = ETIReadString(poBinaryReader, 12)
        ' This branch ends on FIXClOrdID with no pad read, mirroring the 60/61 write.
        Me.FIXClOrdID = ETIReadString(poBinaryReader, 20)

      Case 70, 71
        ReadRequestHeader(poBinaryReader)
        Me.Price = ETIReadPriceType(poBinaryReader)
        'OrderQty has to go before StopPx
        Me.OrderQty = ETIReadQty(poBinaryReader)
        ' StopPx is read after OrderQty in 70/71 and later, matching their write order.
        Me.StopPx = ETIReadPriceType(poBinaryReader)
        Me.ClOrdID = ETIReadUInt64(poBinaryReader)
        Me.PartyIDClientID = ETIReadUInt64(poBinaryReader)
        Me.PartyIDInvestmentDecisionMaker = ETIReadUInt64(poBinaryReader)
        Me.ExecutingTrader = ETIReadUInt64(poBinaryReader)
        Me.ExpireDate = ETIReadLocalMktDate(poBinaryReader)
        Me.MarketSegmentID = ETIReadInt32(poBinaryReader)
        Me.SimpleSecurityID = ETIReadUInt32(poBinaryReader)
        Me.MatchInstCrossID = ETIReadUInt32(poBinaryReader)
        Me.PartyIDTakeUpTradingFirm = ETIReadString(poBinaryReader, 5)
        Me.PartyIDOrderOriginationFirm = ETIReadString(poBinaryReader, 7)
        Me.PartyIDBeneficiary = ETIReadString(poBinaryReader, 9)
        Me.ApplSeqIndicator = ETIReadUInt8(poBinaryReader)
        Me.Side = ETIReadUInt8(poBinaryReader)
        Me.OrdType = ETIReadUInt8(poBinaryReader)
        Me.PriceValidityCheckType = ETIReadUInt8(poBinaryReader)
        Me.ValueCheckTypeValue = ETIReadUInt8(poBinaryReader)
        Me.OrderAttributeLiquidityProvision = ETIReadUInt8(poBinaryReader)
        Me.OrderAttributeRiskReduction = ETIReadUInt8(poBinaryReader)
        Me.TimeInForce = ETIReadUInt8(poBinaryReader)
        Me.ExecInst = ETIReadUInt8(poBinaryReader)
        Me.TradingSessionSubID = ETIReadUInt8(poBinaryReader)
        Me.TradingCapacity = ETIReadUInt8(poBinaryReader)
        Me.PartyIDInvestmentDecisionMakerQualifier = ETIReadUInt8(poBinaryReader)
        Me.ExecutingTraderQualifier = ETIReadUInt8(poBinaryReader)
        Me.Account = ETIReadString(poBinaryReader, 2)
        Me.PartyIDPositionAccount = ETIReadString(poBinaryReader, 32)
        Me.PositionEffect = ETIReadChar(poBinaryReader)
        Me.PartyIDLocationID = ETIReadString(poBinaryReader, 2)
        Me.CustOrderHandlingInst = ETIReadString(poBinaryReader, 1)
        Me.ComplianceText = ETIReadString(poBinaryReader, 20)
        Me.FreeText1 = ETIReadString(poBinaryReader, 12)
        Me.FreeText2 = ETIReadString(poBinaryReader, 12)
        Me.FreeText3 = ETIReadString(poBinaryReader, 12)
        Me.FIXClOrdID = ETIReadString(poBinaryReader, 20)
        ' These four pad bytes close the 70/71 record, as on the write side.
        ETIReadPad(poBinaryReader, 4)
      Case 80, 81, 90, 91, 100
        ReadRequestHeader(poBinaryReader)
        Me.Price = ETIReadPriceType(poBinaryReader)
        Me.OrderQty = ETIReadQty(poBinaryReader)
        Me.StopPx = ETIReadPriceType(poBinaryReader)
        Me.ClOrdID = ETIReadUInt64(poBinaryReader)
        Me.PartyIDClientID = ETIReadUInt64(poBinaryReader)
        Me.PartyIDInvestmentDecisionMaker = ETIReadUInt64(poBinaryReader)
        Me.ExecutingTrader = ETIReadUInt64(poBinaryReader)
        Me.ExpireDate = ETIReadLocalMktDate(poBinaryReader)
        Me.MarketSegmentID = ETIReadInt32(poBinaryReader)
        Me.SimpleSecurityID = ETIReadUInt32(poBinaryReader)
        Me.MatchInstCrossID = ETIReadUInt32(poBinaryReader)
        Me.PartyIDTakeUpTradingFirm = ETIReadString(poBinaryReader, 5)
        Me.PartyIDOrderOriginationFirm = ETIReadString(poBinaryReader, 7)
        Me.PartyIDBeneficiary = ETIReadString(poBinaryReader, 9)
        Me.ApplSeqIndicator = ETIReadUInt8(poBinaryReader)
        Me.Side = ETIReadUInt8(poBinaryReader)
        Me.OrdType = ETIReadUInt8(poBinaryReader)
        Me.PriceValidityCheckType = ETIReadUInt8(poBinaryReader)
        Me.ValueCheckTypeValue = ETIReadUInt8(poBinaryReader)
        Me.OrderAttributeLiquidityProvision = ETIReadUInt8(poBinaryReader)
        Me.OrderAttributeRiskReduction = ETIReadUInt8(poBinaryReader)
        Me.TimeInForce = ETIReadUInt8(poBinaryReader)
        Me.ExecInst = ETIReadUInt8(poBinaryReader)
        Me.TradingSessionSubID = ETIReadUInt8(poBinaryReader)
        Me.TradingCapacity = ETIReadUInt8(poBinaryReader)
        ' OrderOrigination is read only in the 80 through 100 branch; for earlier versions it
        ' keeps its previous value.
        Me.OrderOrigination = ETIReadUInt8(poBinaryReader)
        Me.PartyIDInvestmentDecisionMakerQualifier = ETIReadUInt8(poBinaryReader)
        Me.ExecutingTraderQualifier = ETIReadUInt8(poBinaryReader)
        Me.Account = ETIReadString(poBinaryReader, 2)
        Me.PartyIDPositionAccount = ETIReadString(poBinaryReader, 32)
        Me.PositionEffect = ETIReadChar(poBinaryReader)
        Me.PartyIDLocationID = ETIReadString(poBinaryReader, 2)
        Me.CustOrderHandlingInst = ETIReadString(poBinaryReader, 1)
        Me.ComplianceText = ETIReadString(poBinaryReader, 20)
        Me.FreeText1 = ETIReadString(poBinaryReader, 12)
        Me.FreeText2 = ETIReadString(poBinaryReader, 12)
        Me.FreeText3 = ETIReadString(poBinaryReader, 12)
        Me.FIXClOrdID = ETIReadString(poBinaryReader, 20)
        ' The final 3 pad bytes mirror the 80 through 100 write.
        ETIReadPad(poBinaryReader, 3)
    End Select
  End Sub

  ''' <summary>
  ''' Produces a trace of the message as one XML element named after MessageType, with the request
  ''' header added first and then one attribute per field. The attribute list does not depend on
  ''' MessageVersion, so fields the current layout never carries are also passed to SaveAttribute.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim poXmlDocument As New XmlDocument
    ' The node is created with an empty namespace and appended as the document root, so the
    ' attributes below land on the root element itself.
    Dim poXmlNode As XmlNode = poXmlDocument.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    poXmlDocument.AppendChild(poXmlNode)

    ' Header attributes are added before the body fields so that they come first on the element.
    TraceRequestHeader(poXmlNode)
    XMLUtil.SaveAttribute(poXmlNode, "Price", Me.Price)
    XMLUtil.SaveAttribute(poXmlNode, "StopPx", Me.StopPx)
    XMLUtil.SaveAttribute(poXmlNode, "ClOrdID", Me.ClOrdID)
    XMLUtil.SaveAttribute(poXmlNode, "ComplianceID", Me.ComplianceID)
    XMLUtil.SaveAttribute(poXmlNode, "PartyIDClientID", Me.PartyIDClientID)
    ' The attribute name here is spelt with "Id" where the field name has "ID", as is the
    ' qualifier name further down; anything that reads this XML by attribute name must use these
    ' exact spellings.
    XMLUtil.SaveAttribute(poXmlNode, "PartyIdInvestmentDecisionMaker", Me.PartyIDInvestmentDecisionMaker)
    XMLUtil.SaveAttribute(poXmlNode, "ExecutingTrader", Me.ExecutingTrader)
    XMLUtil.SaveAttribute(poXmlNode, "OrderQty", Me.OrderQty)
    XMLUtil.SaveAttribute(poXmlNode, "ExpireDate", Me.ExpireDate)
    XMLUtil.SaveAttribute(poXmlNode, "MarketSegmentID", Me.MarketSegmentID)
    XMLUtil.SaveAttribute(poXmlNode, "SimpleSecurityID", Me.SimpleSecurityID)
    ' RegulatoryID, MatchInstCrossID and the other version-specific fields are all passed in,
    ' whatever MessageVersion the message has.
    XMLUtil.SaveAttribute(poXmlNode, "RegulatoryID", Me.RegulatoryID)
    XMLUtil.SaveAttribute(poXmlNode, "MatchInstCrossID", Me.MatchInstCrossID)
    XMLUtil.SaveAttribute(poXmlNode, "PartyIDTakeUpTradingFirm", Me.PartyIDTakeUpTradingFirm)
    XMLUtil.SaveAttribute(poXmlNode, "PartyIDOrderOriginationFirm", Me.PartyIDOrderOriginationFirm)
    XMLUtil.SaveAttribute(poXmlNode, "PartyIDBeneficiary", Me.PartyIDBeneficiary)
    XMLUtil.SaveAttribute(poXmlNode, "ApplSeqIndicator", Me.ApplSeqIndicator)
    XMLUtil.SaveAttribute(poXmlNode, "Side", Me.Side)
    XMLUtil.SaveAttribute(poXmlNode, "OrdType", Me.OrdType)
    XMLUtil.SaveAttribute(poXmlNode, "PriceValidityCheckType", Me.PriceValidityCheckType)
    XMLUtil.SaveAttribute(poXmlNode, "ValueCheckTypeValue", Me.ValueCheckTypeValue)
    XMLUtil.SaveAttribute(poXmlNode, "OrderAttributeLiquidityProvision", Me.OrderAttributeLiquidityProvision)
    XMLUtil.SaveAttribute(poXmlNode, "OrderAttributeRiskReduction", Me.OrderAttributeRiskReduction)
    XMLUtil.SaveAttribute(poXmlNode, "TimeInForce", Me.TimeInForce)
    XMLUtil.SaveAttribute(poXmlNode, "ExecInst", Me.ExecInst)
    XMLUtil.SaveAttribute(poXmlNode, "TradingSessionSubID", Me.TradingSessionSubID)
    XMLUtil.SaveAttribute(poXmlNode, "TradingCapacity", Me.TradingCapacity)
    XMLUtil.SaveAttribute(poXmlNode, "OrderOrigination", Me.OrderOrigination)
    XMLUtil.SaveAttribute(poXmlNode, "PartyIdInvestmentDecisionMakerQualifier", Me.PartyIDInvestmentDecisionMakerQualifier)
    XMLUtil.SaveAttribute(poXmlNode, "ExecutingTraderQualifier", Me.ExecutingTraderQualifier)
    XMLUtil.SaveAttribute(poXmlNode, "Account", Me.Account)
    XMLUtil.SaveAttribute(poXmlNode, "PartyIDPositionAccount", Me.PartyIDPositionAccount)
    XMLUtil.SaveAttribute(poXmlNode, "PositionEffect", Me.PositionEffect)
    XMLUtil.SaveAttribute(poXmlNode, "PartyIDLocationID", Me.PartyIDLocationID)
    XMLUtil.SaveAttribute(poXmlNode, "CustOrderHandlingInst", Me.CustOrderHandlingInst)
    XMLUtil.SaveAttribute(poXmlNode, "RegulatoryText", Me.RegulatoryText)
    XMLUtil.SaveAttribute(poXmlNode, "ComplianceText", Me.ComplianceText)
    XMLUtil.SaveAttribute(poXmlNode, "FreeText1", Me.FreeText1)
    XMLUtil.SaveAttribute(poXmlNode, "FreeText2", Me.FreeText2)
    XMLUtil.SaveAttribute(poXmlNode, "FreeText3", Me.FreeText3)
    XMLUtil.SaveAttribute(poXmlNode, "FIXClOrdID", Me.FIXClOrdID)

    ' Returns the root element's markup; the XmlDocument itself is not serialised.
    Return poXmlNode.OuterXml
  End Function

  ''' <summary>
  ''' This override returns True for every instance, whatever its MessageVersion.
  ''' </summary>
  Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
    Get
      Return True
    End Get
  End Property

End Class
