' Carries the anticipated opening price and opening match quantity for one instrument, converting
' between a little-endian byte layout and an XML element. BuildMessageBytes and ParseMessageBytes
' walk the same sequence (Timestamp, InstrumentID, price, quantity, then InstrumentType), so any
' change must be made in both. Parsing reads the trailing InstrumentType only when MessageVersion
' is above 1.
#If NET8_0_OR_GREATER Then
Imports System.IO
Namespace MIAXOnyxAppV1
''' <summary>
''' Represents a MIAX Onyx Anticipated Opening Price message, containing information about the anticipated opening price and matched quantity for a given instrument.
''' </summary>
<CLSCompliant(False)>
Public Class MsgMIAXOnyxAnticipatedOpeningPrice
    Inherits MsgMIAXDoM

#Region "Properties"

    ''' <summary>
    ''' Always AnticipatedOpeningPrice for this class, independent of the fields.
    ''' </summary>
    Public Overrides ReadOnly Property DoMMessageType As MIAXDoMMessageType
        Get
            Return MIAXDoMMessageType.AnticipatedOpeningPrice
        End Get
    End Property

    ' Public Actual Properties

    Public Timestamp As Date
    Public InstrumentID As UInt32
    Public AnticipatedOpeningPrice As Decimal
    Public OpeningMatchQuantity As UInt32
    Public InstrumentType As OnyxInstrumentType


#End Region ' Properties

#Region "Construction"
    Public Sub New()
        MyBase.New(MessageType.MIAXOnyxAnticipatedOpeningPrice, MessageCategory.Misc)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.MIAXOnyxAnticipatedOpeningPrice, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub
#End Region ' Construction

#Region "Implementation of abstract classes"

    Protected Overrides Sub InitMessageData()
    End Sub

    ''' <summary>
    ''' Always writes InstrumentType last, producing the layout that parsing accepts for
    ''' MessageVersion above 1.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim poStream As New MemoryStream
        Dim poWriter As New BinaryWriter(poStream)

        WriteTimestamp(poWriter, Timestamp)
        poWriter.Write(InstrumentID)
        ' The price uses the same WritePrice9 and ReadPrice9 pair as the price fields of the other
        ' messages here, so both directions stay in step.
        WritePrice9(poWriter, AnticipatedOpeningPrice)
        poWriter.Write(OpeningMatchQuantity)
        poWriter.Write(InstrumentType)
        Return poStream.ToArray
    End Function

    ''' <summary>
    ''' Field order mirrors BuildMessageBytes; too few bytes for a required field makes BinaryReader
    ''' throw EndOfStreamException.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Using poReader As New BinaryReader(New MemoryStream(pbData))
            Timestamp = ReadTimestamp(poReader)
            InstrumentID = poReader.ReadUInt32()
            AnticipatedOpeningPrice = ReadPrice9(poReader)
            OpeningMatchQuantity = poReader.ReadUInt32()

            ' Version 1 payloads stop after OpeningMatchQuantity, so InstrumentType falls back to
            ' the enum's zero value.
            If MessageVersion > 1 Then
                InstrumentType = CType(poReader.ReadByte(), OnyxInstrumentType)
            Else
                InstrumentType = CType(0, OnyxInstrumentType)
            End If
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
        XMLUtil.SaveAttribute(poMsgNode, "AnticipatedOpeningPrice", AnticipatedOpeningPrice)
        XMLUtil.SaveAttribute(poMsgNode, "OpeningMatchQuantity", OpeningMatchQuantity)
        ' InstrumentType is saved as its numeric value, while Timestamp above uses the round-trip
        ' "o" format so the full Date, including its Kind, survives.
        XMLUtil.SaveAttribute(poMsgNode, "InstrumentType", CByte(InstrumentType))

        Return poMsgNode.OuterXml
    End Function

#End Region ' Implementation of abstract classes

End Class
End Namespace
#End If
