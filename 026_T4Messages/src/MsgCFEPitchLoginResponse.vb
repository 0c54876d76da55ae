' Models a CFE PITCH login-response message with a single status field of width 1. The status is
' written as the whole payload, read back from it, and shown as one XML attribute. InitMessageData
' gives the status a non-Nothing default.
Imports System.IO
Imports System.Xml

<System.CLSCompliant(False)> _
<CFEPITCH.PITCHMessageType(2, MessageType.CFEPitchLoginResponse)> _
Public Class MsgCFEPitchLoginResponse
    Inherits MsgCFEPITCH

    ''' <summary>
    ''' Status is a fixed-width field of 1, both when written and when read.
    ''' </summary>
    Public Status As String

#Region " Construction "

    Public Sub New()
        MyBase.New(MessageType.CFEPitchLoginResponse, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.CFEPitchLoginResponse, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

#End Region

#Region " Message Data Management "

    Protected Overrides Sub InitMessageData()
        ' Defaults Status to an empty string rather than Nothing.
        Status = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oStream As New MemoryStream
        Dim oWriter As New BinaryWriter(oStream)
        ' The width of 1 here must match the width passed to ReadPITCHString in ParseMessageBytes.
        WritePITCHString(Status, 1, oWriter)
        Return oStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Using oReader As New BinaryReader(New MemoryStream(pbData))
            ' Reads only the one status field from a new stream over pbData.
            Status = ReadPITCHString(oReader, 1)
        End Using
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As XmlDocument = New XmlDocument()
        Dim oEntry As XmlNode

        oEntry = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oEntry)

        ' NameOf keeps the attribute name equal to the field name if the field is renamed.
        XMLUtil.SaveAttribute(oEntry, NameOf(Status), Status)

        Return oEntry.OuterXml
    End Function

#End Region

End Class
