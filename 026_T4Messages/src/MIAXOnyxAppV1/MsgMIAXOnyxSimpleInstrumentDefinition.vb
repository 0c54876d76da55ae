' Describes one tradable instrument as fixed-width binary and as XML. It covers the underlying
' asset, product group, exchange, sizes, tick, unit of measure, settlement and limit prices and
' collar settings, plus contract dates and option terms from version 2 on. InitMessageData
' supplies defaults for the exchange code, ID source, futures type, currency bytes and match
' algorithm. BuildMessageBytes writes every field and then a 16-byte zero trailer.
' ParseMessageBytes reads the same order, gates the date and option block on MessageVersion and
' then skips 16 bytes. The text fields use fixed widths of 4, 6, 4 and 5, which the builder and
' parser must share.
Imports System.IO
Imports System.Xml

Namespace MIAXOnyxAppV1

    ''' <summary>New Simple Instrument Definition
    ''' 2.7.13
    ''' </summary>
    <CLSCompliant(False)>
    Public Class MsgMIAXOnyxSimpleInstrumentDefinition : Inherits MsgMIAXDoM

        Public Timestamp As DateTime

        Public InstrumentID As UInt32

        Public UnderlyingAssetType As OnyxAssetType

        ''' <summary>
        ''' Held in a 4-byte padded slot on the wire; the width passed to WritePaddedString and
        ''' ReadPaddedString is what bounds it.
        ''' </summary>
        Public UnderlyingAsset As String

        ''' <summary>
        ''' Occupies 6 bytes on the wire, the widest of the padded text slots.
        ''' </summary>
        Public ProductGroupCode As String

        Public Exchange As String

        Public InstrumentIDSource As OnyxInstrumentIDSource

        Public InstrumentType As OnyxInstrumentType

        ''' <summary>
        ''' Carried through unchanged: it is written, read and shown in the XML, but not interpreted
        ''' here.
        ''' </summary>
        Public Reserved As UInt32

        ''' <summary>
        ''' A single raw byte rather than an enum, written and read with the one-byte overloads.
        ''' </summary>
        Public Currency As Byte

        Public SettlementCurrency As Byte

        Public MatchAlgorithm As OnyxMatchAlgorithm

        Public MinimumSize As UInt32

        Public MaximumSize As UInt32

        ''' <summary>
        ''' Decimal in memory, carried on the wire through the Price9 codec like the other prices.
        ''' </summary>
        Public Tick As Decimal

        Public UnitOfMeasure As String

        Public UnitOfMeasureQuantity As UInt32

        Public SettlementPrice As Decimal

        Public SettlementPriceTypeCalcMethod As OnyxSettlementPriceTypeCalcMethod

        Public TotalVolume As UInt32

        Public OpenInterestQuantity As UInt32

        Public HighLimitPrice As Decimal

        Public LowLimitPrice As Decimal

        Public TradingCollarVariationType As OnyxTradingCollarVariationType

        Public TradingCollarVariation As Decimal

        ''' <summary>
        ''' A raw 4-byte number moved to and from the wire without any DateTime conversion; the XML
        ''' shows the same integer.
        ''' </summary>
        Public ContractDate As UInt32   'was uint16

        Public MaturityDate As UInt32   'was uint16

        Public ValuationDate As UInt32  'was uint16

        Public FirstTradeDate As UInt32 'was uint16

        Public FirstNoticeDate As UInt32    'was uint16

        Public LastNoticeDate As UInt32 'was uint16

        Public FirstDeliveryDate As UInt32  'was uint16

        Public LastDeliveryDate As UInt32   'was uint16

        Public OptionStrikePrice As Decimal

        Public OptionStrikeCurrency As Byte

        Public OptionType As Byte

        Public OptionExpirationType As Byte

        ''' <summary>
        ''' The last field before the trailer, read only when MessageVersion is above 1.
        ''' </summary>
        Public UnderlyingFutureInstrumentID As UInt32

        ''' <summary>
        ''' Sixteen zero bytes appended after UnderlyingFutureInstrumentID, forming the trailer the
        ''' parser skips.
        ''' </summary>
        Private Shared ReadOnly Padding() As Byte = New Byte(15) {}

        Public Overrides ReadOnly Property DoMMessageType As MIAXDoMMessageType
            Get
                Return MIAXDoMMessageType.SimpleInstrumentDefinition
            End Get
        End Property

        Public Sub New()
            MyBase.New(MessageType.MIAXOnyxSimpleInstrumentDefinition, MessageCategory.Misc)
        End Sub

        Public Sub New(piMessageVersion As Short, pbData() As Byte)
            MyBase.New(MessageType.MIAXOnyxSimpleInstrumentDefinition, MessageCategory.Misc, piMessageVersion, pbData)
        End Sub


        Protected Overrides Sub InitMessageData()

            ' ParseMessageBytes also assigns each of these six fields from the payload.
            Exchange = "XMGE"
            InstrumentIDSource = OnyxInstrumentIDSource.Exchange
            InstrumentType = OnyxInstrumentType.Futures
            ' AscW returns the UTF-16 code of "U", which is 85 and fits in the Byte field.
            Currency = AscW("U") 'USD
            SettlementCurrency = AscW("U") 'USD
            MatchAlgorithm = OnyxMatchAlgorithm.Price

        End Sub

        Protected Overrides Function BuildMessageBytes() As Byte()

            Dim oStream As New MemoryStream()
            Dim oWriter As New BinaryWriter(oStream)

            WriteTimestamp(oWriter, Timestamp)
            oWriter.Write(InstrumentID)
            ' The enum must serialize as one byte because the parser reads it back with ReadByte.
            ' The same holds for every enum written in this method.
            oWriter.Write(UnderlyingAssetType)
            WritePaddedString(oWriter, UnderlyingAsset, 4)
            WritePaddedString(oWriter, ProductGroupCode, 6)
            WritePaddedString(oWriter, Exchange, 4)
            oWriter.Write(InstrumentIDSource)
            oWriter.Write(InstrumentType)
            oWriter.Write(Reserved)
            oWriter.Write(Currency)
            oWriter.Write(SettlementCurrency)
            oWriter.Write(MatchAlgorithm)
            oWriter.Write(MinimumSize)
            oWriter.Write(MaximumSize)
            ' Tick, SettlementPrice, both limit prices, TradingCollarVariation and
            ' OptionStrikePrice all go through WritePrice9, matching ReadPrice9 in the parser.
            WritePrice9(oWriter, Tick)
            WritePaddedString(oWriter, UnitOfMeasure, 5)
            oWriter.Write(UnitOfMeasureQuantity)
            WritePrice9(oWriter, SettlementPrice)
            oWriter.Write(SettlementPriceTypeCalcMethod)
            oWriter.Write(TotalVolume)
            oWriter.Write(OpenInterestQuantity)
            WritePrice9(oWriter, HighLimitPrice)
            WritePrice9(oWriter, LowLimitPrice)
            oWriter.Write(TradingCollarVariationType)
            WritePrice9(oWriter, TradingCollarVariation)
            ' The date and option block is written whatever the version, so the output has the
            ' layout the parser expects when MessageVersion is greater than 1. That block is eight
            ' 4-byte dates (32 bytes), a price, three single bytes and a 4-byte instrument ID.
            oWriter.Write(ContractDate)
            oWriter.Write(MaturityDate)
            oWriter.Write(ValuationDate)
            oWriter.Write(FirstTradeDate)
            oWriter.Write(FirstNoticeDate)
            oWriter.Write(LastNoticeDate)
            oWriter.Write(FirstDeliveryDate)
            oWriter.Write(LastDeliveryDate)
            WritePrice9(oWriter, OptionStrikePrice)
            oWriter.Write(OptionStrikeCurrency)
            oWriter.Write(OptionType)
            oWriter.Write(OptionExpirationType)
            oWriter.Write(UnderlyingFutureInstrumentID)
            ' Writes the 16-byte trailer; ParseMessageBytes skips exactly this many bytes at the
            ' end.
            oWriter.Write(Padding)

            Return oStream.ToArray

        End Function

        Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())

            Using oReader = New BinaryReader(New MemoryStream(pbData))
                Timestamp = ReadTimestamp(oReader)
                InstrumentID = oReader.ReadUInt32()
                UnderlyingAssetType = oReader.ReadByte()
                ' These widths must equal those in BuildMessageBytes (4, 6, 4, then 5 for
                ' UnitOfMeasure), or every later field is read from the wrong offset.
                UnderlyingAsset = ReadPaddedString(oReader, 4)
                ProductGroupCode = ReadPaddedString(oReader, 6)
                Exchange = ReadPaddedString(oReader, 4)
                InstrumentIDSource = oReader.ReadByte()
                InstrumentType = oReader.ReadByte()
                Reserved = oReader.ReadUInt32()
                Currency = oReader.ReadByte()
                SettlementCurrency = oReader.ReadByte()
                MatchAlgorithm = oReader.ReadByte()
                MinimumSize = oReader.ReadUInt32()
                MaximumSize = oReader.ReadUInt32()
                Tick = ReadPrice9(oReader)
                UnitOfMeasure = ReadPaddedString(oReader, 5)
                UnitOfMeasureQuantity = oReader.ReadUInt32()
                SettlementPrice = ReadPrice9(oReader)
                SettlementPriceTypeCalcMethod = oReader.ReadByte()
                TotalVolume = oReader.ReadUInt32()
                OpenInterestQuantity = oReader.ReadUInt32()
                HighLimitPrice = ReadPrice9(oReader)
                LowLimitPrice = ReadPrice9(oReader)
                TradingCollarVariationType = oReader.ReadByte()
                ' For MessageVersion 1 or below, the payload goes straight from
                ' TradingCollarVariation to the 16-byte trailer.
                TradingCollarVariation = ReadPrice9(oReader)
                If MessageVersion > 1 Then
                    ContractDate = oReader.ReadUInt32()
                    MaturityDate = oReader.ReadUInt32()
                    ValuationDate = oReader.ReadUInt32()
                    FirstTradeDate = oReader.ReadUInt32()
                    FirstNoticeDate = oReader.ReadUInt32()
                    LastNoticeDate = oReader.ReadUInt32()
                    FirstDeliveryDate = oReader.ReadUInt32()
                    LastDeliveryDate = oReader.ReadUInt32()
                    OptionStrikePrice = ReadPrice9(oReader)
                    OptionStrikeCurrency = oReader.ReadByte()
                    OptionType = oReader.ReadByte()
                    OptionExpirationType = oReader.ReadByte()
                    UnderlyingFutureInstrumentID = oReader.ReadUInt32()
                Else
                    ' Zeroing these fields, rather than leaving them alone, stops values from an
                    ' earlier parse on this instance from surviving a version 1 parse.
                    ContractDate = 0
                    MaturityDate = 0
                    ValuationDate = 0
                    FirstTradeDate = 0
                    FirstNoticeDate = 0
                    LastNoticeDate = 0
                    FirstDeliveryDate = 0
                    LastDeliveryDate = 0
                    OptionStrikePrice = 0
                    OptionStrikeCurrency = 0
                    OptionType = 0
                    OptionExpirationType = 0
                    UnderlyingFutureInstrumentID = 0
                End If
                ' ReadBytes returns fewer bytes instead of throwing when the stream ends early, so
                ' a payload missing part of the trailer still parses.
                oReader.ReadBytes(16)
            End Using
        End Sub

        Protected Overrides Function BuildMessageXML() As String

            Dim oXD = New XmlDocument
            Dim oRoot As XmlNode = oXD.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
            oXD.AppendChild(oRoot)

            XMLUtil.SaveAttribute(oRoot, "MessageType", Me.MessageType.ToString)
            XMLUtil.SaveAttribute(oRoot, "Timestamp", Timestamp.ToString("o"))
            XMLUtil.SaveAttribute(oRoot, "InstrumentID", InstrumentID)
            ' Enum fields are written by name. Currency, SettlementCurrency and the option bytes
            ' appear as plain numbers, for example 85 for a default currency.
            XMLUtil.SaveAttribute(oRoot, "UnderlyingAssetType", UnderlyingAssetType.ToString)
            XMLUtil.SaveAttribute(oRoot, "UnderlyingAsset", UnderlyingAsset)
            XMLUtil.SaveAttribute(oRoot, "ProductGroupCode", ProductGroupCode)
            XMLUtil.SaveAttribute(oRoot, "Exchange", Exchange)
            XMLUtil.SaveAttribute(oRoot, "InstrumentIDSource", InstrumentIDSource.ToString)
            XMLUtil.SaveAttribute(oRoot, "InstrumentType", InstrumentType.ToString)
            XMLUtil.SaveAttribute(oRoot, "Reserved", Reserved)
            XMLUtil.SaveAttribute(oRoot, "Currency", Currency)
            XMLUtil.SaveAttribute(oRoot, "SettlementCurrency", SettlementCurrency)
            XMLUtil.SaveAttribute(oRoot, "MatchAlgorithm", MatchAlgorithm.ToString)
            XMLUtil.SaveAttribute(oRoot, "MinimumSize", MinimumSize)
            XMLUtil.SaveAttribute(oRoot, "MaximumSize", MaximumSize)
            XMLUtil.SaveAttribute(oRoot, "Tick", Tick)
            XMLUtil.SaveAttribute(oRoot, "UnitOfMeasure", UnitOfMeasure)
            XMLUtil.SaveAttribute(oRoot, "UnitOfMeasureQuantity", UnitOfMeasureQuantity)
            XMLUtil.SaveAttribute(oRoot, "SettlementPrice", SettlementPrice)
            XMLUtil.SaveAttribute(oRoot, "SettlementPriceTypeCalcMethod", SettlementPriceTypeCalcMethod.ToString)
            XMLUtil.SaveAttribute(oRoot, "TotalVolume", TotalVolume)
            XMLUtil.SaveAttribute(oRoot, "OpenInterestQuantity", OpenInterestQuantity)
            XMLUtil.SaveAttribute(oRoot, "HighLimitPrice", HighLimitPrice)
            XMLUtil.SaveAttribute(oRoot, "LowLimitPrice", LowLimitPrice)
            XMLUtil.SaveAttribute(oRoot, "TradingCollarVariationType", TradingCollarVariationType.ToString)
            XMLUtil.SaveAttribute(oRoot, "TradingCollarVariation", TradingCollarVariation)
            ' The dates appear as the raw integers held on the wire, and a version 1 parse shows
            ' each of them as 0.
            XMLUtil.SaveAttribute(oRoot, "ContractDate", ContractDate)
            XMLUtil.SaveAttribute(oRoot, "MaturityDate", MaturityDate)
            XMLUtil.SaveAttribute(oRoot, "ValuationDate", ValuationDate)
            XMLUtil.SaveAttribute(oRoot, "FirstTradeDate", FirstTradeDate)
            XMLUtil.SaveAttribute(oRoot, "FirstNoticeDate", FirstNoticeDate)
            XMLUtil.SaveAttribute(oRoot, "LastNoticeDate", LastNoticeDate)
            XMLUtil.SaveAttribute(oRoot, "FirstDeliveryDate", FirstDeliveryDate)
            XMLUtil.SaveAttribute(oRoot, "LastDeliveryDate", LastDeliveryDate)
            XMLUtil.SaveAttribute(oRoot, "OptionStrikePrice", OptionStrikePrice)
            XMLUtil.SaveAttribute(oRoot, "OptionStrikeCurrency", OptionStrikeCurrency)
            XMLUtil.SaveAttribute(oRoot, "OptionType", OptionType)
            XMLUtil.SaveAttribute(oRoot, "OptionExpirationType", OptionExpirationType)
            XMLUtil.SaveAttribute(oRoot, "UnderlyingFutureInstrumentID", UnderlyingFutureInstrumentID)

            Return oRoot.OuterXml
        End Function


    End Class

End Namespace
