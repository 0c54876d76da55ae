' Logon message whose whole payload is the user name as a fixed 12-character ASCII field.
' BuildMessageBytes writes it with WriteLMEString and ParseMessageBytes reads it back with
' ReadLMEString. The XML gives it as the UserName attribute.
#Region "Includes"

Imports System.IO

#End Region

<System.CLSCompliant(False)> _
<LMESource.LMESourceMessageTypeAttribute(101, T4.Messages.MessageType.LMESourceLogon)> _
Public Class MsgLMESourceLogon
    Inherits MsgLMESource

#Region "Constructors"

    Public Sub New()
        MyBase.New(MessageType.LMESourceLogon, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.LMESourceLogon, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

#End Region

#Region "Properties"
    ''' <summary>
    ''' Only the first 12 characters are sent; names that are shorter are space padded on write and
    ''' trimmed on read.
    ''' </summary>
    Public UserName As String


#End Region

#Region "Methods"
    Protected Overrides Sub InitMessageData()
        ' An empty name is written as 12 zero bytes and reads back as "".
        UserName = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim loMSWriter As MemoryStream = New MemoryStream()
        Dim loWriter As BinaryWriter = New BinaryWriter(loMSWriter)

        ' Write Data
        MsgLMESource.WriteLMEString(UserName, 12, loWriter)

        Return loMSWriter.ToArray()

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim loRDR As BinaryReader
        Dim loMS As MemoryStream

        loMS = New MemoryStream(pbData)
        loRDR = New BinaryReader(loMS)

        ' Reads the full 12 bytes even when the name is shorter, since the field width is fixed.
        UserName = MsgLMESource.ReadLMEString(loRDR, 12)

        loRDR.Close()

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim loDoc As Xml.XmlDocument

        ' Create the root node
        loDoc = New Xml.XmlDocument
        Dim loMain As Xml.XmlNode
        loMain = loDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        loDoc.AppendChild(loMain)

        ' Save the attributes from the message
        If Me.SeqNum > 0 Then XMLUtil.SaveAttribute(loMain, "SeqNum", Me.SeqNum.ToString)
        ' Added even when the name is empty.
        XMLUtil.SaveAttribute(loMain, "UserName", UserName)


        ' Return the XML
        Return loMain.OuterXml

    End Function


#End Region

End Class
