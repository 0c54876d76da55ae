' Encodes one MsgMarketDetails as a compact binary body and decodes it back. A leading bit map
' (PMAP) records which optional fields are present, so fields that hold their default value are
' left out of the stream. A second map (LegsPMAP) does the same for each leg. BuildMessageBytes
' and ParseMessageBytes must handle fields in exactly the same order, because only position
' identifies a field. When a bit is absent, the parser fills in the same defaults the writer
' leaves out: contract type ComFuture, zero decimals, volume increment 1, and delist dates equal
' to the last trading date.
Imports System.IO
Imports System.Text

Partial Public Class MsgMarketDetailsD
  Inherits MsgMarketBase
  ''' <summary>
  ''' Each value is written on the wire as part of the leading map, so changing an existing bit's
  ''' value changes how already-encoded bytes are read.
  ''' </summary>
  <Flags>
  Private Enum PMAP
    None = &H0
    ' XSPR - merged from MsgMarketDetailsXD, otherwise the T4 market screen modules blow up
    XPrefix = &H1 '       // 4.7.9.28
    ' Group
    Group = &H2
    MarketRef = &H4
    LegsCount = &H8 '     // 4.1.6.0
    Details = &H10
    ''' <summary>
    ''' DetailsIsStrike takes the place of Details when the text equals the strike price in
    ''' invariant form; the text is then not written and is rebuilt from StrikePrice on parse.
    ''' </summary>
    DetailsIsStrike = &H20
    StrategyType = &H40
    PriceCode = &H80
    Decimals = &H100
    RealDecimals = &H200
    ClearingDecimals = &H400
    MinCabPrice = &H800
    StrikePrice = &H1000
    UnderlyingMarketID = &H2000
    ' ContractType was a byte up until T4Messages v2.0, but 1000+ contract
    ' types surpassed the capacity of 256 types! See MsgMarketDetailsXD.
    ContractType = &H4000 '  // 4.0.4.0 - 3.3.4.80
    VTT = &H8000 '         // 4.2.4.8
    ExchangeDelistDate = &H10000 '  // 4.4.1.4
    MaintIntraMargin = &H20000
    MaintMargin = &H40000
    DisplayDecimals = &H80000
    DelistDate = &H100000 '   // 4.4.4.4
    VolumeIncrement = &H200000 '   // 4.7.8.4
    StrategyRatio = &H400000 ' 4.8.2.3
    Disabled = &H800000
    MaintVolScan = &H1000000
  End Enum

  ''' <summary>
  ''' Per-leg presence bits, written before each leg; a leg with value None and an empty market ID
  ''' marks a missing leg.
  ''' </summary>
  <Flags>
  Private Enum LegsPMAP
    None = &H0
    XPrefix = &H1
    Group = &H2
    NegativeVolume = &H4
    Delta = &H8
    Price = &H10
  End Enum

  Private Const mciMessageVersion As Short = 1 ' current version
  Public Message As MsgMarketDetails

  Public Sub New()
    MyBase.New(MessageType.MarketDetailsD, MessageCategory.Depth, mciMessageVersion)
  End Sub

  ' xSPR: market ID, exchange ID etc. must be set explicitly, after calling ToBytes()
  ' the returned bytes or message version are not relevant, only when the message is parsed
  ' by a receiver.
  Public Sub New(poMessage As MsgMarketDetails)
    MyBase.New(MessageType.MarketDetailsD, MessageCategory.Depth, mciMessageVersion)
    Message = poMessage
    ' MarketID and MarketIdent are copied from the details onto the message itself, so the wrapper
    ' carries the same identity as the market it encodes.
    MarketID = poMessage.MarketID
    MarketIdent = poMessage.MarketIdent
  End Sub

  Public Sub New(piMessageVersion As Int16, pbData() As Byte)
    MyBase.New(MessageType.MarketDetailsD, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, True)
  End Sub

  Protected Overrides Sub InitMessageData()
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loMemory As New MemoryStream()
    Dim loWriter As New BinaryWriter(loMemory, Encoding.UTF8)
    Dim lnPMAP As PMAP

    Try
      ' With no details, a zero map and an empty market ID are written; ParseMessageBytes stops at
      ' the empty ID and leaves a MsgMarketDetails with no fields read.
      If Message Is Nothing Then
        Message.Write7BitInt(loWriter, 0)
        Message.WriteShortString(loWriter, "")
      Else

        With Message

          If .TickValue = 0 Then .SetTickValue(1, 0) ' otherwise a division by 0 crashes any calculation
          If .MinPriceIncrement = 0 Then .MinPriceIncrement = New Price(1D) ' otherwise a division by 0 crashes any TickRound

          ' Sanity checks for client level price code update routines:
          If .Decimals < 0 Then .Decimals = 0

          ' XSPR - used only for ZSPR & SPR
          Dim lsXPrefix As String = $"X{.ExchangeID} {.ContractID} "

          ' Set PMAP
          ' ==================================================
          If .MarketID.StartsWith(lsXPrefix) Then lnPMAP = lnPMAP Or PMAP.XPrefix
          ' The delist dates are flagged only when they differ from LastTradingDate, which is the
          ' value the parser assigns when the bit is absent.
          If .DelistDate <> .LastTradingDate Then lnPMAP = lnPMAP Or PMAP.DelistDate
          If .ExchangeDelistDate <> .LastTradingDate Then lnPMAP = lnPMAP Or PMAP.ExchangeDelistDate
          If .MarketRef <> "" Then lnPMAP = lnPMAP Or PMAP.MarketRef
          If .Group <> "" Then lnPMAP = lnPMAP Or PMAP.Group
          If .Legs.Count > 0 Then lnPMAP = lnPMAP Or PMAP.LegsCount
          ' Details equal to the strike price's invariant text set DetailsIsStrike instead of
          ' Details, so at most one of the two bits is set and the text itself is not written.
          If .Details <> "" Then
            If .Details = Price.ToInvariant(.StrikePrice) Then
              lnPMAP = lnPMAP Or PMAP.DetailsIsStrike
            ElseIf .Details <> "" Then
              lnPMAP = lnPMAP Or PMAP.Details
            End If
          End If
          If .StrategyType <> StrategyType.None Then lnPMAP = lnPMAP Or PMAP.StrategyType
          ' Each test here sets a bit only when the field differs from its default, such as
          ' ComFuture, 0 decimals or a volume increment of 1.
          If .ContractType <> ContractType.ComFuture Then lnPMAP = lnPMAP Or PMAP.ContractType
          If .Decimals <> 0 Then lnPMAP = lnPMAP Or PMAP.Decimals
          If .PriceCode <> "" Then lnPMAP = lnPMAP Or PMAP.PriceCode
          If .RealDecimals <> 0 Then lnPMAP = lnPMAP Or PMAP.RealDecimals
          If .DisplayDecimals <> 0 Then lnPMAP = lnPMAP Or PMAP.DisplayDecimals
          If .ClearingDecimals <> 0 Then lnPMAP = lnPMAP Or PMAP.ClearingDecimals
          If .MinCabPrice.HasValue Then lnPMAP = lnPMAP Or PMAP.MinCabPrice
          If .StrikePrice.HasValue Then lnPMAP = lnPMAP Or PMAP.StrikePrice
          If .VolumeIncrement <> 1 Then lnPMAP = lnPMAP Or PMAP.VolumeIncrement
          If .StrategyRatio <> 0 Then lnPMAP = lnPMAP Or PMAP.StrategyRatio
          If .Disabled Then lnPMAP = lnPMAP Or PMAP.Disabled
          If .UnderlyingMarketID <> "" Then lnPMAP = lnPMAP Or PMAP.UnderlyingMarketID
          If .VTT <> "" Then lnPMAP = lnPMAP Or PMAP.VTT
          If .MaintIntraMargin <> 0 Then lnPMAP = lnPMAP Or PMAP.MaintIntraMargin
          If .MaintMargin <> 0 Then lnPMAP = lnPMAP Or PMAP.MaintMargin
          If .MaintVolScan <> 0 Then lnPMAP = lnPMAP Or PMAP.MaintVolScan

          ' The map goes first because the parser needs it to know which of the later fields to
          ' read.
          Message.Write7BitInt(loWriter, lnPMAP)
          ' With XPrefix set, the leading "X{ExchangeID} {ContractID} " text is cut off, since the
          ' parser rebuilds it from the IDs read next; e.g. exchange EX and contract C1 give
          ' prefix "XEX C1 ", so "XEX C1 S5" is sent as "S5".
          If lnPMAP.HasFlag(PMAP.XPrefix) Then
            Message.WriteShortString(loWriter, .MarketID.Substring(lsXPrefix.Length))
          Else
            Message.WriteShortString(loWriter, .MarketID)
          End If
          Message.WriteExchangeID(loWriter, .ExchangeID)
          Message.WriteShortString(loWriter, .ContractID)
          ' Expiry is written as an offset from 20000000, e.g. 20240315 becomes 240315, which
          ' keeps the encoded number smaller; the parser adds the offset back.
          Message.Write7BitInt(loWriter, .ExpiryDate - 20000000)
          If lnPMAP.HasFlag(PMAP.ContractType) Then
            Message.Write7BitInt(loWriter, .ContractType)
          End If
          If lnPMAP.HasFlag(PMAP.Decimals) Then
            Message.Write7BitInt(loWriter, .Decimals)
          End If
          Message.Write7BitPrice(loWriter, .MinPriceIncrement)
          ' TickValue and the other Double fields are sent as invariant-culture strings so the
          ' decimal separator does not depend on the machine's culture; the parser uses
          ' Double.Parse with the same format info.
          Message.WriteShortString(loWriter, .TickValue.ToString(System.Globalization.NumberFormatInfo.InvariantInfo))
          Message.Write7BitInt(loWriter, .OrderTypes)
          ' ActivationDate is written on its own and the next dates relative to it, so it must be
          ' read before them; the delist dates are in turn written relative to LastTradingDate.
          Message.Write7BitDatetime(loWriter, .ActivationDate)
          Message.Write7BitDatetime(loWriter, .LastTradingDate, .ActivationDate)
          Message.Write7BitDatetime(loWriter, .LastClientUpdateTime, .ActivationDate) '  // 4.1.0.0 
          If lnPMAP.HasFlag(PMAP.DelistDate) Then
            Message.Write7BitDatetime(loWriter, .DelistDate, .LastTradingDate)
          End If
          If lnPMAP.HasFlag(PMAP.ExchangeDelistDate) Then
            Message.Write7BitDatetime(loWriter, .ExchangeDelistDate, .LastTradingDate)
          End If
          If lnPMAP.HasFlag(PMAP.MarketRef) Then Message.WriteShortString(loWriter, .MarketRef) ' //4.1.6.2 
          If lnPMAP.HasFlag(PMAP.Group) Then
            Message.WriteMarketGroup(loWriter, .Group)
          End If

          ' The leg count comes first; each leg then has its own map, its market ID, an optional
          ' group, the absolute volume, and an optional delta and price.
          If lnPMAP.HasFlag(PMAP.LegsCount) Then
            Message.Write7BitInt(loWriter, .Legs.Count)
            For i As Integer = 0 To .Legs.Count - 1
              Dim loLeg As MsgMarketDetails.LegItem = .Legs(i)
              If loLeg IsNot Nothing Then
                With loLeg
                  Dim lnLPMAP As LegsPMAP = LegsPMAP.None
                  ' A leg's market ID is tested against the parent market's prefix; the parser
                  ' prepends the prefix built from the parent's exchange and contract IDs.
                  If .MarketID.StartsWith(lsXPrefix) Then lnLPMAP = lnLPMAP Or LegsPMAP.XPrefix
                  If .Group <> 0 Then lnLPMAP = lnLPMAP Or LegsPMAP.Group
                  ' The sign travels in the NegativeVolume bit and the magnitude as a non-negative
                  ' number, e.g. a volume of -2 sets the bit and writes 2.
                  If .Volume < 0 Then lnLPMAP = lnLPMAP Or LegsPMAP.NegativeVolume
                  If .Delta <> "" Then lnLPMAP = lnLPMAP Or LegsPMAP.Delta
                  If .Price.HasValue Then lnLPMAP = lnLPMAP Or LegsPMAP.Price

                  Message.Write7BitInt(loWriter, lnLPMAP)
                  If lnLPMAP.HasFlag(LegsPMAP.XPrefix) Then
                    Message.WriteShortString(loWriter, .MarketID.Substring(lsXPrefix.Length))
                  Else
                    Message.WriteShortString(loWriter, .MarketID)
                  End If
                  If lnLPMAP.HasFlag(LegsPMAP.Group) Then Message.Write7BitInt(loWriter, .Group)
                  Message.Write7BitInt(loWriter, Math.Abs(.Volume))
                  If lnLPMAP.HasFlag(LegsPMAP.Delta) Then Message.WriteShortString(loWriter, .Delta)
                  If lnLPMAP.HasFlag(LegsPMAP.Price) Then Message.Write7BitPriceN(loWriter, .Price)
                End With
              Else
                ' A missing leg still takes a slot in the count: a zero map and an empty ID, which
                ' the parser skips without reading any further leg fields.
                Message.Write7BitInt(loWriter, 0)
                Message.WriteShortString(loWriter, "")
              End If
            Next
          End If
          ' The remaining optional fields follow in a fixed order that ParseMessageBytes repeats
          ' exactly; adding a field in only one of the two places misaligns every later read.
          If lnPMAP.HasFlag(PMAP.Details) Then Message.WriteShortString(loWriter, .Details)
          If lnPMAP.HasFlag(PMAP.StrategyType) Then Message.Write7BitInt(loWriter, .StrategyType)
          If lnPMAP.HasFlag(PMAP.PriceCode) Then Message.WritePriceCode(loWriter, .PriceCode)
          If lnPMAP.HasFlag(PMAP.RealDecimals) Then Message.Write7BitInt(loWriter, .RealDecimals)
          If lnPMAP.HasFlag(PMAP.DisplayDecimals) Then Message.Write7BitInt(loWriter, .DisplayDecimals)
          If lnPMAP.HasFlag(PMAP.ClearingDecimals) Then Message.Write7BitInt(loWriter, .ClearingDecimals)
          If lnPMAP.HasFlag(PMAP.MinCabPrice) Then Message.Write7BitPriceN(loWriter, .MinCabPrice)
          If lnPMAP.HasFlag(PMAP.StrikePrice) Then Message.Write7BitPriceN(loWriter, .StrikePrice)
          If lnPMAP.HasFlag(PMAP.VolumeIncrement) Then Message.Write7BitInt(loWriter, .VolumeIncrement)
          If lnPMAP.HasFlag(PMAP.StrategyRatio) Then Message.WriteShortString(loWriter, .StrategyRatio.ToString(System.Globalization.NumberFormatInfo.InvariantInfo))
          If lnPMAP.HasFlag(PMAP.UnderlyingMarketID) Then Message.WriteShortString(loWriter, .UnderlyingMarketID)
          If lnPMAP.HasFlag(PMAP.VTT) Then Message.WriteVTT(loWriter, .VTT)
          If lnPMAP.HasFlag(PMAP.MaintIntraMargin) Then Message.WriteShortString(loWriter, .MaintIntraMargin.ToString(System.Globalization.NumberFormatInfo.InvariantInfo))
          If lnPMAP.HasFlag(PMAP.MaintMargin) Then Message.WriteShortString(loWriter, .MaintMargin.ToString(System.Globalization.NumberFormatInfo.InvariantInfo))
          If lnPMAP.HasFlag(PMAP.MaintVolScan) Then Message.WriteShortString(loWriter, .MaintVolScan.ToString(System.Globalization.NumberFormatInfo.InvariantInfo))

        End With
      End If

      Return loMemory.ToArray()

    Catch ex As Exception
      ' Any failure is rethrown with the message's XML as the exception text and the original as
      ' inner exception, so the error shows which market could not be encoded.
      Throw New Exception(ToXML, ex)
    End Try
  End Function

  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Dim loMemory As New MemoryStream(pbData)
    Dim loReader As New BinaryReader(loMemory, Encoding.UTF8)
    Dim lnPMAP As PMAP
    Dim lnLPMAP As LegsPMAP

    Message = New MsgMarketDetails()

    With Message
      ' The map is read first; each HasFlag test below decides whether the matching field is
      ' present in the stream.
      lnPMAP = CType(Message.Read7BitInt(loReader), PMAP)
      .MarketID = Message.ReadShortString(loReader)
      ' An empty or blank market ID marks a message written with no details, and parsing stops
      ' before any other field.
      If String.IsNullOrWhiteSpace(.MarketID) Then Exit Sub

      .ExchangeID = Message.ReadExchangeID(loReader)
      .ContractID = Message.ReadShortString(loReader)

      Dim lsXPrefix As String = $"X{.ExchangeID} {.ContractID} "
      ' The prefix can be rebuilt only after ExchangeID and ContractID are read, because it is
      ' made from them.
      If lnPMAP.HasFlag(PMAP.XPrefix) Then .MarketID = lsXPrefix + .MarketID

      .ExpiryDate = Message.Read7BitInt(loReader) + 20000000
      If lnPMAP.HasFlag(PMAP.ContractType) Then
        .ContractType = CType(Message.Read7BitInt(loReader), ContractType)
      Else
        .ContractType = ContractType.ComFuture
      End If
      If lnPMAP.HasFlag(PMAP.Decimals) Then
        .Decimals = Message.Read7BitInt(loReader)
      Else
        .Decimals = 0
      End If
      .MinPriceIncrement = Message.Read7BitPrice(loReader)
      .SetTickValue(Double.Parse(Message.ReadShortString(loReader), System.Globalization.NumberFormatInfo.InvariantInfo), 0)
      .OrderTypes = Message.Read7BitInt(loReader)
      .ActivationDate = Message.Read7BitDatetime(loReader)
      .LastTradingDate = Message.Read7BitDatetime(loReader, .ActivationDate)
      .LastClientUpdateTime = Message.Read7BitDatetime(loReader, .ActivationDate) '  // 4.1.0.0 
      If lnPMAP.HasFlag(PMAP.DelistDate) Then
        .DelistDate = Message.Read7BitDatetime(loReader, .LastTradingDate)
      Else
        .DelistDate = .LastTradingDate
      End If
      If lnPMAP.HasFlag(PMAP.ExchangeDelistDate) Then
        .ExchangeDelistDate = Message.Read7BitDatetime(loReader, .LastTradingDate)
      Else
        .ExchangeDelistDate = .LastTradingDate
      End If
      If lnPMAP.HasFlag(PMAP.MarketRef) Then .MarketRef = Message.ReadShortString(loReader) '  // 4.1.6.1
      If lnPMAP.HasFlag(PMAP.Group) Then .Group = Message.ReadMarketGroup(loReader)

      If lnPMAP.HasFlag(PMAP.LegsCount) Then
        Dim lnIndex, lnCount, lnVolume As Integer
        Dim lnGroup As Integer
        Dim lsMarketID, lsDelta As String
        Dim loPrice As Price?

        ' One is subtracted because the loop bound is inclusive; a count of 0 gives no legs.
        lnCount = Message.Read7BitInt(loReader) - 1
        For lnIndex = 0 To lnCount
          lnLPMAP = CType(Message.Read7BitInt(loReader), LegsPMAP)
          lsMarketID = Message.ReadShortString(loReader)

          ' A blank ID marks a missing leg; none of its other fields were written, so nothing more
          ' is read for it.
          If Not String.IsNullOrWhiteSpace(lsMarketID) Then
            If lnLPMAP.HasFlag(LegsPMAP.XPrefix) Then lsMarketID = lsXPrefix + lsMarketID

            lnGroup = 0
            If lnLPMAP.HasFlag(LegsPMAP.Group) Then lnGroup = Message.Read7BitInt(loReader)

            lnVolume = Message.Read7BitInt(loReader)
            If lnLPMAP.HasFlag(LegsPMAP.NegativeVolume) Then lnVolume = -lnVolume

            lsDelta = ""
            If lnLPMAP.HasFlag(LegsPMAP.Delta) Then lsDelta = Message.ReadShortString(loReader)

            loPrice = Nothing
            If lnLPMAP.HasFlag(LegsPMAP.Price) Then loPrice = Message.Read7BitPriceN(loReader)
            ' The wire position lnIndex is passed as the first argument, and the fourth argument
            ' is always an empty string because that value is not carried in the stream.
            .Legs.Add(lnIndex, lsMarketID, lnVolume, "", lsDelta, loPrice, lnGroup)
          End If
        Next
      End If

      If lnPMAP.HasFlag(PMAP.Details) Then .Details = Message.ReadShortString(loReader)
      If lnPMAP.HasFlag(PMAP.StrategyType) Then .StrategyType = CType(Message.Read7BitInt(loReader), StrategyType)

      If lnPMAP.HasFlag(PMAP.PriceCode) Then .SetPriceCode(Message.ReadPriceCode(loReader), "")
      If lnPMAP.HasFlag(PMAP.RealDecimals) Then .RealDecimals = Message.Read7BitInt(loReader)
      If lnPMAP.HasFlag(PMAP.DisplayDecimals) Then .DisplayDecimals = Message.Read7BitInt(loReader)
      If lnPMAP.HasFlag(PMAP.ClearingDecimals) Then .ClearingDecimals = Message.Read7BitInt(loReader)
      If lnPMAP.HasFlag(PMAP.MinCabPrice) Then .MinCabPrice = Message.Read7BitPriceN(loReader)
      If lnPMAP.HasFlag(PMAP.StrikePrice) Then .StrikePrice = Message.Read7BitPriceN(loReader)
      ' VolumeIncrement defaults to 1 when absent, matching the writer, which omits it only when
      ' it is 1.
      If lnPMAP.HasFlag(PMAP.VolumeIncrement) Then
        .VolumeIncrement = Message.Read7BitInt(loReader)
      Else
        .VolumeIncrement = 1
      End If
      If lnPMAP.HasFlag(PMAP.StrategyRatio) Then .StrategyRatio = Double.Parse(Message.ReadShortString(loReader), System.Globalization.NumberFormatInfo.InvariantInfo)
      If lnPMAP.HasFlag(PMAP.Disabled) Then .Disabled = True
      If lnPMAP.HasFlag(PMAP.UnderlyingMarketID) Then .UnderlyingMarketID = Message.ReadShortString(loReader)

      If lnPMAP.HasFlag(PMAP.VTT) Then .VTT = Message.ReadVTT(loReader)
      If lnPMAP.HasFlag(PMAP.MaintIntraMargin) Then .MaintIntraMargin = Double.Parse(Message.ReadShortString(loReader), System.Globalization.NumberFormatInfo.InvariantInfo)
      If lnPMAP.HasFlag(PMAP.MaintMargin) Then .MaintMargin = Double.Parse(Message.ReadShortString(loReader), System.Globalization.NumberFormatInfo.InvariantInfo)
      If lnPMAP.HasFlag(PMAP.MaintVolScan) Then .MaintVolScan = Double.Parse(Message.ReadShortString(loReader), System.Globalization.NumberFormatInfo.InvariantInfo)

      ' Details is restored from StrikePrice last, because StrikePrice is read only a few fields
      ' earlier; doing this before that read would use an unset strike.
      If lnPMAP.HasFlag(PMAP.DetailsIsStrike) Then .Details = Price.ToInvariant(.StrikePrice)
    End With
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Return Message.ToXML()
  End Function
End Class
