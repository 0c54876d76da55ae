''' <summary>
''' Carries a login request and converts it to a binary payload, back from one, and to an XML
''' summary. The request holds the firm, credentials, application and client environment details,
''' provider ping figures and sign-in options. BuildMessageBytes writes every field in the order
''' that the version gates in ParseMessageBytes expect, which is not declaration order. Every field
''' after FirstLogin is read only when MessageVersion is high enough. Both the XML summary and
''' GetScrubbedBytes mask Password, NewPassword and AppLicense: the summary does so always, the
''' scrubbed copy only when a value is present.
''' </summary>
Public Class MsgLogin : Inherits Message
    ''' <summary>
    ''' Version 17 payloads are the first to carry CompatibilityVersion, the last field
    ''' BuildMessageBytes writes.
    ''' </summary>
    Private Const mciMessageVersion As Int16 = 17

    Public Firm As String
    Public Username As String
    Public Password As String
    Public Version As String
    Public AppName As String
    Public AppLicense As String
    Public FirstLogin As Boolean
    Public AdditionalUser As Boolean
    Public NewPassword As String
    Public APISystem As APISystem
    Public APIVersion As String 'Note: it is completely appropriate to use field 'Version' as version of end-user application and 'APIVersion' as value of T4.NET Library itself.
    Public MACAddress As String
    Public ClientIP As String
    Public Culture As String
    Public OSPlatform As String
    Public OSVersion As String
    Public VirtualMachine As Boolean
    Public AutoAccountSubscribe As Boolean
    Public UserSettingsFile As String
    ''' <summary>
    ''' The four Int64 values are written and read in a fixed order (Internap, Level3, Yipes, ATT),
    ''' eight bytes each. The -1 initializers match what the parser assigns for payloads older than
    ''' version 11.
    ''' </summary>
    Public Class InternetProviderPing
        Public Internap As Int64 = -1
        Public Level3 As Int64 = -1
        Public Yipes As Int64 = -1
        Public ATT As Int64 = -1
    End Class
    Private _InternetProviders As InternetProviderPing
    Public Property InternetProviders() As InternetProviderPing
        Get
            Return _InternetProviders
        End Get
        Set(ByVal value As InternetProviderPing)
            _InternetProviders = value
        End Set
    End Property
    Public SSIMethod As SimpleSignInMethod 'was AutoLoginType
    Public CreateAccount As Boolean
    Public Mode As LoginMode
    Public EULASignature As String
    Public CompatibilityVersion As String
    Public Sub New()
        MyBase.New(MessageType.Login, MessageCategory.Misc, mciMessageVersion)

        'initialize

    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.Login, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, False)

        'initialize

    End Sub

    ''' <summary>
    ''' FirstLogin is the only flag that defaults to True here. The parser always overwrites it from
    ''' the payload's first boolean, whatever the version.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        Firm = ""
        Username = ""
        Password = ""
        Version = ""
        AppName = ""
        AppLicense = ""
        FirstLogin = True
        AdditionalUser = False
        NewPassword = ""
        APISystem = 0
        APIVersion = ""
        MACAddress = ""
        ClientIP = ""
        Culture = ""
        OSPlatform = ""
        OSVersion = ""
        VirtualMachine = False
        AutoAccountSubscribe = False
        UserSettingsFile = ""
        InternetProviders = New InternetProviderPing()
        SSIMethod = SimpleSignInMethod.None
        CreateAccount = False
        Mode = LoginMode.Normal
        EULASignature = ""
        CompatibilityVersion = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim poStream As New System.IO.MemoryStream
        Dim poWriter As New System.IO.BinaryWriter(poStream, System.Text.Encoding.UTF8)

        poWriter.Write(Message.IfNull(Firm, ""))
        poWriter.Write(Message.IfNull(Username, ""))
        poWriter.Write(Message.IfNull(Password, ""))
        poWriter.Write(Message.IfNull(Version, ""))
        poWriter.Write(Message.IfNull(AppName, ""))
        poWriter.Write(Message.IfNull(AppLicense, ""))
        ' BinaryWriter writes a Boolean as one byte, matching ReadBoolean in the parser.
        ' VirtualMachine and AutoAccountSubscribe instead go through WriteBoolean and must be read
        ' back with Message.ReadBoolean.
        poWriter.Write(FirstLogin)
        poWriter.Write(AdditionalUser)
        poWriter.Write(Message.IfNull(NewPassword, ""))
        ' APISystem is written as a full Int32 and read back with ReadInt32 in the parser's
        ' version 4 block.
        poWriter.Write(CInt(APISystem))
        Message.WriteShortString(poWriter, MACAddress)
        Message.WriteShortString(poWriter, ClientIP)
        Message.WriteShortString(poWriter, Culture)
        Message.WriteShortString(poWriter, OSPlatform)
        Message.WriteShortString(poWriter, OSVersion)
        Message.WriteBoolean(poWriter, VirtualMachine)
        Message.WriteBoolean(poWriter, AutoAccountSubscribe)
        Message.WriteShortString(poWriter, UserSettingsFile)
        ' These four writes mirror the parser's version 11 block and must keep the same order.
        poWriter.Write(InternetProviders.Internap)
        poWriter.Write(InternetProviders.Level3)
        poWriter.Write(InternetProviders.Yipes)
        poWriter.Write(InternetProviders.ATT)
        Message.WriteInt(poWriter, Convert.ToInt32(SSIMethod), IntSize.Byte)
        poWriter.Write(CreateAccount)
        ' APIVersion sits after CreateAccount, far from its place in the declarations, because the
        ' parser reads it only from version 14 onward.
        poWriter.Write(Message.IfNull(APIVersion, ""))
        Message.WriteInt(poWriter, Convert.ToInt32(Mode), IntSize.Byte)
        poWriter.Write(Message.IfNull(EULASignature, ""))
        poWriter.Write(Message.IfNull(CompatibilityVersion, ""))
        Return poStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' A fresh InternetProviderPing is created before reading because the version 11 block
        ' assigns into its fields instead of replacing the object.
        InternetProviders = New InternetProviderPing
        Dim poStream As New System.IO.MemoryStream(pbData)
        Dim poReader As New System.IO.BinaryReader(poStream, System.Text.Encoding.UTF8)

        Firm = poReader.ReadString()
        Username = poReader.ReadString()
        Password = poReader.ReadString()
        Version = poReader.ReadString()
        AppName = poReader.ReadString()
        AppLicense = poReader.ReadString()
        FirstLogin = poReader.ReadBoolean()
        ' Each gate "MessageVersion > n" reads a field first written in layout n+1. For example, a
        ' version 5 payload reads through MACAddress and ClientIP, and then Culture, OSPlatform
        ' and the gated fields after them fall to their Else defaults.
        If MessageVersion > 1 Then
            AdditionalUser = poReader.ReadBoolean()
        Else
            AdditionalUser = False
        End If

        If MessageVersion > 2 Then
            NewPassword = poReader.ReadString()
        Else
            NewPassword = ""
        End If

        If MessageVersion > 3 Then
            APISystem = CType(poReader.ReadInt32, APISystem)
        Else
            APISystem = 0
        End If

        If MessageVersion > 4 Then
            MACAddress = Message.ReadShortString(poReader)
            ClientIP = Message.ReadShortString(poReader)
        Else
            MACAddress = ""
            ClientIP = ""
        End If

        If MessageVersion > 5 Then
            Culture = Message.ReadShortString(poReader)
        Else
            Culture = ""
        End If

        If MessageVersion > 6 Then
            OSPlatform = Message.ReadShortString(poReader)
            OSVersion = Message.ReadShortString(poReader)
        Else
            OSPlatform = ""
            OSVersion = ""
        End If

        If MessageVersion > 7 Then
            VirtualMachine = Message.ReadBoolean(poReader)
        Else
            VirtualMachine = False
        End If

        If MessageVersion > 8 Then
            AutoAccountSubscribe = Message.ReadBoolean(poReader)
        Else
            AutoAccountSubscribe = False
        End If

        If MessageVersion > 9 Then
            UserSettingsFile = Message.ReadShortString(poReader)
        Else
            UserSettingsFile = ""
        End If

        If MessageVersion > 10 Then
            InternetProviders.Internap = poReader.ReadInt64
            InternetProviders.Level3 = poReader.ReadInt64
            InternetProviders.Yipes = poReader.ReadInt64
            InternetProviders.ATT = poReader.ReadInt64
        Else
            InternetProviders.Internap = -1
            InternetProviders.Level3 = -1
            InternetProviders.Yipes = -1
            InternetProviders.ATT = -1
        End If

        If MessageVersion > 11 Then
            SSIMethod = CType(Message.ReadInt(poReader, IntSize.Byte), SimpleSignInMethod)
        End If

        If MessageVersion > 12 Then
            CreateAccount = poReader.ReadBoolean()
        Else
            CreateAccount = False
        End If

        If MessageVersion > 13 Then
            APIVersion = poReader.ReadString
        Else
            ' Payloads before version 14 carry no separate API version, so the application Version
            ' is reused.
            APIVersion = Version
        End If

        If MessageVersion > 14 Then
            Mode = CType(Message.ReadInt(poReader, IntSize.Byte), LoginMode)
        End If

        If MessageVersion > 15 Then
            EULASignature = poReader.ReadString
        End If

        If MessageVersion > 16 Then
            CompatibilityVersion = poReader.ReadString
        End If

        ' This also covers newer payloads that sent an empty APIVersion. After parsing, APIVersion
        ' is empty only if Version is empty as well.
        If String.IsNullOrEmpty(APIVersion) Then
            APIVersion = Version
        End If
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim poXML As System.Xml.XmlDocument = New System.Xml.XmlDocument()
        Dim poNode As System.Xml.XmlNode
        Dim poPingNode As System.Xml.XmlNode

        poNode = poXML.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        poXML.AppendChild(poNode)
        XMLUtil.SaveAttribute(poNode, "Firm", Firm)
        XMLUtil.SaveAttribute(poNode, "Username", Username)
        ' Password, AppLicense and NewPassword are always written as "***", even when empty, so
        ' the summary never reveals whether they were set.
        XMLUtil.SaveAttribute(poNode, "Password", "***")
        XMLUtil.SaveAttribute(poNode, "CreateAccount", CreateAccount)
        ' LoginMode and SSIMethod are written as integers, while APISystem below uses its enum
        ' name.
        XMLUtil.SaveAttribute(poNode, "LoginMode", CInt(Mode))
        XMLUtil.SaveAttribute(poNode, "Version", Version)
        XMLUtil.SaveAttribute(poNode, "AppName", AppName)
        XMLUtil.SaveAttribute(poNode, "AppLicense", "***")
        XMLUtil.SaveAttribute(poNode, "FirstLogin", FirstLogin.ToString)
        XMLUtil.SaveAttribute(poNode, "AdditionalUser", AdditionalUser.ToString)
        XMLUtil.SaveAttribute(poNode, "NewPassword", "***")
        XMLUtil.SaveAttribute(poNode, "APISystem", APISystem.ToString)
        XMLUtil.SaveAttribute(poNode, "APIVersion", APIVersion)
        XMLUtil.SaveAttribute(poNode, "MACAddress", MACAddress)
        XMLUtil.SaveAttribute(poNode, "ClientIP", ClientIP)
        XMLUtil.SaveAttribute(poNode, "Culture", Culture)
        XMLUtil.SaveAttribute(poNode, "OSPlatform", OSPlatform)
        XMLUtil.SaveAttribute(poNode, "OSVersion", OSVersion)
        XMLUtil.SaveAttribute(poNode, "VirtualMachine", VirtualMachine)
        XMLUtil.SaveAttribute(poNode, "AutoAccountSubscribe", AutoAccountSubscribe)
        XMLUtil.SaveAttribute(poNode, "UserSettingsFile", UserSettingsFile)
        XMLUtil.SaveAttribute(poNode, "SSIMethod", CInt(SSIMethod))
        XMLUtil.SaveAttribute(poNode, "EULASignature", EULASignature)
        XMLUtil.SaveAttribute(poNode, "CompatibilityVersion", CompatibilityVersion)
        ' The ping values go on a child element rather than the root, with one attribute per
        ' provider.
        poPingNode = poXML.CreateNode(System.Xml.XmlNodeType.Element, "InternetProviders", "")
        poNode.AppendChild(poPingNode)
        XMLUtil.SaveAttribute(poPingNode, "Internap", InternetProviders.Internap)
        XMLUtil.SaveAttribute(poPingNode, "Level3", InternetProviders.Level3)
        XMLUtil.SaveAttribute(poPingNode, "Yipes", InternetProviders.Yipes)
        XMLUtil.SaveAttribute(poPingNode, "ATT", InternetProviders.ATT)

        Return poNode.OuterXml
    End Function

    ''' <summary>
    ''' Returns the bytes of a copy rebuilt from pbData, with the passwords and license replaced
    ''' by "***". The masks are applied to msgMe, not to Me's fields.
    ''' </summary>
    Public Overrides Function GetScrubbedBytes(ByVal pbData() As Byte) As Byte()
        'scrub passwords and licenses

        Dim msgMe As MsgLogin = CType(Message.GetMessageFromMessageType(Me.MessageType, Me.MessageVersion, pbData), MsgLogin)
        ' Only non-blank values are masked, so an empty or whitespace value stays as it was in the
        ' scrubbed bytes. BuildMessageXML, by contrast, masks these fields unconditionally.
        If Not String.IsNullOrWhiteSpace(msgMe.Password) Then msgMe.Password = "***"
        If Not String.IsNullOrWhiteSpace(msgMe.NewPassword) Then msgMe.NewPassword = "***"
        If Not String.IsNullOrWhiteSpace(msgMe.AppLicense) Then msgMe.AppLicense = "***"
        msgMe.Unprepared()

        Return msgMe.Bytes()
    End Function
End Class
