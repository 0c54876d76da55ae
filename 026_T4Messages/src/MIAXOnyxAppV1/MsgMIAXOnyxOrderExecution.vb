' Carries one trade execution between a buy order and a sell order on an instrument, converting
' between public fields, a little-endian binary payload and an XML attribute dump.
' BuildMessageBytes and ParseMessageBytes walk the same field order, so a field that is added or
' moved must change in both together. The parser gates its last three fields on MessageVersion.
' Versions 1 and below stop after Size and zero TradeType, ComplexTradeID and InstrumentType,
' while later versions read them. Timestamp, TradeDate and Price go through shared helper codecs
' whose byte widths must agree on both sides.
Imports System.IO
Imports System.Xml

Namespace MIAXOnyxAppV1

    ''' <summary> Order Execution (E)
    ''' 2.7.1
    ''' </summary>
    <CLSCompliant(False)>
    Public Class MsgMIAXOnyxOrderExecution : Inherits MsgMIAXDoM

        Public Timestamp As DateTime

        Public TradeDate As DateTime

        Public InstrumentID As UInt32

        Public BuyOrderID As UInt64

        Public SellOrderID As UInt64

        Public AggressorSide As OnyxAggressorSide

        Public TradeID As UInt64

        Public CorrectionNumber As Byte

        Public Price As Decimal

        Public Size As UInt32

        Public TradeType As OnyxTradeType

        ''' <summary>
        ''' Filled from the payload only when MessageVersion is greater than 1; otherwise the parser
        ''' sets it to 0.
        ''' </summary>
        Public ComplexTradeID As UInt32

        Public InstrumentType As OnyxInstrumentType

        Public Overrides ReadOnly Property DoMMessageType As MIAXDoMMessageType
            Get
                Return MIAXDoMMessageType.OrderExecutionMessage
            End Get
        End Property

        Public Sub New()
            MyBase.New(MessageType.MIAXOnyxOrderExecution, MessageCategory.Misc)
        End Sub

        Public Sub New(piMessageVersion As Short, pbData() As Byte)
            MyBase.New(MessageType.MIAXOnyxOrderExecution, MessageCategory.Misc, piMessageVersion, pbData)
        End Sub

        Protected Overrides Sub InitMessageData()
        End Sub

        Protected Overrides Function BuildMessageBytes() As Byte()
            Dim oStream As New MemoryStream()
            Dim oWriter As New BinaryWriter(oStream)

            WriteTimestamp(oWriter, Timestamp)
            WriteTradeDate(oWriter, TradeDate)
            oWriter.Write(InstrumentID)
            oWriter.Write(BuyOrderID)
            oWriter.Write(SellOrderID)
            ' The parser reads this back with ReadByte, so the Write overload chosen for the enum
            ' must emit exactly one byte or every later field shifts.
            oWriter.Write(AggressorSide)
            oWriter.Write(TradeID)
            oWriter.Write(CorrectionNumber)
            ' Between TradeDate and this price sit 30 fixed bytes: 4 for InstrumentID, 8 each for
            ' BuyOrderID, SellOrderID and TradeID, and 1 each for AggressorSide and
            ' CorrectionNumber.
            WritePrice9(oWriter, Price)
            oWriter.Write(Size)
            ' The trailing fields are written whatever the version. The output therefore matches
            ' the layout the parser expects for MessageVersion 2 or later, adding 6 bytes (1 + 4 +
            ' 1).
            oWriter.Write(TradeType)
            oWriter.Write(ComplexTradeID)
            oWriter.Write(InstrumentType)

            Return oStream.ToArray
        End Function

        Protected Overrides Sub ParseMessageBytes(pbData As Byte())
            Using oReader = New BinaryReader(New MemoryStream(pbData))
                Timestamp = ReadTimestamp(oReader)
                TradeDate = ReadTradeDate(oReader)
                InstrumentID = oReader.ReadUInt32()
                BuyOrderID = oReader.ReadUInt64()
                SellOrderID = oReader.ReadUInt64()
                AggressorSide = oReader.ReadByte()
                TradeID = oReader.ReadUInt64()
                CorrectionNumber = oReader.ReadByte()
                Price = ReadPrice9(oReader)
                Size = oReader.ReadUInt32()
                ' Version 1 payloads end after Size. Zeroing the trailing fields stops values from
                ' an earlier parse on this instance from surviving.
                If MessageVersion > 1 Then
                    TradeType = oReader.ReadByte()
                    ComplexTradeID = oReader.ReadUInt32()
                    InstrumentType = oReader.ReadByte()
                Else
                    TradeType = 0
                    ComplexTradeID = 0
                    InstrumentType = 0
                End If
            End Using
        End Sub

        Protected Overrides Function BuildMessageXML() As String

            Dim oXD = New XmlDocument
            Dim oRoot As XmlNode = oXD.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
            oXD.AppendChild(oRoot)

            XMLUtil.SaveAttribute(oRoot, "MessageType", Me.MessageType.ToString)
            ' The "o" format gives a round-trip ISO 8601 string, while TradeDate and the numeric
            ' fields are passed as values for SaveAttribute to format.
            XMLUtil.SaveAttribute(oRoot, "Timestamp", Timestamp.ToString("o"))
            XMLUtil.SaveAttribute(oRoot, "TradeDate", TradeDate)
            XMLUtil.SaveAttribute(oRoot, "InstrumentID", InstrumentID)
            XMLUtil.SaveAttribute(oRoot, "BuyOrderID", BuyOrderID)
            XMLUtil.SaveAttribute(oRoot, "SellOrderID", SellOrderID)
            XMLUtil.SaveAttribute(oRoot, "AggressorSide", AggressorSide.ToString)
            XMLUtil.SaveAttribute(oRoot, "TradeID", TradeID)
            XMLUtil.SaveAttribute(oRoot, "CorrectionNumber", CorrectionNumber)
            XMLUtil.SaveAttribute(oRoot, "Price", Price)
            XMLUtil.SaveAttribute(oRoot, "Size", Size)
            XMLUtil.SaveAttribute(oRoot, "TradeType", TradeType.ToString)
            XMLUtil.SaveAttribute(oRoot, "ComplexTradeID", ComplexTradeID)
            XMLUtil.SaveAttribute(oRoot, "InstrumentType", InstrumentType)

            Return oRoot.OuterXml
        End Function

    End Class

End Namespace
