' Describes one leg of a combo order book as a fixed 27-byte record: a 2-character source, then
' action, leg order book ID, leg volume, leg side flag, parent order book ID and leg order,
' followed by 2 filler bytes. BuildMessageBytes writes the filler as zeros. ParseMessageBytes
' reads the fields in the same order and consumes the filler without keeping it. BuildMessageXML
' shows every field except the filler.
#Region "Includes"
Imports System.IO

#End Region

''' <summary>
''' Used to define the attributes making up a particular combo leg (in a complex instrument)
''' </summary>
<System.CLSCompliant(False)> _
<LMESource.LMESourceMessageTypeAttribute(302, T4.Messages.MessageType.LMESourceComboLegDefinition)> _
Public Class MsgLMESourceComboLegDefinition
    Inherits MsgLMESource

#Region "Constants"

#End Region

#Region "Member Variables"

    Public MDSource As String

    Public Action As UInt16

    Public LegOrderbookID As Int64

    Public LegVolume As UInt16

    Public LegIsBid As Byte

    Public OrderbookID As Int64

    Public LegOrder As UInt16

#End Region

#Region "Constructors"

    Public Sub New()
        MyBase.New(MessageType.LMESourceComboLegDefinition, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.LMESourceComboLegDefinition, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub
#End Region

#Region "Methods"

    ''' <summary>
    ''' Only the string needs resetting; the numeric fields default to 0.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        Me.MDSource = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim loMSWriter As MemoryStream = New MemoryStream
        Dim loWriter As BinaryWriter = New BinaryWriter(loMSWriter)

        MsgLMESource.WriteLMEString(Me.MDSource, 2, loWriter)
        MsgLMESource.WriteLMEUInt16(Me.Action, loWriter)
        MsgLMESource.WriteLMEInt64(Me.LegOrderbookID, loWriter)
        MsgLMESource.WriteLMEUInt16(Me.LegVolume, loWriter)
        MsgLMESource.WriteLMEByte(Me.LegIsBid, loWriter)
        MsgLMESource.WriteLMEInt64(Me.OrderbookID, loWriter)
        MsgLMESource.WriteLMEUInt16(Me.LegOrder, loWriter)
        ' An empty string becomes two zero bytes, the trailing filler that ParseMessageBytes
        ' skips.
        MsgLMESource.WriteLMEString("", 2, loWriter)


        Return loMSWriter.ToArray()

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim loRdr As BinaryReader
        Dim loMs As MemoryStream

        loMs = New MemoryStream(pbData)
        loRdr = New BinaryReader(loMs)

        Me.MDSource = MsgLMESource.ReadLMEString(loRdr, 2)
        Me.Action = MsgLMESource.ReadLMEUInt16(loRdr)
        Me.LegOrderbookID = MsgLMESource.ReadLMEInt64(loRdr)
        Me.LegVolume = MsgLMESource.ReadLMEUInt16(loRdr)
        Me.LegIsBid = MsgLMESource.ReadLMEByte(loRdr)
        Me.OrderbookID = MsgLMESource.ReadLMEInt64(loRdr)
        Me.LegOrder = MsgLMESource.ReadLMEUInt16(loRdr)
        ' Read only to move past the 2 filler bytes; the value is never used.
        Dim lsFiller As String = MsgLMESource.ReadLMEString(loRdr, 2)

        loRdr.Close()
    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim loDoc As Xml.XmlDocument

        'Create the root node
        loDoc = New Xml.XmlDocument
        Dim loMain As Xml.XmlNode = loDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        loDoc.AppendChild(loMain)

        'Save the attributes from the message
        If Me.SeqNum > 0 Then
            ' Left out when SeqNum is 0, the value the constructors set.
            XMLUtil.SaveAttribute(loMain, "SeqNum", Me.SeqNum.ToString())
        End If
        XMLUtil.SaveAttribute(loMain, "MDSource", Me.MDSource)
        XMLUtil.SaveAttribute(loMain, "Action", Me.Action)
        XMLUtil.SaveAttribute(loMain, "LegOrderbookID", Me.LegOrderbookID)
        XMLUtil.SaveAttribute(loMain, "LegVolume", Me.LegVolume)
        XMLUtil.SaveAttribute(loMain, "LegIsBid", Me.LegIsBid)
        XMLUtil.SaveAttribute(loMain, "OrderbookID", Me.OrderbookID)
        XMLUtil.SaveAttribute(loMain, "LegOrder", Me.LegOrder)

        'Return the XML
        Return loMain.OuterXml

    End Function

#End Region

#Region "Properties"

#End Region

End Class
