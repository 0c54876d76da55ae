' Identifies one order to remove from an instrument's book and converts it between bytes and XML.
' BuildMessageBytes writes Timestamp, InstrumentID, OrderId, OrderSide and InstrumentType.
' ParseMessageBytes reads the same sequence but takes the last two only when MessageVersion is
' above 1.
#If NET8_0_OR_GREATER Then
Imports System.IO
Namespace MIAXOnyxAppV1
''' <summary>
''' Represents a MIAX Onyx Delete Order message, containing information about an order that should be removed from the order book.
''' </summary>
<CLSCompliant(False)>
Public Class MsgMIAXOnyxDeleteOrder
    Inherits MsgMIAXDoM

#Region "Properties"

    ''' <summary>
    ''' Always DeleteOrderMessage for this class.
    ''' </summary>
    Public Overrides ReadOnly Property DoMMessageType As MIAXDoMMessageType
        Get
            Return MIAXDoMMessageType.DeleteOrderMessage
        End Get
    End Property

    ' Public Actual Properties

    Public Timestamp As Date
    Public InstrumentID As UInt32
    Public OrderId As UInt64
    Public OrderSide As OnyxMarketOrderSide
    Public InstrumentType As OnyxInstrumentType


#End Region ' Properties

#Region "Construction"
    Public Sub New()
        MyBase.New(MessageType.MIAXOnyxDeleteOrder, MessageCategory.Misc)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.MIAXOnyxDeleteOrder, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub
#End Region ' Construction

#Region "Implementation of abstract classes"

    Protected Overrides Sub InitMessageData()
    End Sub

    ''' <summary>
    ''' Always includes OrderSide and InstrumentType, so the output follows the layout parsed for
    ''' MessageVersion above 1.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim poStream As New MemoryStream
        Dim poWriter As New BinaryWriter(poStream)

        WriteTimestamp(poWriter, Timestamp)
        poWriter.Write(InstrumentID)
        poWriter.Write(OrderId)
        poWriter.Write(OrderSide)
        poWriter.Write(InstrumentType)
        Return poStream.ToArray
    End Function

    ''' <summary>
    ''' Mirrors the write order; data ending inside a required field makes BinaryReader throw
    ''' EndOfStreamException.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Using poReader As New BinaryReader(New MemoryStream(pbData))
            Timestamp = ReadTimestamp(poReader)
            InstrumentID = poReader.ReadUInt32()
            OrderId = poReader.ReadUInt64()

            ' Version 1 payloads end after OrderId. Both trailing fields then take their enum's
            ' zero value, so a version 1 message reads the same as one whose side is actually
            ' zero.
            If MessageVersion > 1 Then
                OrderSide = CType(poReader.ReadByte(), OnyxMarketOrderSide)
                InstrumentType = CType(poReader.ReadByte(), OnyxInstrumentType)
            Else
                OrderSide = CType(0, OnyxMarketOrderSide)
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
        XMLUtil.SaveAttribute(poMsgNode, "InstrumentId", InstrumentID)
        XMLUtil.SaveAttribute(poMsgNode, "OrderId", OrderId)
        ' OrderSide and InstrumentType are saved as numeric bytes rather than names, unlike the
        ' add-order XML, which saves OrderSide by name; the id attribute is spelled InstrumentId.
        XMLUtil.SaveAttribute(poMsgNode, "OrderSide", CByte(OrderSide))
        XMLUtil.SaveAttribute(poMsgNode, "InstrumentType", CByte(InstrumentType))
        Return poMsgNode.OuterXml
    End Function

#End Region ' Implementation of abstract classes

End Class

End Namespace
#End If
