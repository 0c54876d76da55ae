' Reports the open interest quantity of one instrument for a trade date. BuildMessageBytes writes
' Timestamp, TradeDate, InstrumentID and the quantity, and ParseMessageBytes reads them back in
' the same order. The two dates go through separate base helpers, WriteTimestamp with
' ReadTimestamp and WriteTradeDate with ReadTradeDate, and each pair must stay matched.
' BuildMessageXML renders the fields as attributes, and parsing does not depend on MessageVersion.
#If NET8_0_OR_GREATER Then
Imports System.IO
Namespace MIAXOnyxAppV1
''' <summary>
''' Provides open interest for a given instrument.
''' </summary>
<CLSCompliant(False)>
Public Class MsgMIAXOnyxOpenInterestUpdate
    Inherits MsgMIAXDoM

#Region "Properties"

    ''' <summary>
    ''' Always OpenInterestUpdate for this class.
    ''' </summary>
    Public Overrides ReadOnly Property DoMMessageType As MIAXDoMMessageType
        Get
            Return MIAXDoMMessageType.OpenInterestUpdate
        End Get
    End Property

    ' Public Actual Properties

    Public Timestamp As Date
    Public TradeDate As Date
    Public InstrumentID As UInt32
    Public OpenInterestQuantity As UInt32


#End Region ' Properties

#Region "Construction"
    Public Sub New()
        MyBase.New(MessageType.MIAXOnyxOpenInterestUpdate, MessageCategory.Misc)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.MIAXOnyxOpenInterestUpdate, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub
#End Region ' Construction

#Region "Implementation of abstract classes"

    Protected Overrides Sub InitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim poStream As New MemoryStream
        Dim poWriter As New BinaryWriter(poStream)

        WriteTimestamp(poWriter, Timestamp)
        WriteTradeDate(poWriter, TradeDate)
        poWriter.Write(InstrumentID)
        poWriter.Write(OpenInterestQuantity)
        Return poStream.ToArray
    End Function

    ''' <summary>
    ''' Data shorter than these four fields throws EndOfStreamException, and extra bytes are
    ''' ignored.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Using poReader As New BinaryReader(New MemoryStream(pbData))
            Timestamp = ReadTimestamp(poReader)
            TradeDate = ReadTradeDate(poReader)
            InstrumentID = poReader.ReadUInt32()
            OpenInterestQuantity = poReader.ReadUInt32()
        End Using
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim poDoc As New Xml.XmlDocument

        Dim poMsgNode As Xml.XmlNode
        poMsgNode = poDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        poDoc.AppendChild(poMsgNode)
        XMLUtil.SaveAttribute(poMsgNode, "MessageType", MessageType.ToString)
        XMLUtil.SaveAttribute(poMsgNode, "Timestamp", Timestamp.ToString("o"))
        ' TradeDate is passed to SaveAttribute as a Date rather than formatted with "o" like
        ' Timestamp, so its text form is whatever that helper produces.
        XMLUtil.SaveAttribute(poMsgNode, "TradeDate", TradeDate)
        XMLUtil.SaveAttribute(poMsgNode, "InstrumentID", InstrumentID)
        XMLUtil.SaveAttribute(poMsgNode, "OpenInterestQuantity", OpenInterestQuantity)
        Return poMsgNode.OuterXml
    End Function

#End Region ' Implementation of abstract classes

End Class
End Namespace
#End If
