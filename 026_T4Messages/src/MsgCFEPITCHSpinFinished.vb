' Models a CFE PITCH spin-finished message whose only content is a sequence number. That number is
' written as the whole byte payload, read back from it, and shown as the single attribute of one
' XML element.
Imports System.IO
Imports System.Xml

<System.CLSCompliant(False)> _
<CFEPITCH.PITCHMessageType(131, MessageType.CFEPITCHSpinFinished)> _
Public Class MsgCFEPITCHSpinFinished
    Inherits MsgCFEPITCH

    ''' <summary>
    ''' Sequence is the entire payload; no time offset or other fields are present.
    ''' </summary>
    Public Sequence As UInt32

#Region " Construction "

    Public Sub New()
        MyBase.New(MessageType.CFEPITCHSpinFinished, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.CFEPITCHSpinFinished, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

#End Region

#Region " Message Data Management "

    Protected Overrides Sub InitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oStream As New MemoryStream
        Dim oWriter As New BinaryWriter(oStream)

        ' A single UInt32 write, so the payload contains only what WritePITCHUInt32 produces for
        ' Sequence.
        WritePITCHUInt32(Sequence, oWriter)

        Return oStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' Reads just the one field; any bytes after it in pbData are ignored.
        Using oReader As New BinaryReader(New MemoryStream(pbData))
            Sequence = ReadPITCHUInt32(oReader)
        End Using
    End Sub

    ''' <summary>
    ''' Returns an element named after the MessageType enum value with one Sequence attribute.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As XmlDocument = New XmlDocument()
        Dim oEntry As XmlNode

        oEntry = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oEntry)

        XMLUtil.SaveAttribute(oEntry, "Sequence", Sequence)

        Return oEntry.OuterXml
    End Function

#End Region

End Class
