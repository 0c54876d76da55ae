' Defines two network timing messages: a beacon carrying two timestamps, and a timing response
' carrying user and session strings plus a list of four-timestamp records. Both store each Date as
' its Int64 tick count through a BinaryWriter, and parsing always rebuilds the dates with UTC
' kind, whatever kind they had when written. The XML forms write the same tick counts as string
' attributes. The response is at version 2, which puts UserID and SessionID before the record
' count; its parser reads those strings only when MessageVersion is above 1, so version 1
' payloads, which start at the count, still parse.
Imports System.IO


Public Class MsgNetworkMonitorBeacon
    Inherits Message

    Private Const mciMessageVersion As Short = 1

    ''' <summary>
    ''' Inside this class, Now names this field rather than the clock function, so every use below
    ''' reads the stored value.
    ''' </summary>
    Public Now As Date
    Public Last As Date

    Public Sub New()
        MyBase.New(MessageType.NetworkMonitorBeacon, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.NetworkMonitorBeacon, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    ''' <summary>
    ''' Nothing to initialize, so both dates stay at zero ticks until assigned.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim data As New System.IO.MemoryStream
        Dim writer As New System.IO.BinaryWriter(data, System.Text.Encoding.UTF8)

        ' The body is always exactly 16 bytes: two 8-byte tick counts, with no Kind stored.
        writer.Write(Now.Ticks)
        writer.Write(Last.Ticks)

        Return data.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim data As New System.IO.MemoryStream(pbData)
        Dim reader As New System.IO.BinaryReader(data, System.Text.Encoding.UTF8)

        ' The read order must match BuildMessageBytes, and the kind is forced to UTC because the
        ' wire format does not carry it.
        Now = New Date(reader.ReadInt64, DateTimeKind.Utc)
        Last = New Date(reader.ReadInt64, DateTimeKind.Utc)
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New System.Xml.XmlDocument
        Dim root As System.Xml.XmlNode

        root = xmlDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        xmlDoc.AppendChild(root)

        XMLUtil.SaveAttribute(root, "Now", Now.Ticks.ToString)
        XMLUtil.SaveAttribute(root, "Last", Last.Ticks.ToString)

        Return root.OuterXml
    End Function

End Class

Public Class MsgNetworkMonitorTimingResponse
    Inherits Message

    Private Const mciMessageVersion As Short = 2

    ''' <summary>
    ''' Each record takes exactly 32 bytes on the wire: four 8-byte tick counts.
    ''' </summary>
    Public Data() As TimingData
    Public UserID As String
    Public SessionID As String

    Public Class TimingData
        Public ClientNow As Date
        Public ClientLast As Date
        Public ServerNow As Date
        Public ServerLast As Date
    End Class

    Public Sub New()
        MyBase.New(MessageType.NetworkMonitorTimingResponse, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.NetworkMonitorTimingResponse, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    ''' <summary>
    ''' An empty array and empty strings let BuildMessageBytes run on a fresh message, because
    ''' BinaryWriter.Write(String) throws on Nothing.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        Data = Array.Empty(Of TimingData)
        UserID = String.Empty
        SessionID = String.Empty
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim stream As New System.IO.MemoryStream
        Dim writer As New System.IO.BinaryWriter(stream, System.Text.Encoding.UTF8)

        ' Strings go out with a 7-bit length prefix followed by UTF-8 bytes, before the Int32
        ' record count.
        writer.Write(UserID)
        writer.Write(SessionID)
        writer.Write(Me.Data.Length)
        For Each item As TimingData In Me.Data
            writer.Write(item.ClientNow.Ticks)
            writer.Write(item.ClientLast.Ticks)
            writer.Write(item.ServerNow.Ticks)
            writer.Write(item.ServerLast.Ticks)
        Next

        Return stream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim stream As New System.IO.MemoryStream(pbData)
        Dim reader As New System.IO.BinaryReader(stream, System.Text.Encoding.UTF8)

        ' Version 1 payloads have no UserID or SessionID, so for them these fields are not read
        ' here.
        If Me.MessageVersion > 1 Then
            UserID = reader.ReadString
            SessionID = reader.ReadString
        End If
        Dim count As Integer = reader.ReadInt32
        ' A count is rejected if the remaining bytes cannot hold that many 32-byte records, before
        ' any array is allocated. For example, 100 bytes left allow at most 3 records, so a count
        ' of 4 throws.
        If count < 0 OrElse count > (stream.Length - stream.Position) \ 32 Then
            Throw New InvalidDataException("Invalid timing data count: " & count)
        End If
        ' When count is 0 this becomes ReDim Data(-1), an empty array, and the loop below does not
        ' run.
        ReDim Data(count - 1)
        For idx As Integer = 0 To count - 1
            Data(idx) = New TimingData
            Data(idx).ClientNow = New Date(reader.ReadInt64, DateTimeKind.Utc)
            Data(idx).ClientLast = New Date(reader.ReadInt64, DateTimeKind.Utc)
            Data(idx).ServerNow = New Date(reader.ReadInt64, DateTimeKind.Utc)
            Data(idx).ServerLast = New Date(reader.ReadInt64, DateTimeKind.Utc)
        Next
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New System.Xml.XmlDocument
        Dim root As System.Xml.XmlNode

        root = xmlDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        xmlDoc.AppendChild(root)

        XMLUtil.SaveAttribute(root, "UserID", UserID)
        XMLUtil.SaveAttribute(root, "SessionID", SessionID)
        XMLUtil.SaveAttribute(root, "Count", Data.Length)
        For Each item As TimingData In Me.Data
            Dim child As System.Xml.XmlNode
            child = xmlDoc.CreateNode(Xml.XmlNodeType.Element, "Data", "")
            root.AppendChild(child)
            XMLUtil.SaveAttribute(child, "ClientNow", item.ClientNow.Ticks.ToString)
            XMLUtil.SaveAttribute(child, "ClientLast", item.ClientLast.Ticks.ToString)
            XMLUtil.SaveAttribute(child, "ServerNow", item.ServerNow.Ticks.ToString)
            XMLUtil.SaveAttribute(child, "ServerLast", item.ServerLast.Ticks.ToString)
        Next
        Return root.OuterXml
    End Function

End Class
