' Holds login credentials (SessionSubId, UserName and Password) and converts them to a payload,
' back from one, and to an XML element. The payload puts SessionSubId at width 4, UserName at 4, a
' two-space filler at 2 and Password at 10, for a total of 20. ParseMessageBytes reads the same
' widths and throws the filler away.
Imports System.IO

<CFEPITCH.PITCHMessageType(1, T4.Messages.MessageType.CFEPITCHLogin)>
<CLSCompliant(False)>
Public Class MsgCFEPITCHLogin
    Inherits MsgCFEPITCH

    Public SessionSubId As String
    Public UserName As String
    Public Password As String

#Region " Constructors "

    Public Sub New()

        MyBase.New(T4.Messages.MessageType.CFEPITCHLogin, T4.Messages.MessageCategory.Misc)

    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)

        MyBase.New(T4.Messages.MessageType.CFEPITCHLogin, T4.Messages.MessageCategory.Misc, piMessageVersion, pbData)

    End Sub

#End Region

    Protected Overrides Sub InitMessageData()

        ' Strings start empty, so building with unset fields hands WritePITCHString empty strings
        ' rather than Nothing.
        SessionSubId = ""
        UserName = ""
        Password = ""

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim loMsgStream As New MemoryStream
        Dim loStreamWriter As New BinaryWriter(loMsgStream)

        WritePITCHString(SessionSubId, 4, loStreamWriter)
        WritePITCHString(UserName, 4, loStreamWriter)
        ' Dropping this filler would shift Password two positions away from where
        ' ParseMessageBytes looks for it.
        WritePITCHString("  ", 2, loStreamWriter)
        WritePITCHString(Password, 10, loStreamWriter)

        Return loMsgStream.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Using loStreamReader As New BinaryReader(New MemoryStream(pbData))
            SessionSubId = ReadPITCHString(loStreamReader, 4)
            UserName = ReadPITCHString(loStreamReader, 4)
            ' The return value is discarded; the call only moves the reader past the filler.
            ReadPITCHString(loStreamReader, 2)
            Password = ReadPITCHString(loStreamReader, 10)
        End Using

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oXml As New Xml.XmlDocument
        Dim oMessageNode As Xml.XmlNode

        oMessageNode = oXml.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oXml.AppendChild(oMessageNode)

        XMLUtil.SaveAttribute(oMessageNode, "SessionSubId", SessionSubId)
        XMLUtil.SaveAttribute(oMessageNode, "UserName", UserName)
        ' The filler is left out; the XML carries only the three fields as parsed or set.
        XMLUtil.SaveAttribute(oMessageNode, "Password", Password)

        Return oMessageNode.OuterXml

    End Function

End Class
