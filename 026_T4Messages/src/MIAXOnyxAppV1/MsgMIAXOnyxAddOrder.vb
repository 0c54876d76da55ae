' Holds one add-order event and converts it between three forms. BuildMessageBytes writes the
' fields to a little-endian byte array, ParseMessageBytes reads them back in the same order, and
' BuildMessageXML renders them as attributes on one element. Build and parse must list the fields
' identically, or every later field shifts. When parsing, only the trailing InstrumentType depends
' on MessageVersion.
#If NET8_0_OR_GREATER Then
Imports System.IO
Namespace MIAXOnyxAppV1
''' <summary>
''' Represents a MIAX Onyx Add Order message, containing information about a new order to be added to an order book.
''' </summary>
<CLSCompliant(False)>
Public Class MsgMIAXOnyxAddOrder
    Inherits MsgMIAXDoM

#Region "Properties"

    ''' <summary>
    ''' Fixed for this class: it always returns AddOrderMessage, whatever the field values are.
    ''' </summary>
    Public Overrides ReadOnly Property DoMMessageType As MIAXDoMMessageType
        Get
            Return MIAXDoMMessageType.AddOrderMessage
        End Get
    End Property

    ' Public Actual Properties

    Public Timestamp As Date
    Public InstrumentID As UInt32
    Public OrderType As OnyxMarketOrderType
    Public OrderId As UInt64
    Public OrderSide As OnyxMarketOrderSide
    Public Price As Decimal
    Public Size As UInt32
    Public InstrumentType As OnyxInstrumentType


#End Region ' Properties

#Region "Construction"
    Public Sub New()
        MyBase.New(MessageType.MIAXOnyxAddOrder, MessageCategory.Misc)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.MIAXOnyxAddOrder, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub
#End Region ' Construction

#Region "Implementation of abstract classes"

    Protected Overrides Sub InitMessageData()
    End Sub

    ''' <summary>
    ''' Writes through BinaryWriter, which is little-endian, and always ends with InstrumentType, so
    ''' the result has the layout ParseMessageBytes expects when MessageVersion is above 1.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim poStream As New MemoryStream
        Dim poWriter As New BinaryWriter(poStream)

        WriteTimestamp(poWriter, Timestamp)
        poWriter.Write(InstrumentID)
        poWriter.Write(OrderType)
        poWriter.Write(OrderId)
        poWriter.Write(OrderSide)
        ' Price is encoded with the base's WritePrice9 and decoded with ReadPrice9, so changing
        ' one of the pair without the other breaks round trips.
        WritePrice9(poWriter, Price)
        poWriter.Write(Size)
        poWriter.Write(InstrumentType)
        Return poStream.ToArray
    End Function

    ''' <summary>
    ''' Reads fields in exactly the order BuildMessageBytes writes them. If pbData ends inside a
    ''' field, BinaryReader throws EndOfStreamException, and any bytes past the last field read are
    ''' ignored.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Using poReader As New BinaryReader(New MemoryStream(pbData))
            Timestamp = ReadTimestamp(poReader)
            InstrumentID = poReader.ReadUInt32()
            ' OrderType and OrderSide are each read as one byte and cast without a range check, so
            ' an unknown byte becomes an unnamed enum value rather than an error.
            OrderType = CType(poReader.ReadByte(), OnyxMarketOrderType)
            OrderId = poReader.ReadUInt64()
            OrderSide = CType(poReader.ReadByte(), OnyxMarketOrderSide)
            Price = ReadPrice9(poReader)
            Size = poReader.ReadUInt32()

            ' Version 1 data ends after Size, so for it InstrumentType is set to the enum's zero
            ' value instead of reading past the end.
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
        XMLUtil.SaveAttribute(poMsgNode, "InstrumentId", InstrumentID)
        XMLUtil.SaveAttribute(poMsgNode, "OrderType", OrderType.ToString)
        XMLUtil.SaveAttribute(poMsgNode, "OrderId", OrderId)
        XMLUtil.SaveAttribute(poMsgNode, "OrderSide", OrderSide.ToString)
        XMLUtil.SaveAttribute(poMsgNode, "Price", Price)
        XMLUtil.SaveAttribute(poMsgNode, "Size", Size)
        ' InstrumentType is saved as its numeric byte while OrderType and OrderSide are saved by
        ' name, and the id attribute is spelled InstrumentId here.
        XMLUtil.SaveAttribute(poMsgNode, "InstrumentType", CByte(InstrumentType))
        Return poMsgNode.OuterXml
    End Function

#End Region ' Implementation of abstract classes

End Class
End Namespace
#End If
