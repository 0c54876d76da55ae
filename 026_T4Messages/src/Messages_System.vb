' Three system messages on the binary Message base, each declaring version 1 for its own type.
' Connecting and Disconnecting carry no body: their byte builders return an empty array and their
' parsers ignore the input. Heartbeat writes TimeStamp as an Int64 followed by LastPingTime as an
' Int32, and reads them back in the same order, so the writer and the reader must change together.
Imports System.IO
Imports System.Text
''' <summary>
''' Connecting message
''' </summary>
Public Class MsgConnecting
    Inherits Message

    ''' <summary>
    ''' Supplied to the base as this type's version. The byte constructor also passes along the
    ''' received version and the flags True and False.
    ''' </summary>
    Private Const mciMessageVersion As Short = 1

    Public Sub New()
        MyBase.New(MessageType.Connecting, MessageCategory.Misc, MsgConnecting.mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.Connecting, MessageCategory.Misc, piMessageVersion, MsgConnecting.mciMessageVersion, pbData, True, False)
    End Sub

    Protected Overrides Sub InitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oStream As MemoryStream = New MemoryStream()
        ' An empty MemoryStream gives a zero-length body.
        Return oStream.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    End Sub
End Class

''' <summary>
''' Disconnecting message
''' </summary>
Public Class MsgDisconnecting
    Inherits Message

    Private Const mciMessageVersion As Short = 1

    Public Sub New()
        MyBase.New(MessageType.Disconnecting, MessageCategory.Misc, MsgDisconnecting.mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.Disconnecting, MessageCategory.Misc, piMessageVersion, MsgDisconnecting.mciMessageVersion, pbData, True, False)
    End Sub

    Protected Overrides Sub InitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oStream As MemoryStream = New MemoryStream()
        Return oStream.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    End Sub
End Class

''' <summary>
''' Heartbeat message
''' Part of T4
''' </summary>
Public Class MsgHeartbeat
    Inherits Message

    Private Const mciMessageVersion As Short = 1


    ' Fields
    Public TimeStamp As Long
    ''' <summary>
    ''' Neither field is set by InitMessageData, so a new heartbeat keeps the default of 0 until
    ''' assigned.
    ''' </summary>
    Public LastPingTime As Integer


    ' Constructor
    Public Sub New()
        MyBase.New(MessageType.Heartbeat, MessageCategory.Misc, MsgHeartbeat.mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.Heartbeat, MessageCategory.Misc, piMessageVersion, MsgHeartbeat.mciMessageVersion, pbData, True, False)
    End Sub

    Protected Overrides Sub InitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oStream As MemoryStream
        Dim oWriter As BinaryWriter

        oStream = New MemoryStream()
        oWriter = New BinaryWriter(oStream, Encoding.UTF8)

        ' BinaryWriter writes an Int64 as 8 bytes and an Int32 as 4, so the body is always 12
        ' bytes; for example, TimeStamp 5 and LastPingTime 7 produce 12 bytes.
        oWriter.Write(Me.TimeStamp)
        oWriter.Write(LastPingTime)

        Return oStream.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oStream As MemoryStream
        Dim oReader As BinaryReader

        oStream = New MemoryStream(pbData)
        oReader = New BinaryReader(oStream, Encoding.UTF8)

        ' Read order must match the write order above; a body shorter than 12 bytes makes
        ' BinaryReader throw EndOfStreamException.
        Me.TimeStamp = oReader.ReadInt64()
        LastPingTime = oReader.ReadInt32()
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        'create the xml document
        Dim oDOM As System.Xml.XmlDocument
        Dim oNode As System.Xml.XmlNode

        oDOM = New System.Xml.XmlDocument()

        'assign the message values to the xdm
        oNode = oDOM.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString, "")
        oDOM.AppendChild(oNode)
        ' Unlike the FIX messages, no base attributes are saved, so the element holds only these
        ' two values.
        XMLUtil.SaveAttribute(oNode, "TimeStamp", TimeStamp.ToString)
        XMLUtil.SaveAttribute(oNode, "LastPingTime", LastPingTime.ToString)

        'build and return the message xml
        Return oNode.OuterXml
    End Function
End Class
