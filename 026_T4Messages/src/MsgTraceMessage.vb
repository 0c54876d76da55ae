' Carries one trace log entry between processes and also serves as a JSON log record. Binary
' serialisation writes nine fields in a fixed order with BinaryWriter and reads them back in that
' order, while DataContract and Json.NET attributes give each field its JSON name. Read-only
' properties derive extra JSON values from the stored fields: a service name from the trace file
' path, a UTC timestamp string, a status level from the category and a constant log type.
Option Explicit On
Option Strict On
Option Infer On

Imports System
Imports System.Text.RegularExpressions
Imports System.Runtime.Serialization
Imports System.IO
Imports System.Xml

Imports Newtonsoft.Json

<DataContract>
Public Class MsgTraceMessage : Inherits Message

    ''' <summary>
    ''' ParseMessageBytes reads every field without checking MessageVersion.
    ''' </summary>
    Private Const mciMessageVersion As Short = 2

    <DataMember>
    <JsonProperty("message_id")>
    Public MessageID As String

    <DataMember>
    <JsonProperty("machine_name")>
    Public MachineName As String

    <DataMember>
    <JsonProperty("trace_file")>
    Public TraceFile As String

    ''' <summary>
    ''' Sent only as ticks, so a parsed Time has DateTimeKind.Unspecified, which ToUniversalTime
    ''' then treats as local time.
    ''' </summary>
    <DataMember>
    <JsonProperty("timestamp_cst")>
    Public Time As Date

    <DataMember>
    <JsonProperty("thread")>
    Public Thread As String

    <DataMember>
    <JsonProperty("message")>
    Public Message As String

    <DataMember>
    <JsonProperty("category")>
    Public Category As String

    <DataMember>
    <JsonProperty("isCloudLogging")>
    Public IsCloudLogging As Boolean

    <DataMember>
    <JsonProperty("source")>
    Public ServerType As String

    <DataMember>
    <JsonProperty("service")>
    Public ReadOnly Property Service As String
        Get
            If String.IsNullOrEmpty(TraceFile) Then Return ""

            ' Captures the last directory name before the file name, splitting on / or \:
            ' "C:\logs\app\trace.txt" gives "app", while a bare "trace.txt" fails the match and is
            ' returned whole.
            Dim args = Regex.Match(TraceFile, "([^\\/]+)[\\/][^\\/]+$")
            If args.Success Then Return args.Groups(1).Value
            Return TraceFile
        End Get
    End Property

    <DataMember>
    <JsonProperty("timestamp")>
    Public ReadOnly Property TimeStampISO8601_UTC As String
        Get
            ' T and Z are not format specifiers, so they appear literally; fractional seconds are
            ' cut to three digits.
            Return Time.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ss.fffZ")
        End Get
    End Property

    <DataMember>
    <JsonProperty("status")>
    ReadOnly Property Status As String
        Get
            ' Category "Error", "Email" or "TxtMsg" maps to "Error", "Warning" to "Warn", and
            ' anything else, empty included, to "Info".
            Select Case Category
                Case "Error", "Email", "TxtMsg" : Return "Error"
                Case "Warning" : Return "Warn"
                Case Else : Return "Info"
            End Select
        End Get
    End Property

    ''' <summary>
    ''' No DataMember, so DataContract serialisation leaves this out while Json.NET still writes it
    ''' as "type".
    ''' </summary>
    <JsonProperty("type")>
    ReadOnly Property LogType As String
        Get
            Return "T4"
        End Get
    End Property

    Sub New()
        MyBase.New(MessageType.TraceMessage, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.TraceMessage, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    Protected Overrides Sub InitMessageData()
        MessageID = ""
        MachineName = ""
        TraceFile = ""
        Thread = ""
        Me.Message = ""
        Category = ""
        IsCloudLogging = False
        ServerType = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim moStream As New MemoryStream()
        Dim moWriter As New BinaryWriter(moStream, System.Text.Encoding.UTF8)

        ' Strings pass through IfNull with "" as the fallback because BinaryWriter.Write(String)
        ' throws on Nothing; the order here must match ParseMessageBytes.
        moWriter.Write(IfNull(MessageID, ""))
        moWriter.Write(IfNull(MachineName, ""))
        moWriter.Write(IfNull(TraceFile, ""))
        moWriter.Write(Time.Ticks)
        moWriter.Write(IfNull(Thread, ""))
        moWriter.Write(IfNull(Me.Message, ""))
        moWriter.Write(IfNull(Category, ""))
        moWriter.Write(CBool(IsCloudLogging))
        moWriter.Write(IfNull(ServerType, ""))

        Return moStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim moStream As New MemoryStream(pbData)
        Dim moReader As New BinaryReader(moStream, System.Text.Encoding.UTF8)

        MessageID = moReader.ReadString()
        MachineName = moReader.ReadString()
        TraceFile = moReader.ReadString()
        Time = New Date(moReader.ReadInt64())
        Thread = moReader.ReadString()
        Me.Message = moReader.ReadString()
        Category = moReader.ReadString()
        IsCloudLogging = moReader.ReadBoolean()
        ServerType = moReader.ReadString()

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim doc As New XmlDocument()
        Dim node As XmlNode

        node = doc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        doc.AppendChild(node)

        XMLUtil.SaveAttribute(node, "MachineName", MachineName)
        XMLUtil.SaveAttribute(node, "TraceFile", TraceFile)
        ' Time.ToString uses the current culture, so this attribute's text can differ between
        ' machines.
        XMLUtil.SaveAttribute(node, "Time", Time.ToString)
        XMLUtil.SaveAttribute(node, "Thread", Thread)
        XMLUtil.SaveAttribute(node, "Message", Me.Message)
        XMLUtil.SaveAttribute(node, "Category", Category)
        XMLUtil.SaveAttribute(node, "MessageID", MessageID)
        XMLUtil.SaveAttribute(node, "IsCloudLogging", IsCloudLogging)
        XMLUtil.SaveAttribute(node, "ServerType", ServerType)

        Return node.OuterXml
    End Function

End Class
