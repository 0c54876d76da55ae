' Carries a change to one existing order (its new price and size plus modification flags) and
' converts it between bytes and XML. BuildMessageBytes and ParseMessageBytes share the sequence
' Timestamp, InstrumentID, OrderId, Price, Size, Flags, OrderSide, InstrumentType, but the last
' two are read only when MessageVersion is above 1. BuildMessageXML reports only the PositionLost
' bit of Flags.
#If NET8_0_OR_GREATER Then
Imports System.IO
Namespace MIAXOnyxAppV1
''' <summary>
''' Represents a MIAX Onyx Modify Order message, containing information about an order that should be updated.
''' </summary>
<CLSCompliant(False)>
Public Class MsgMIAXOnyxModifyOrder
    Inherits MsgMIAXDoM

#Region "Properties"

    ''' <summary>
    ''' Always ModifyOrderMessage for this class.
    ''' </summary>
    Public Overrides ReadOnly Property DoMMessageType As MIAXDoMMessageType
        Get
            Return MIAXDoMMessageType.ModifyOrderMessage
        End Get
    End Property

    ' Public Actual Properties

    Public Timestamp As Date
    Public InstrumentID As UInt32
    Public OrderId As UInt64
    Public Price As Decimal
    Public Size As UInt32
    ''' <summary>
    ''' Bit flags; parsing reads them as one byte.
    ''' </summary>
    Public Flags As OnyxOrderModificationFlags
    Public OrderSide As OnyxMarketOrderSide
    Public InstrumentType As OnyxInstrumentType


#End Region ' Properties

#Region "Construction"
    Public Sub New()
        MyBase.New(MessageType.MIAXOnyxModifyOrder, MessageCategory.Misc)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.MIAXOnyxModifyOrder, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub
#End Region ' Construction

#Region "Implementation of abstract classes"

    Protected Overrides Sub InitMessageData()
    End Sub

    ''' <summary>
    ''' Always writes OrderSide and InstrumentType, matching the layout parsed for MessageVersion
    ''' above 1.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim poStream As New MemoryStream
        Dim poWriter As New BinaryWriter(poStream)

        WriteTimestamp(poWriter, Timestamp)
        poWriter.Write(InstrumentID)
        poWriter.Write(OrderId)
        WritePrice9(poWriter, Price)
        poWriter.Write(Size)
        poWriter.Write(Flags)
        poWriter.Write(OrderSide)
        poWriter.Write(InstrumentType)
        Return poStream.ToArray
    End Function

    ''' <summary>
    ''' Mirrors BuildMessageBytes; EndOfStreamException is thrown if the data ends inside a required
    ''' field.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Using poReader As New BinaryReader(New MemoryStream(pbData))
            Timestamp = ReadTimestamp(poReader)
            InstrumentID = poReader.ReadUInt32()
            OrderId = poReader.ReadUInt64()
            Price = ReadPrice9(poReader)
            Size = poReader.ReadUInt32()
            Flags = CType(poReader.ReadByte(), OnyxOrderModificationFlags)

            ' Version 1 payloads stop after Flags, so OrderSide and InstrumentType default to
            ' their enums' zero values.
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
        XMLUtil.SaveAttribute(poMsgNode, "Price", Price)
        XMLUtil.SaveAttribute(poMsgNode, "Size", Size)
        ' Only PositionLost is tested. A Flags value with that bit set yields LostPosition True,
        ' and any other set bits do not appear in the XML.
        XMLUtil.SaveAttribute(poMsgNode, "LostPosition", (Flags And OnyxOrderModificationFlags.PositionLost) <> 0)
        XMLUtil.SaveAttribute(poMsgNode, "OrderSide", CByte(OrderSide))
        XMLUtil.SaveAttribute(poMsgNode, "InstrumentType", CByte(InstrumentType))
        Return poMsgNode.OuterXml
    End Function

#End Region ' Implementation of abstract classes

End Class

End Namespace
#End If
