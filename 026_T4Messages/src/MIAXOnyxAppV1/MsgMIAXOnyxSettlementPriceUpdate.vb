' Reports a settlement price for one instrument on a trade date, together with the price's type
' and the method used to calculate it. The byte builder and parser follow the same order:
' timestamp, trade date, 4-byte instrument ID, price, then two one-byte enum codes. Neither checks
' MessageVersion, so every version is handled with this one layout. The XML form shows the same
' values, with the two enums written by name.
Imports System.IO
Imports System.Xml

Namespace MIAXOnyxAppV1

    ''' <summary>Settlement Price Update (v)
    ''' 2.7.6
    ''' </summary>
    <CLSCompliant(False)>
    Public Class MsgMIAXOnyxSettlementPriceUpdate : Inherits MsgMIAXDoM

        Public Timestamp As DateTime

        Public TradeDate As DateTime

        Public InstrumentID As UInt32

        Public SettlementPrice As Decimal

        Public SettlementPriceType As OnyxSettlementPriceType

        Public SettlementPriceTypeCalcMethod As OnyxSettlementPriceTypeCalcMethod

        Public Overrides ReadOnly Property DoMMessageType As MIAXDoMMessageType
            Get
                Return MIAXDoMMessageType.SettlementPriceUpdate
            End Get
        End Property

        Public Sub New()
            MyBase.New(MessageType.MIAXOnyxSettlementPriceUpdate, MessageCategory.Misc)
        End Sub

        Public Sub New(piMessageVersion As Short, pbData() As Byte)
            MyBase.New(MessageType.MIAXOnyxSettlementPriceUpdate, MessageCategory.Misc, piMessageVersion, pbData)
        End Sub

        Protected Overrides Sub InitMessageData()
        End Sub

        Protected Overrides Function BuildMessageBytes() As Byte()
            Dim oStream As New MemoryStream()
            Dim oWriter As New BinaryWriter(oStream)

            WriteTimestamp(oWriter, Timestamp)
            WriteTradeDate(oWriter, TradeDate)
            oWriter.Write(InstrumentID)
            ' This uses the same WritePrice9/ReadPrice9 pair as the trade prices elsewhere in this
            ' namespace. The precision kept on the wire is whatever that codec preserves.
            WritePrice9(oWriter, SettlementPrice)
            oWriter.Write(SettlementPriceType)
            oWriter.Write(SettlementPriceTypeCalcMethod)

            Return oStream.ToArray
        End Function

        Protected Overrides Sub ParseMessageBytes(pbData As Byte())
            Using oReader = New BinaryReader(New MemoryStream(pbData))
                Timestamp = ReadTimestamp(oReader)
                TradeDate = ReadTradeDate(oReader)
                InstrumentID = oReader.ReadUInt32()
                SettlementPrice = ReadPrice9(oReader)
                ' Both enum codes are read as single bytes and converted implicitly. An unknown
                ' code still lands in the field and appears as its number in the XML.
                SettlementPriceType = oReader.ReadByte()
                SettlementPriceTypeCalcMethod = oReader.ReadByte()
            End Using
        End Sub

        Protected Overrides Function BuildMessageXML() As String

            Dim oXD = New XmlDocument
            Dim oRoot As XmlNode = oXD.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
            oXD.AppendChild(oRoot)

            XMLUtil.SaveAttribute(oRoot, "MessageType", Me.MessageType.ToString)
            ' Only Timestamp is given an explicit round-trip format; TradeDate reaches
            ' SaveAttribute as a DateTime.
            XMLUtil.SaveAttribute(oRoot, "Timestamp", Timestamp.ToString("o"))
            XMLUtil.SaveAttribute(oRoot, "TradeDate", TradeDate)
            XMLUtil.SaveAttribute(oRoot, "InstrumentID", InstrumentID)
            XMLUtil.SaveAttribute(oRoot, "SettlementPrice", SettlementPrice)
            XMLUtil.SaveAttribute(oRoot, "SettlementPriceType", SettlementPriceType.ToString)
            XMLUtil.SaveAttribute(oRoot, "SettlementPriceTypeCalcMethod", SettlementPriceTypeCalcMethod.ToString)

            Return oRoot.OuterXml
        End Function

    End Class

End Namespace
