' Reports the running total volume for one instrument on a trade date. The binary form is a
' timestamp, a trade date, then two 4-byte unsigned values, InstrumentID and TotalVolume. The
' builder and parser use that order with no version gating, and the XML form repeats the same four
' values.
Imports System.IO
Imports System.Xml

Namespace MIAXOnyxAppV1

    ''' <summary>Total Volume Update (Dom)
    ''' 2.6.1
    ''' </summary>
    <CLSCompliant(False)>
    Public Class MsgMIAXOnyxTotalVolumeUpdate : Inherits MsgMIAXDoM

        Public Timestamp As DateTime

        Public TradeDate As DateTime

        Public InstrumentID As UInt32

        ''' <summary>
        ''' As a UInt32 it holds at most 4,294,967,295, and the writer and reader move exactly 4
        ''' bytes for it.
        ''' </summary>
        Public TotalVolume As UInt32

        Public Overrides ReadOnly Property DoMMessageType As MIAXDoMMessageType
            Get
                Return MIAXDoMMessageType.TotalVolumeUpdate
            End Get
        End Property

        Public Sub New()
            MyBase.New(MessageType.MIAXOnyxTotalVolumeUpdate, MessageCategory.Misc)
        End Sub

        Public Sub New(piMessageVersion As Short, pbData() As Byte)
            MyBase.New(MessageType.MIAXOnyxTotalVolumeUpdate, MessageCategory.Misc, piMessageVersion, pbData)
        End Sub

        Protected Overrides Sub InitMessageData()
        End Sub

        Protected Overrides Function BuildMessageBytes() As Byte()

            Dim oStream As New MemoryStream()
            Dim oWriter As New BinaryWriter(oStream)

            ' Timestamp and TradeDate go through their own helper codecs, whose widths must agree
            ' with ReadTimestamp and ReadTradeDate in the parser.
            WriteTimestamp(oWriter, Timestamp)
            WriteTradeDate(oWriter, TradeDate)
            oWriter.Write(InstrumentID)
            oWriter.Write(TotalVolume)

            Return oStream.ToArray

        End Function

        Protected Overrides Sub ParseMessageBytes(pbData As Byte())
            Using oReader = New BinaryReader(New MemoryStream(pbData))
                Timestamp = ReadTimestamp(oReader)
                TradeDate = ReadTradeDate(oReader)
                InstrumentID = oReader.ReadUInt32()
                ' These are the last four bytes read; anything after them in pbData is ignored.
                TotalVolume = oReader.ReadUInt32()
            End Using
        End Sub

        Protected Overrides Function BuildMessageXML() As String

            Dim oXD = New XmlDocument
            Dim oRoot As XmlNode = oXD.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
            oXD.AppendChild(oRoot)

            XMLUtil.SaveAttribute(oRoot, "MessageType", Me.MessageType.ToString)
            ' The round-trip "o" format applies only to Timestamp, while TradeDate is handed to
            ' SaveAttribute as a DateTime.
            XMLUtil.SaveAttribute(oRoot, "Timestamp", Timestamp.ToString("o"))
            XMLUtil.SaveAttribute(oRoot, "TradeDate", TradeDate)
            XMLUtil.SaveAttribute(oRoot, "InstrumentID", InstrumentID)
            XMLUtil.SaveAttribute(oRoot, "TotalVolume", TotalVolume)

            Return oRoot.OuterXml
        End Function


    End Class

End Namespace
