''' <summary>
''' Describes a connection: the application, a debugging flag, the server type, a process ID string
''' and a server name. The byte layout opens with a legacy Int32 and Boolean, which are written as 0
''' and False and skipped on read. Each later field is read only when MessageVersion is high enough,
''' with defaults for older senders. InitMessageData derives DebuggerIsAttached from configuration
''' and the live debugger state.
''' </summary>
Public Class MsgConnectionSettings
    Inherits Message

    Private Const mciMessageVersion As Short = 4
    Public Application As Application
    Public DebuggerIsAttached As Boolean
    'Current version of the server where the connection is going. This is mainly used by the the UAT for selecting where to connect.
    Public ServerType As APIServerType
    'Optional user-specified ID for this connection to clearly separate from other connections.
    Public ProcessID As String

    'Let this message say which server we are connected to
    Public ServerName As String
    Public PID As Integer
#Region " Public Methods"
    Sub New()
        MyBase.New(MessageType.ConnectionSettings, MessageCategory.Misc, mciMessageVersion)
    End Sub
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ConnectionSettings, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
    End Sub
#End Region

#Region " Message Parsing"
    Protected Overrides Sub InitMessageData()
        Application = Application.Unknown
        Dim bDebugHeartbeat As Boolean = False
        ' TryParse leaves bDebugHeartbeat False when the setting is missing or not a valid
        ' Boolean. The flag is therefore on only when "ConnectionDebugHeartbeat" parses as True
        ' and a debugger is attached to this process.
        Boolean.TryParse(System.Configuration.ConfigurationManager.AppSettings("ConnectionDebugHeartbeat"), bDebugHeartbeat)
        DebuggerIsAttached = bDebugHeartbeat AndAlso System.Diagnostics.Debugger.IsAttached
        ServerType = APIServerType.Live
        ProcessID = ""
        ServerName = ""
    End Sub
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemoryStream As New System.IO.MemoryStream
        Dim oBinaryWriter As New System.IO.BinaryWriter(oMemoryStream, System.Text.Encoding.UTF8)

        ' These two placeholders fill the first five bytes (4 for the Int32, 1 for the Boolean).
        ' This keeps the version-gated fields below at the same offset for every version.
        oBinaryWriter.Write(Convert.ToInt32(0)) 'Set legacy value
        oBinaryWriter.Write(False) 'Set legacy value

        ' Application is written with WriteInt at IntSize.Byte and read with ReadInt at the same
        ' size. Changing one side alone shifts every later field.
        WriteInt(oBinaryWriter, Convert.ToInt32(Application), IntSize.Byte)
        WriteBoolean(oBinaryWriter, DebuggerIsAttached)
        ' ProcessID and ServerName must not be Nothing below, since BinaryWriter.Write(String)
        ' throws on a null string. InitMessageData sets both to "".
        Write7BitInt(oBinaryWriter, ServerType)
        oBinaryWriter.Write(ProcessID)
        oBinaryWriter.Write(ServerName)

        Return oMemoryStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMemoryStream As New System.IO.MemoryStream(pbData)
        Dim oBinaryReader As New System.IO.BinaryReader(oMemoryStream, System.Text.Encoding.UTF8)

        oBinaryReader.ReadInt32() 'legacy value
        oBinaryReader.ReadBoolean() 'legacy value

        ' Each check matches the version that added the field: 2 added Application, 3 added
        ' DebuggerIsAttached, and 4 added the last three. For example, a version 3 payload yields
        ' Application and DebuggerIsAttached from the bytes, ServerType Live, and empty strings.
        If MessageVersion > 1 Then
            Application = ReadInt(oBinaryReader, IntSize.Byte)
        Else
            Application = Application.Unknown
        End If

        If MessageVersion > 2 Then
            DebuggerIsAttached = ReadBoolean(oBinaryReader)
        Else
            DebuggerIsAttached = False
        End If

        If MessageVersion > 3 Then
            ServerType = Read7BitInt(oBinaryReader)
            ProcessID = oBinaryReader.ReadString
            ServerName = oBinaryReader.ReadString
        Else
            ServerType = APIServerType.Live
            ProcessID = ""
            ServerName = ""
        End If
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oXmlDoc As New System.Xml.XmlDocument
        Dim oMsgNode As Xml.XmlNode

        oMsgNode = oXmlDoc.CreateNode(System.Xml.XmlNodeType.Element, MyBase.MessageType.ToString, "")
        oXmlDoc.AppendChild(oMsgNode)

        XMLUtil.SaveAttribute(oMsgNode, "Application", Application.ToString)
        XMLUtil.SaveAttribute(oMsgNode, "DebuggerIsAttached", DebuggerIsAttached.ToString)
        XMLUtil.SaveAttribute(oMsgNode, "ServerType", CInt(ServerType))
        ' In the XML the ProcessID attribute is named T4ProcessID, not ProcessID.
        XMLUtil.SaveAttribute(oMsgNode, "T4ProcessID", ProcessID)
        XMLUtil.SaveAttribute(oMsgNode, "ServerName", ServerName)

        Return oMsgNode.OuterXml
    End Function

#End Region
End Class
