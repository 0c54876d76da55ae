' Describes a multi-leg instrument: a fixed block of instrument attributes followed by a variable
' list of legs, each naming a component instrument with its ratio and side. BuildMessageBytes
' writes the block, 16 bytes of padding, a one-byte leg count and then each leg. ParseMessageBytes
' reads the same sequence back, and BuildMessageXML nests the legs under a Legs element. Several
' text fields are fixed-width padded strings whose widths must match on both paths. MessageVersion
' decides how each leg's tail is read: above 1 it carries a two-byte maturity date, at 1 it does
' not.
#If NET8_0_OR_GREATER Then
Imports System.IO
Namespace MIAXOnyxAppV1
''' <summary>
''' Represents a MIAX Onyx Complex Instrument Definition message, containing information about a options spread or multi-leg combination.
''' </summary>
<CLSCompliant(False)>
Public Class MsgMIAXOnyxComplexInstrumentDefinition
    Inherits MsgMIAXDoM

#Region "Properties"

    Public Overrides ReadOnly Property DoMMessageType As MIAXDoMMessageType
        Get
            Return MIAXDoMMessageType.ComplexInstrumentDefinition
        End Get
    End Property

    ' Public Actual Properties

    Public Timestamp As Date
    Public InstrumentID As UInt32
    Public UnderlyingAssetType As OnyxAssetType
    Public UnderlyingAsset As String
    Public ProductGroupCode As String
    Public SpreadType As OnyxSpreadType
    Public Exchange As String
    Public InstrumentIDSource As OnyxInstrumentIDSource
    Public InstrumentType As OnyxInstrumentType
    Public Currency As Byte
    Public SettlementCurrency As Byte
    Public MatchAlgorithm As OnyxMatchAlgorithm
    Public MinimumSize As UInt32
    Public MaximumSize As UInt32
    Public Tick As Decimal
    Public UnitOfMeasure As String
    Public UnitOfMeasureQuantity As UInt32
    Public TradingCollarVariationType As OnyxTradingCollarVariationType
    Public TradingCollarVariation As Decimal
    ''' <summary>
    ''' Created by InitMessageData or replaced by ParseMessageBytes. BuildMessageBytes and
    ''' BuildMessageXML both iterate it, so it must not be Nothing when they run.
    ''' </summary>
    Public Legs As List(Of ComplexInstrumentLeg)

    ''' <summary>
    ''' One leg of the definition. Its shared arrays are the zero-filled gaps written around
    ''' MaturityDate, four bytes before it and six after.
    ''' </summary>
    Public Class ComplexInstrumentLeg
        Public InstrumentID As UInt32
        Public LegRatioAndSide As Int32
        ''' <summary>
        ''' Held as UInt32, but the wire field is only two bytes, so values above 65535 cannot be
        ''' carried.
        ''' </summary>
        Public MaturityDate As UInt32
        ''' <summary>
        ''' New Byte(3) declares an upper bound of 3, giving four zero bytes; the Padding below, New
        ''' Byte(5), gives six.
        ''' </summary>
        Public Shared ReadOnly PaddingFirst() As Byte = New Byte(3) {}
        Friend Shared ReadOnly Padding() As Byte = New Byte(5) {}
    End Class

    ''' <summary>
    ''' Sixteen zero bytes written after TradingCollarVariation; ParseMessageBytes skips the same 16
    ''' with ReadBytes(16).
    ''' </summary>
    Private Shared ReadOnly Padding() As Byte = New Byte(15) {}

#End Region ' Properties

#Region "Construction"
    Public Sub New()
        MyBase.New(MessageType.MIAXOnyxComplexInstrumentDefinition, MessageCategory.Misc)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.MIAXOnyxComplexInstrumentDefinition, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub
#End Region ' Construction

#Region "Implementation of abstract classes"

    ''' <summary>
    ''' Sets defaults for a message built in code: a fixed exchange code, the ID source, futures as
    ''' instrument type, 85 in both currency bytes, the price match algorithm and an empty leg list.
    ''' ParseMessageBytes overwrites every one of these fields.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        Exchange = "XMGE"
        InstrumentIDSource = OnyxInstrumentIDSource.Exchange
        InstrumentType = OnyxInstrumentType.Futures
        Currency = 85
        SettlementCurrency = 85
        MatchAlgorithm = OnyxMatchAlgorithm.Price
        Legs = New List(Of ComplexInstrumentLeg)
    End Sub

    ''' <summary>
    ''' Writes the fixed block, the padding, the count and the legs in one pass. Each leg takes 20
    ''' bytes (4 ID, 4 ratio and side, 4 padding, 2 maturity, 6 padding), so three legs add 1 + 60
    ''' bytes after the padding.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim poStream As New MemoryStream
        Dim poWriter As New BinaryWriter(poStream)

        WriteTimestamp(poWriter, Timestamp)
        poWriter.Write(InstrumentID)
        poWriter.Write(UnderlyingAssetType)
        ' The widths here (4, 6, 4, and later 5 for UnitOfMeasure) must equal those
        ' ReadPaddedString uses in parsing, or every later field shifts.
        WritePaddedString(poWriter, UnderlyingAsset, 4)
        WritePaddedString(poWriter, ProductGroupCode, 6)
        poWriter.Write(SpreadType)
        WritePaddedString(poWriter, Exchange, 4)
        poWriter.Write(InstrumentIDSource)
        poWriter.Write(InstrumentType)
        poWriter.Write(Currency)
        poWriter.Write(SettlementCurrency)
        poWriter.Write(MatchAlgorithm)
        poWriter.Write(MinimumSize)
        poWriter.Write(MaximumSize)
        WritePrice9(poWriter, Tick)
        WritePaddedString(poWriter, UnitOfMeasure, 5)
        poWriter.Write(UnitOfMeasureQuantity)
        poWriter.Write(TradingCollarVariationType)
        WritePrice9(poWriter, TradingCollarVariation)
        poWriter.Write(Padding)
        ' The leg count is one byte, so at most 255 legs fit. Legs is created by parsing or by
        ' InitMessageData, so a message built in code starts with an empty list.
        poWriter.Write(CByte(Legs.Count))
        For Each lfDepth In Legs
            poWriter.Write(lfDepth.InstrumentID)
            poWriter.Write(lfDepth.LegRatioAndSide)
            poWriter.Write(ComplexInstrumentLeg.PaddingFirst)
            ' CUShort narrows the UInt32 MaturityDate to the two-byte field. Under VB's default
            ' overflow checking, a value above 65535 throws OverflowException and the build fails.
            poWriter.Write(CUShort(lfDepth.MaturityDate))
            poWriter.Write(ComplexInstrumentLeg.Padding)
        Next
        Return poStream.ToArray
    End Function

    ''' <summary>
    ''' Reads the layout BuildMessageBytes writes. A payload shorter than the fixed block plus its
    ''' declared legs makes a primitive read throw EndOfStreamException.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Using poReader As New BinaryReader(New MemoryStream(pbData))
            Timestamp = ReadTimestamp(poReader)
            InstrumentID = poReader.ReadUInt32()
            UnderlyingAssetType = CType(poReader.ReadByte(), OnyxAssetType)
            UnderlyingAsset = ReadPaddedString(poReader, 4)
            ProductGroupCode = ReadPaddedString(poReader, 6)
            SpreadType = CType(poReader.ReadByte(), OnyxSpreadType)
            Exchange = ReadPaddedString(poReader, 4)
            InstrumentIDSource = CType(poReader.ReadByte(), OnyxInstrumentIDSource)
            InstrumentType = CType(poReader.ReadByte(), OnyxInstrumentType)
            Currency = poReader.ReadByte()
            SettlementCurrency = poReader.ReadByte()
            MatchAlgorithm = CType(poReader.ReadByte(), OnyxMatchAlgorithm)
            MinimumSize = poReader.ReadUInt32()
            MaximumSize = poReader.ReadUInt32()
            Tick = ReadPrice9(poReader)
            UnitOfMeasure = ReadPaddedString(poReader, 5)
            UnitOfMeasureQuantity = poReader.ReadUInt32()
            TradingCollarVariationType = CType(poReader.ReadByte(), OnyxTradingCollarVariationType)
            TradingCollarVariation = ReadPrice9(poReader)
            ' Skips the 16 padding bytes. ReadBytes returns fewer bytes rather than throwing when
            ' data is short, so a shortfall only surfaces at the next read.
            poReader.ReadBytes(16)
            ' The count is one unsigned byte, 0 to 255; zero yields an empty list and no leg
            ' reads.
            Dim legCount As Integer = poReader.ReadByte()
            ' Capacity is set to legCount so the list does not regrow, and the new list replaces
            ' any earlier Legs.
            Legs = New List(Of ComplexInstrumentLeg)(legCount)

            For i As Integer = 0 To legCount - 1
                Dim newLeg As New ComplexInstrumentLeg()
                newLeg.InstrumentID = poReader.ReadUInt32()
                newLeg.LegRatioAndSide = poReader.ReadInt32()
                ' Legs above version 1 are 20 bytes: 4 padding, the two-byte maturity date, then 6
                ' padding. Version 1 legs are 16 bytes with 8 trailing bytes and no date, so
                ' MaturityDate stays 0. For example, two legs span 40 bytes after the count in
                ' version 2 but 32 in version 1.
                If MessageVersion > 1 Then
                    poReader.ReadBytes(4)
                    newLeg.MaturityDate = poReader.ReadUInt16()
                    poReader.ReadBytes(6)
                Else
                    newLeg.MaturityDate = 0
                    poReader.ReadBytes(8)
                End If
                Legs.Add(newLeg)
            Next
        End Using
    End Sub


    ''' <summary>
    ''' Always adds a Legs child element, empty when there are no legs, and each leg becomes a Leg
    ''' element with three attributes.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim poDoc As New Xml.XmlDocument

        Dim poMsgNode As Xml.XmlNode
        poMsgNode = poDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        poDoc.AppendChild(poMsgNode)
        XMLUtil.SaveAttribute(poMsgNode, "MessageType", MessageType.ToString)
        XMLUtil.SaveAttribute(poMsgNode, "Timestamp", Timestamp.ToString("o"))
        XMLUtil.SaveAttribute(poMsgNode, "InstrumentID", InstrumentID)
        XMLUtil.SaveAttribute(poMsgNode, "UnderlyingAssetType", UnderlyingAssetType.ToString)
        XMLUtil.SaveAttribute(poMsgNode, "UnderlyingAsset", UnderlyingAsset)
        XMLUtil.SaveAttribute(poMsgNode, "ProductGroupCode", ProductGroupCode)
        XMLUtil.SaveAttribute(poMsgNode, "SpreadType", SpreadType.ToString)
        XMLUtil.SaveAttribute(poMsgNode, "Exchange", Exchange)
        XMLUtil.SaveAttribute(poMsgNode, "InstrumentIDSource", InstrumentIDSource.ToString)
        XMLUtil.SaveAttribute(poMsgNode, "InstrumentType", InstrumentType.ToString)
        ' Currency and SettlementCurrency are saved as raw byte numbers, while the enum-typed
        ' fields around them are saved by name.
        XMLUtil.SaveAttribute(poMsgNode, "Currency", Currency)
        XMLUtil.SaveAttribute(poMsgNode, "SettlementCurrency", SettlementCurrency)
        XMLUtil.SaveAttribute(poMsgNode, "MatchAlgorithm", MatchAlgorithm.ToString)
        XMLUtil.SaveAttribute(poMsgNode, "MinimumSize", MinimumSize)
        XMLUtil.SaveAttribute(poMsgNode, "MaximumSize", MaximumSize)
        XMLUtil.SaveAttribute(poMsgNode, "Tick", Tick)
        XMLUtil.SaveAttribute(poMsgNode, "UnitOfMeasure", UnitOfMeasure)
        XMLUtil.SaveAttribute(poMsgNode, "UnitOfMeasureQuantity", UnitOfMeasureQuantity)
        XMLUtil.SaveAttribute(poMsgNode, "TradingCollarVariationType", TradingCollarVariationType.ToString)
        XMLUtil.SaveAttribute(poMsgNode, "TradingCollarVariation", TradingCollarVariation)
        Dim paramsNode As Xml.XmlNode = poMsgNode.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "Legs", "")
        poMsgNode.AppendChild(paramsNode)
        For Each lfDepth In Legs
            Dim oItem As Xml.XmlNode = poMsgNode.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "Leg", "")
            paramsNode.AppendChild(oItem)
            XMLUtil.SaveAttribute(oItem, "InstrumentID", lfDepth.InstrumentID)
            XMLUtil.SaveAttribute(oItem, "LegRatioAndSide", lfDepth.LegRatioAndSide)
            XMLUtil.SaveAttribute(oItem, "MaturityDate", lfDepth.MaturityDate)
        Next

        Return poMsgNode.OuterXml
    End Function

#End Region ' Implementation of abstract classes

End Class
End Namespace
#End If
