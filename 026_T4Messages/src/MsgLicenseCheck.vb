''' <summary>
''' Carries a license-check request describing a user, an application, a session and a machine, and
''' converts it between fields, a binary payload and an XML summary. BuildMessageBytes always writes
''' every field in the newest layout. ParseMessageBytes reads a fixed leading block and then gates
''' each later field on MessageVersion, filling defaults when an older payload lacks it. Each write
''' must keep a matching read in the same position: strings written with BinaryWriter.Write pair
''' with ReadString, and those written through WriteShortString pair with ReadShortString.
''' </summary>
Public Class MsgLicenseCheck : Inherits Message
    ''' <summary>
    ''' Layout version stamped on newly built messages. Anything appended to BuildMessageBytes needs
    ''' a matching "If MessageVersion &gt; n" block in ParseMessageBytes.
    ''' </summary>
    Private Const mciMessageVersion As Int16 = 5

    Public Username As String
    Public UserID As String
    Public UserAddress As String
    Public UserRoles As String
    Public AppName As String
    Public AppID As String
    Public AppMultiInstance As Boolean
    Public SessionID As String
    Public UserHandler As String
    Public DriverMode As DriverMode
    Public MACAddress As String
    Public ServerType As APIServerType
    Public LinkedUserID As String

    Public Sub New()
        MyBase.New(MessageType.LicenseCheck, MessageCategory.Misc, mciMessageVersion)

        'initialize

    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.LicenseCheck, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, False)

        'initialize

    End Sub

    ''' <summary>
    ''' These defaults match what ParseMessageBytes assigns when an older payload lacks a field,
    ''' such as DriverMode.Self and an empty MACAddress. ServerType is not assigned here, so it
    ''' keeps its enum default of 0.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        Username = ""
        UserID = ""
        UserAddress = ""
        UserRoles = ""
        AppName = ""
        AppID = ""
        AppMultiInstance = False
        SessionID = ""
        UserHandler = ""
        DriverMode = DriverMode.Self
        MACAddress = ""
        LinkedUserID = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim poStream As New System.IO.MemoryStream
        Dim poWriter As New System.IO.BinaryWriter(poStream, System.Text.Encoding.UTF8)

        poWriter.Write(Message.IfNull(Username, ""))
        poWriter.Write(Message.IfNull(UserID, ""))
        poWriter.Write(Message.IfNull(UserAddress, ""))
        poWriter.Write(Message.IfNull(UserRoles, ""))
        poWriter.Write(Message.IfNull(AppName, ""))
        poWriter.Write(Message.IfNull(AppID, ""))
        ' The boolean goes out as a four-byte Int32 (1 for True, 0 for False), not one byte. The
        ' parser reads it with ReadInt32 and CBool, which turns any nonzero value into True.
        poWriter.Write(Convert.ToInt32(AppMultiInstance))
        poWriter.Write(Message.IfNull(SessionID, ""))
        poWriter.Write(Message.IfNull(UserHandler, ""))
        poWriter.Write(Convert.ToInt32(DriverMode))
        ' For version 3 and later the parser reads these four bytes and discards them. They must
        ' stay in place to keep MACAddress and the later fields aligned.
        poWriter.Write(Convert.ToInt32(0)) 'Future: Pool
        Message.WriteShortString(poWriter, MACAddress)
        Message.WriteInt(poWriter, CInt(ServerType), IntSize.Byte)
        Message.WriteShortString(poWriter, LinkedUserID)

        Return poStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim poStream As New System.IO.MemoryStream(pbData)
        Dim poReader As New System.IO.BinaryReader(poStream, System.Text.Encoding.UTF8)

        Username = poReader.ReadString()
        UserID = poReader.ReadString()
        UserAddress = poReader.ReadString()
        UserRoles = poReader.ReadString()
        AppName = poReader.ReadString()
        AppID = poReader.ReadString()
        AppMultiInstance = CBool(poReader.ReadInt32)
        SessionID = poReader.ReadString()
        UserHandler = poReader.ReadString()
        ' For example, a version 3 payload reads DriverMode and the pool value, then stops,
        ' leaving MACAddress "", ServerType 0 and LinkedUserID "".
        If MessageVersion > 1 Then
            DriverMode = CType(poReader.ReadInt32, DriverMode)
        Else
            DriverMode = DriverMode.Self
        End If
        If MessageVersion > 2 Then
            Dim piPool As Int32 = poReader.ReadInt32 'obsolete
        End If
        If MessageVersion > 3 Then
            MACAddress = Message.ReadShortString(poReader)
        Else
            MACAddress = ""
        End If
        If MessageVersion > 4 Then
            ServerType = CType(Message.ReadInt(poReader, IntSize.Byte), APIServerType)
            LinkedUserID = Message.ReadShortString(poReader)
        Else
            ServerType = 0
            LinkedUserID = ""
        End If
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim poXML As System.Xml.XmlDocument = New System.Xml.XmlDocument()
        Dim poNode As System.Xml.XmlNode

        ' The root element is named after MessageType, and each field becomes an attribute on it.
        ' Booleans and enums use ToString, so they appear as names rather than numbers.
        poNode = poXML.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        poXML.AppendChild(poNode)
        XMLUtil.SaveAttribute(poNode, "Username", Username)
        XMLUtil.SaveAttribute(poNode, "UserID", UserID)
        XMLUtil.SaveAttribute(poNode, "UserAddress", UserAddress)
        XMLUtil.SaveAttribute(poNode, "UserRoles", UserRoles)
        XMLUtil.SaveAttribute(poNode, "AppName", AppName)
        XMLUtil.SaveAttribute(poNode, "AppID", AppID)
        XMLUtil.SaveAttribute(poNode, "AppMultiInstance", AppMultiInstance.ToString)
        XMLUtil.SaveAttribute(poNode, "SessionID", SessionID)
        XMLUtil.SaveAttribute(poNode, "UserHandler", UserHandler)
        XMLUtil.SaveAttribute(poNode, "DriverMode", DriverMode.ToString)
        XMLUtil.SaveAttribute(poNode, "MACAddress", MACAddress)
        XMLUtil.SaveAttribute(poNode, "ServerType", ServerType.ToString())
        XMLUtil.SaveAttribute(poNode, "LinkedUserID", LinkedUserID)

        Return poNode.OuterXml
    End Function
End Class
