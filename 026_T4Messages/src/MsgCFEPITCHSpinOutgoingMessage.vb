' Wraps at most one other PITCH message in a packet-style frame. The frame header holds a total
' length, a message count, a unit byte and a sequence number. When a message is present, the
' header is followed by the message's own length byte, its type code and its payload.
' BuildMessageBytes computes the lengths from the inner message's Bytes. ParseMessageBytes
' reverses this by turning the type code back into a MessageType and building the inner message
' through GetMessageFromMessageType. BuildMessageXML nests the inner message's XML inside the
' wrapper element.
Imports System.IO
Imports System.Xml

<System.CLSCompliant(False)> _
Public Class MsgCFEPITCHSpinOutgoingMessage
    Inherits MsgCFEPITCH

    Public Unit As Integer
    Public Sequence As Integer
    ''' <summary>
    ''' Nothing here means an empty frame: the count byte is 0 and no message block is written.
    ''' </summary>
    Public PITCHMessage As MsgCFEPITCH

#Region " Construction "

    Public Sub New()
        MyBase.New(MessageType.CFEPITCHOutgoingMessageWrapper, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.CFEPITCHOutgoingMessageWrapper, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

#End Region

#Region " Message Data Management "

    Protected Overrides Sub InitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oStream As New MemoryStream
        Dim oWriter As New BinaryWriter(oStream)

        Dim lbMessage() As Byte = Array.Empty(Of Byte)()

        ' Total length is 8 header bytes, plus 2 and the payload length when a message exists. For
        ' example, a 20-byte payload gives 20 + 2 + 8 = 30, and no message gives 8.
        Dim liTotalLength As Integer = 0
        If Not PITCHMessage Is Nothing Then
            lbMessage = PITCHMessage.Bytes
            liTotalLength += lbMessage.Length
            liTotalLength += 2
        End If

        liTotalLength += 8

        ' CShort overflows if the total exceeds 32767.
        WritePITCHInt16(CShort(liTotalLength), oWriter)

        If Not PITCHMessage Is Nothing Then
            WritePITCHByte(1, oWriter) '1 message
        Else
            WritePITCHByte(0, oWriter)
        End If

        ' CByte requires Unit to be within 0 to 255, otherwise it throws OverflowException.
        WritePITCHByte(CByte(Unit), oWriter)
        WritePITCHInt32(Sequence, oWriter)

        If Not PITCHMessage Is Nothing Then
            ' The per-message length counts itself and the type byte, so a 20-byte payload writes
            ' 22; because of CByte, the payload can be at most 253 bytes.
            WritePITCHByte(CByte(lbMessage.Length + 2), oWriter)
            ' The inner message's MessageType is turned into its numeric PITCH type code through
            ' CFEPITCH.
            WritePITCHByte(CByte(CFEPITCH.GetPITCHMessageTypeCodeFromMessageType(PITCHMessage.MessageType)), oWriter)
            oWriter.Write(lbMessage)
        End If

        Return oStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Using oReader As New BinaryReader(New MemoryStream(pbData))
            ' The header fields are read in the same order BuildMessageBytes writes them.
            Dim liTotalLength As Integer = ReadPITCHInt16(oReader)
            Dim liMessagesInSpin As Integer = ReadPITCHByte(oReader)
            Unit = ReadPITCHByte(oReader)
            Sequence = ReadPITCHInt32(oReader)

            ' With a count of 0, PITCHMessage keeps whatever value it had before this call.
            If liMessagesInSpin = 0 Then

                Exit Sub

            End If

            For i As Integer = 0 To (liMessagesInSpin - 1)
                Dim liMessageLength As Integer = ReadPITCHByte(oReader)
                Dim lbMessageType As Byte = ReadPITCHByte(oReader)
                ' Subtracting 2 removes the length byte and the type byte, which the length
                ' includes; a length byte of 22 reads 20 payload bytes.
                Dim lbMessage() As Byte = oReader.ReadBytes(liMessageLength - 2)
                ' If the lookup returns no value, .Value throws InvalidOperationException;
                ' DirectCast throws InvalidCastException if the built message is not a
                ' MsgCFEPITCH.
                Dim loMessageType As MessageType? = CFEPITCH.GetMessageTypeFromPITCHMessageTypeCode(lbMessageType)
                PITCHMessage = DirectCast(GetMessageFromMessageType(loMessageType.Value, 0, lbMessage), MsgCFEPITCH)
            Next

        End Using

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As XmlDocument = New XmlDocument()
        Dim oEntry As XmlNode

        oEntry = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oEntry)

        XMLUtil.SaveAttribute(oEntry, "Unit", Unit)
        XMLUtil.SaveAttribute(oEntry, "Sequence", Sequence)

        'wrapper for a logical packet, for now, we are my-convienence assuming 1 PITCH message per packet
        If Not PITCHMessage Is Nothing Then
            ' InnerXml parses the string, so the inner ToXML output must be well-formed XML.
            oEntry.InnerXml = PITCHMessage.ToXML
        End If

        Return oEntry.OuterXml
    End Function

#End Region

End Class
