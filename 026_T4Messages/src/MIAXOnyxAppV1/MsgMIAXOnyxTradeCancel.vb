' Reports the cancellation of one trade, carrying its instrument, TradeId, CorrectionNumber, price
' and size. The builder and parser share one field order: timestamp, trade date, 4-byte instrument
' ID, 8-byte trade ID, one-byte correction number, price, 4-byte size and a one-byte instrument
' type. Only that final byte is version-gated. The parser reads it when MessageVersion is above 1
' and sets it to 0 otherwise.
Imports System.IO
Imports System.Xml

Namespace MIAXOnyxAppV1

    ''' <summary>Trade Cancel (d)
    ''' 2.7.3
    ''' </summary>
    <CLSCompliant(False)>
    Public Class MsgMIAXOnyxTradeCancel : Inherits MsgMIAXDoM

        Public Timestamp As DateTime

        Public TradeDate As DateTime

        Public InstrumentId As UInt32

        Public TradeId As UInt64

        Public CorrectionNumber As Byte

        Public Price As Decimal

        Public Size As UInt32

        Public InstrumentType As OnyxInstrumentType

        Public Overrides ReadOnly Property DoMMessageType As MIAXDoMMessageType
            Get
                Return MIAXDoMMessageType.TradeCancelMessage
            End Get
        End Property

        Public Sub New()
            MyBase.New(MessageType.MIAXOnyxTradeCancel, MessageCategory.Misc)
        End Sub

        Public Sub New(piMessageVersion As Short, pbData() As Byte)
            MyBase.New(MessageType.MIAXOnyxTradeCancel, MessageCategory.Misc, piMessageVersion, pbData)
        End Sub

        Protected Overrides Sub InitMessageData()
        End Sub

        Protected Overrides Function BuildMessageBytes() As Byte()

            Dim oStream As New MemoryStream()
            Dim oWriter As New BinaryWriter(oStream)

            WriteTimestamp(oWriter, Timestamp)
            WriteTradeDate(oWriter, TradeDate)
            oWriter.Write(InstrumentId)
            oWriter.Write(TradeId)
            oWriter.Write(CorrectionNumber)
            ' This price follows 13 fixed bytes after TradeDate: 4 for InstrumentId, 8 for TradeId
            ' and 1 for CorrectionNumber.
            WritePrice9(oWriter, Price)
            oWriter.Write(Size)
            ' Written whatever the version, so the built payload has the one-byte tail that the
            ' parser reads only when MessageVersion is greater than 1.
            oWriter.Write(InstrumentType)

            Return oStream.ToArray

        End Function

        Protected Overrides Sub ParseMessageBytes(pbData As Byte())
            Using oReader = New BinaryReader(New MemoryStream(pbData))
                Timestamp = ReadTimestamp(oReader)
                TradeDate = ReadTradeDate(oReader)
                InstrumentId = oReader.ReadUInt32()
                TradeId = oReader.ReadUInt64()
                CorrectionNumber = oReader.ReadByte()
                Price = ReadPrice9(oReader)
                Size = oReader.ReadUInt32()
                If MessageVersion > 1 Then
                    ' The explicit CType turns the raw byte into the enum, and the value is kept
                    ' even if it matches no named member.
                    InstrumentType = CType(oReader.ReadByte(), OnyxInstrumentType)
                Else
                    ' Resets the field so that a version 1 parse does not carry over an instrument
                    ' type from earlier use of this instance.
                    InstrumentType = 0
                End If
            End Using
        End Sub

        Protected Overrides Function BuildMessageXML() As String

            Dim oXD = New XmlDocument
            Dim oRoot As XmlNode = oXD.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
            oXD.AppendChild(oRoot)

            XMLUtil.SaveAttribute(oRoot, "MessageType", Me.MessageType.ToString)
            XMLUtil.SaveAttribute(oRoot, "Timestamp", Timestamp.ToString("o"))
            XMLUtil.SaveAttribute(oRoot, "TradeDate", TradeDate)
            XMLUtil.SaveAttribute(oRoot, "InstrumentId", InstrumentId)
            XMLUtil.SaveAttribute(oRoot, "TradeId", TradeId)
            XMLUtil.SaveAttribute(oRoot, "CorrectionNumber", CorrectionNumber)
            XMLUtil.SaveAttribute(oRoot, "Price", Price)
            XMLUtil.SaveAttribute(oRoot, "Size", Size)
            XMLUtil.SaveAttribute(oRoot, "InstrumentType", InstrumentType)

            Return oRoot.OuterXml
        End Function


    End Class

End Namespace
