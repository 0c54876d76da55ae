' Holds a connection's name, verification flag, detail text and fingerprint as an RTD message; its
' four public fields are set by the constructors or by ParseMessageBytes. BuildMessageBytes writes
' Name, Verified, ConnectionDetail and FingerPrint in that order, and ParseMessageBytes must read
' them back in the same order. BuildMessageXML shows the same four values as attributes.
Imports System.IO
Imports System.Text
Imports T4.Utils

Public Class MsgRTDConnection
    Inherits Message

    Private Const mciMessageVersion As Short = 1

    ''' <summary>
    ''' Sets only the name; the other three fields are left at their defaults.
    ''' </summary>
    Public Sub New(name As String)
        MyBase.New(MessageType.RTDConnection, MessageCategory.RTD, mciMessageVersion)
        Me.Name = name
    End Sub

    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.RTDConnection, MessageCategory.RTD, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    Public Sub New(ByVal name As String, verified As Boolean, ByVal connectiondetail As String, ByVal fingerprint As String)
        MyBase.New(MessageType.RTDConnection, MessageCategory.RTD, mciMessageVersion)
        Me.Name = name
        Me.Verified = verified
        Me.ConnectionDetail = connectiondetail
        Me.FingerPrint = fingerprint
    End Sub

    ''' <summary>
    ''' Resets three of the four fields. FingerPrint is not touched here and keeps whatever value it
    ''' already had, Nothing by default.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        Verified = False
        ConnectionDetail = "Unknown"
        Name = ""
    End Sub

    ''' <summary>
    ''' These public, writable fields are read and written directly by the serializers below.
    ''' </summary>
    Public Name As String
    Public Verified As Boolean
    Public ConnectionDetail As String
    Public FingerPrint As String

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim ms As New MemoryStream
        Dim writer As New BinaryWriter(ms, Encoding.UTF8)

        ' Each string uses the short-string form, and the flag sits between Name and
        ' ConnectionDetail on the wire.
        WriteShortString(writer, Name)
        WriteBoolean(writer, Verified)
        WriteShortString(writer, ConnectionDetail)
        WriteShortString(writer, FingerPrint)

        BuildMessageBytes = ms.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim ms As New MemoryStream(pbData)
        Dim reader As New BinaryReader(ms, Encoding.UTF8)

        ' The order must match BuildMessageBytes exactly, or every later field is read from the
        ' wrong offset.
        Name = ReadShortString(reader)
        Verified = ReadBoolean(reader)
        ConnectionDetail = ReadShortString(reader)
        FingerPrint = ReadShortString(reader)
    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim oDoc As New Xml.XmlDocument
        Dim oRoot As Xml.XmlNode = oDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        oDoc.AppendChild(oRoot)

        SaveAttribute(oRoot, "Name", Name)
        SaveAttribute(oRoot, "Verified", Verified)
        SaveAttribute(oRoot, "ConnectionDetail", ConnectionDetail)
        SaveAttribute(oRoot, "FingerPrint", FingerPrint)

        BuildMessageXML = oRoot.OuterXml

    End Function


End Class
