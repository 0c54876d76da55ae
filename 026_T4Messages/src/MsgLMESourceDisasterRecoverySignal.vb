' Carries one unsigned 32-bit status value. The payload is exactly those 4 bytes, written
' little-endian by BinaryWriter and read back with ReadUInt32. The XML gives it as the DRStatus
' attribute.
#Region "Includes"

Imports System.IO
#End Region

<System.CLSCompliant(False)> _
<LMESource.LMESourceMessageTypeAttribute(105, T4.Messages.MessageType.LMESourceDisasterRecoverySignal)> _
Public Class MsgLMESourceDisasterRecoverySignal
    Inherits MsgLMESource

    Public DRStatus As UInt32

#Region "Constructors"

    Public Sub New()
        MyBase.New(MessageType.LMESourceDisasterRecoverySignal, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.LMESourceDisasterRecoverySignal, MessageCategory.Misc, piMessageVersion, pbData)

    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Nothing to reset: the only field is a value type that defaults to 0.
    ''' </summary>
    Protected Overrides Sub InitMessageData()


    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim loMSWriter As New MemoryStream
        Dim loWriter As New BinaryWriter(loMSWriter)

        'Use Binary file Writter
        MsgLMESource.WriteLMEUInt32(Me.DRStatus, loWriter)

        Return loMSWriter.ToArray()

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim loRdr As BinaryReader
        Dim loMs As MemoryStream

        loMs = New MemoryStream(pbData)
        loRdr = New BinaryReader(loMs)

        ' Data shorter than 4 bytes makes ReadUInt32 throw EndOfStreamException.
        Me.DRStatus = MsgLMESource.ReadLMEUInt32(loRdr)



        loRdr.Close()
    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim loDoc As Xml.XmlDocument

        'Create the root node
        loDoc = New Xml.XmlDocument
        Dim loMain As Xml.XmlNode
        loMain = loDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        loDoc.AppendChild(loMain)

        'Save the attributes from the message
        If Me.SeqNum > 0 Then XMLUtil.SaveAttribute(loMain, "SeqNum", Me.SeqNum.ToString())

        ' Written on every call, including when the status is 0.
        XMLUtil.SaveAttribute(loMain, "DRStatus", Me.DRStatus)

        'Return the XML
        Return loMain.OuterXml

    End Function

#End Region

#Region "Properties"

#End Region

End Class
