' Carries a user's settings text, identifying names and an optional raw file payload, and converts
' them to and from a versioned binary format and an XML string. Fields added in later versions are
' read only when the sender's MessageVersion is high enough, and get empty defaults otherwise.
Imports System.IO
Imports System.Text
Imports System.Xml

Public Class MsgUserSettings
    Inherits Message

    ''' <summary>
    ''' Current format version. The file payload exists only from version 5 on.
    ''' </summary>
    Private Const mciMessageVersion As Int16 = 5
    Public Settings As String
    Public FileData() As Byte
    Public UserID As String
    Public Filename As String
    Public Username As String

    Public Sub New()
        MyBase.New(Messages.MessageType.UserSettings, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(Messages.MessageType.UserSettings, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    Protected Overrides Sub InitMessageData()
        Settings = ""
        UserID = ""
        Filename = ""
        Username = ""
        ' Decoding an empty Base64 string gives a zero-length array. FileData therefore starts
        ' non-null, which BuildMessageBytes and BuildMessageXML need because they read its Length.
        FileData = Convert.FromBase64String("")
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim mioStream = New MemoryStream()
        Dim lowWrite As New BinaryWriter(mioStream, Encoding.UTF8)
        lowWrite.Write(Message.IfNull(Me.Settings, ""))
        lowWrite.Write(Message.IfNull(Me.UserID, ""))
        Message.WriteShortString(lowWrite, Me.Filename)
        Message.WriteShortString(lowWrite, Me.Username)

        ' A 4-byte length followed by the raw bytes. This is the layout the version-5 branch of
        ' ParseMessageBytes expects.
        lowWrite.Write(Me.FileData.Length)
        lowWrite.Write(Me.FileData)

        Return mioStream.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim lioStream = New MemoryStream(pbData)
        Dim lowRead = New BinaryReader(lioStream, Encoding.UTF8)
        Me.Settings = lowRead.ReadString()
        If Me.MessageVersion > 1 Then
            Me.UserID = lowRead.ReadString()
        Else
            Me.UserID = ""
        End If
        If Me.MessageVersion > 2 Then
            Me.Filename = Message.ReadShortString(lowRead)
        Else
            Me.Filename = ""
        End If
        If Me.MessageVersion > 3 Then
            Me.Username = Message.ReadShortString(lowRead)
        Else
            Me.Username = ""
        End If
        If Me.MessageVersion > 4 Then
            Dim fileLength As Int32 = lowRead.ReadInt32
            ' Rejects a negative length, or one larger than the bytes left in the payload, before
            ' ReadBytes runs. For example, at position 90 of a 100-byte payload a length of 20
            ' throws, because only 10 bytes remain.
            If fileLength < 0 OrElse fileLength > lioStream.Length - lioStream.Position Then
                Throw New InvalidDataException("File data length is out of range.")
            End If
            Me.FileData = lowRead.ReadBytes(fileLength)
        Else
            Me.FileData = Convert.FromBase64String("")
        End If

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New XmlDocument
        Dim msgNode As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, MyBase.MessageType.ToString, "")
        xmlDoc.AppendChild(msgNode)

        XMLUtil.SaveAttribute(msgNode, "UserID", Me.UserID)
        XMLUtil.SaveAttribute(msgNode, "Username", Me.Username)
        XMLUtil.SaveAttribute(msgNode, "Filename", Me.Filename)
        ' The file bytes never appear in the XML; only their length does. In both branches
        ' Settings is assigned as inner XML, so it must be a well-formed XML fragment or the
        ' InnerXml setter throws XmlException.
        If Me.FileData.Length > 0 Then
            XMLUtil.SaveAttribute(msgNode, "FileDataLength", Me.FileData.Length)
            msgNode.InnerXml = Me.Settings
        Else
            XMLUtil.SaveAttribute(msgNode, "SettingsLength", Me.Settings.Length)
            msgNode.InnerXml = Me.Settings
        End If


        Return msgNode.OuterXml

    End Function

End Class
