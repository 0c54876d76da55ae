' Signals that pricing is cleared for one instrument; the payload is just a timestamp and the
' instrument ID. BuildMessageBytes and ParseMessageBytes handle those two fields in the same
' order, and BuildMessageXML renders them as attributes. Parsing does not depend on
' MessageVersion.
#If NET8_0_OR_GREATER Then
Imports System.IO
Namespace MIAXOnyxAppV1
''' <summary>
''' This message id designates the clear or empty of pricing information at the Instrument Level.
''' </summary>
<CLSCompliant(False)>
Public Class MsgMIAXOnyxInstrumentClear
    Inherits MsgMIAXDoM

#Region "Properties"

    ''' <summary>
    ''' Always InstrumentClearMessage for this class.
    ''' </summary>
    Public Overrides ReadOnly Property DoMMessageType As MIAXDoMMessageType
        Get
            Return MIAXDoMMessageType.InstrumentClearMessage
        End Get
    End Property

    ' Public Actual Properties

    Public Timestamp As Date
    Public InstrumentID As UInt32


#End Region ' Properties

#Region "Construction"
    Public Sub New()
        MyBase.New(MessageType.MIAXOnyxInstrumentClear, MessageCategory.Misc)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.MIAXOnyxInstrumentClear, MessageCategory.Misc, piMessageVersion, pbData)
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
        Return poStream.ToArray
    End Function

    ''' <summary>
    ''' Reads the timestamp and the four-byte ID. Shorter data throws EndOfStreamException, and any
    ''' trailing bytes are ignored.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Using poReader As New BinaryReader(New MemoryStream(pbData))
            Timestamp = ReadTimestamp(poReader)
            InstrumentID = poReader.ReadUInt32()
        End Using
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim poDoc As New Xml.XmlDocument
        Dim poMsgNode As Xml.XmlNode
        poMsgNode = poDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        poDoc.AppendChild(poMsgNode)
        XMLUtil.SaveAttribute(poMsgNode, "MessageType", MessageType.ToString)
        ' The round-trip "o" format keeps the full Date value, including its Kind.
        XMLUtil.SaveAttribute(poMsgNode, "Timestamp", Timestamp.ToString("o"))
        XMLUtil.SaveAttribute(poMsgNode, "InstrumentID", InstrumentID)
        Return poMsgNode.OuterXml
    End Function

#End Region ' Implementation of abstract classes

End Class
End Namespace
#End If
