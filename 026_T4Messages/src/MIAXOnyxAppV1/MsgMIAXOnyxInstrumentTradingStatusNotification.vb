' Reports the trading status and market state of one instrument. BuildMessageBytes writes
' Timestamp, InstrumentID and the two status values, and ParseMessageBytes reads them back in that
' order, each status as a single byte. BuildMessageXML saves both status values by enum name.
' MessageVersion plays no part here.
#If NET8_0_OR_GREATER Then
Imports System.IO
Namespace MIAXOnyxAppV1
''' <summary>
''' This message provides the trading status for a given instrument.
''' </summary>
<CLSCompliant(False)>
Public Class MsgMIAXOnyxInstrumentTradingStatusNotification
    Inherits MsgMIAXDoM

#Region "Properties"

    ''' <summary>
    ''' Always InstrumentTradingStatusNotification for this class.
    ''' </summary>
    Public Overrides ReadOnly Property DoMMessageType As MIAXDoMMessageType
        Get
            Return MIAXDoMMessageType.InstrumentTradingStatusNotification
        End Get
    End Property

    ' Public Actual Properties

    Public Timestamp As Date
    Public InstrumentID As UInt32
    Public TradingStatus As OnyxTradingStatus
    Public MarketState As OnyxMarketState


#End Region ' Properties

#Region "Construction"
    Public Sub New()
        MyBase.New(MessageType.MIAXOnyxInstrumentTradingStatusNotification, MessageCategory.Misc)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.MIAXOnyxInstrumentTradingStatusNotification, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub
#End Region ' Construction

#Region "Implementation of abstract classes"

    Protected Overrides Sub InitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim poStream As New MemoryStream
        Dim poWriter As New BinaryWriter(poStream)

        WriteTimestamp(poWriter, Timestamp)
        poWriter.Write(InstrumentID)
        poWriter.Write(TradingStatus)
        poWriter.Write(MarketState)
        Return poStream.ToArray
    End Function

    ''' <summary>
    ''' Field order must match BuildMessageBytes; data shorter than these fields throws
    ''' EndOfStreamException.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Using poReader As New BinaryReader(New MemoryStream(pbData))
            Timestamp = ReadTimestamp(poReader)
            InstrumentID = poReader.ReadUInt32()
            ' Each byte is cast to its enum without a range check, so an unlisted value is kept as
            ' a number, and ToString in BuildMessageXML then prints digits instead of a name.
            TradingStatus = CType(poReader.ReadByte(), OnyxTradingStatus)
            MarketState = CType(poReader.ReadByte(), OnyxMarketState)
        End Using
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim poDoc As New Xml.XmlDocument

        Dim poMsgNode As Xml.XmlNode
        poMsgNode = poDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        poDoc.AppendChild(poMsgNode)
        XMLUtil.SaveAttribute(poMsgNode, "MessageType", MessageType.ToString)
        XMLUtil.SaveAttribute(poMsgNode, "Timestamp", Timestamp.ToString("o"))
        XMLUtil.SaveAttribute(poMsgNode, "InstrumentID", InstrumentID)
        XMLUtil.SaveAttribute(poMsgNode, "TradingStatus", TradingStatus.ToString)
        XMLUtil.SaveAttribute(poMsgNode, "MarketState", MarketState.ToString)
        Return poMsgNode.OuterXml
    End Function

#End Region ' Implementation of abstract classes

End Class
End Namespace
#End If
