' Holds the fields of a login request and converts them between a compact binary payload, a
' diagnostic XML string and a masked copy of a received payload. BuildMessageBytes writes every
' field in one fixed order, and ParseMessageBytes reads them back in that same order. Each field
' added after the first version is read only when the sender's MessageVersion is high enough;
' otherwise it gets a default. BuildMessageXML and GetScrubbedBytes both replace the password, new
' password and license with "***" so the real values do not leave the message.
Imports System.IO
Imports System.Text
Imports System.Xml

Public Class MsgLogin
    Inherits Message

    ''' <summary>
    ''' Current format version, stamped on messages built here. Each "MessageVersion &gt; N" test in
    ''' ParseMessageBytes guards a field that was appended at version N+1. A new field must be
    ''' written last, read last under a new test, and this constant must be raised to match.
    ''' </summary>
    Private Const mciMessageVersion As Int16 = 14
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
    Public APIVersion As String
    Public MACAddress As String
    Public ClientIP As String
    Public Culture As String
    Public OSPlatform As String
    Public OSVersion As String
    Public VirtualMachine As Boolean
    Public AutoAccountSubscribe As Boolean
    Public UserSettingsFile As String
    ''' <summary>
    ''' Four Int64 measurements sent as a group. The default of -1 is also what the parser assigns
    ''' when the sender's version is 10 or lower.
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
    Public SSIMethod As SimpleSignInMethod
    Public CreateAccount As Boolean

    Public Sub New()
        MyBase.New(Messages.MessageType.Login, MessageCategory.Misc, mciMessageVersion)
    End Sub

    ''' <summary>
    ''' For a received payload: the sender's version and the raw bytes go to the base together with
    ''' the current version, and parsing uses that sender's version.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(Messages.MessageType.Login, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    ''' <summary>
    ''' Defaults for a new login: empty strings, FirstLogin True, the other flags False, and
    ''' account/password sign-in. InternetProviders gets a fresh object, which BuildMessageBytes
    ''' needs because it reads its fields directly.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        Me.Firm = ""
        Me.Username = ""
        Me.Password = ""
        Me.Version = ""
        Me.AppName = ""
        Me.AppLicense = ""
        Me.FirstLogin = True
        Me.AdditionalUser = False
        Me.NewPassword = ""
        Me.APISystem = Messages.APISystem.TTTrader
        Me.APIVersion = ""
        Me.MACAddress = ""
        Me.ClientIP = ""
        Me.Culture = ""
        Me.OSPlatform = ""
        Me.OSVersion = ""
        Me.VirtualMachine = False
        Me.AutoAccountSubscribe = False
        Me.UserSettingsFile = ""
        Me.InternetProviders = New InternetProviderPing()
        Me.SSIMethod = SimpleSignInMethod.AccountPassword
        Me.CreateAccount = False
    End Sub

    ''' <summary>
    ''' The write order here is the wire format, and ParseMessageBytes must read in exactly this
    ''' order. APIVersion comes last rather than beside APISystem because it is the newest field, so
    ''' readers of older versions stop before it. IfNull replaces Nothing with "", because
    ''' BinaryWriter.Write(String) throws on a null string.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim mioStream = New MemoryStream()
        Dim lowWrite As New BinaryWriter(mioStream, Encoding.UTF8)
        lowWrite.Write(Message.IfNull(Me.Firm, ""))
        lowWrite.Write(Message.IfNull(Me.Username, ""))
        lowWrite.Write(Message.IfNull(Me.Password, ""))
        lowWrite.Write(Message.IfNull(Me.Version, ""))
        lowWrite.Write(Message.IfNull(Me.AppName, ""))
        lowWrite.Write(Message.IfNull(Me.AppLicense, ""))
        lowWrite.Write(Me.FirstLogin)
        lowWrite.Write(Me.AdditionalUser)
        lowWrite.Write(Message.IfNull(Me.NewPassword, ""))
        ' Stored as a 4-byte integer, matching ReadInt32 in the parser.
        lowWrite.Write(CType(Me.APISystem, Int32))
        Message.WriteShortString(lowWrite, Me.MACAddress)
        Message.WriteShortString(lowWrite, Me.ClientIP)
        Message.WriteShortString(lowWrite, Me.Culture)
        Message.WriteShortString(lowWrite, Me.OSPlatform)
        Message.WriteShortString(lowWrite, Me.OSVersion)
        Message.WriteBoolean(lowWrite, Me.VirtualMachine)
        Message.WriteBoolean(lowWrite, Me.AutoAccountSubscribe)
        Message.WriteShortString(lowWrite, Me.UserSettingsFile)
        ' Throws NullReferenceException if InternetProviders has been set to Nothing.
        lowWrite.Write(Me.InternetProviders.Internap)
        lowWrite.Write(Me.InternetProviders.Level3)
        lowWrite.Write(Me.InternetProviders.Yipes)
        lowWrite.Write(Me.InternetProviders.ATT)
        ' Stored in one byte, so any SSIMethod value must fit in a byte.
        Message.WriteInt(lowWrite, Convert.ToInt32(Me.SSIMethod), Message.IntSize.Byte)
        lowWrite.Write(Me.CreateAccount)
        lowWrite.Write(Message.IfNull(Me.APIVersion, ""))
        Return mioStream.ToArray()
    End Function

    ''' <summary>
    ''' Fields added in later versions are read only when the sender's version includes them. A
    ''' payload from version 1, for example, yields Firm through FirstLogin from the bytes and
    ''' defaults for everything else.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' A new object, so provider values from an earlier use of this instance cannot carry over.
        Me.InternetProviders = New InternetProviderPing()
        Dim lioStream = New MemoryStream(pbData)
        Dim lowRead = New BinaryReader(lioStream, Encoding.UTF8)
        Me.Firm = lowRead.ReadString()
        Me.Username = lowRead.ReadString()
        Me.Password = lowRead.ReadString()
        Me.Version = lowRead.ReadString()
        Me.AppName = lowRead.ReadString()
        Me.AppLicense = lowRead.ReadString()
        Me.FirstLogin = lowRead.ReadBoolean()
        If Me.MessageVersion > 1 Then
            Me.AdditionalUser = lowRead.ReadBoolean()
        Else
            Me.AdditionalUser = False
        End If
        If Me.MessageVersion > 2 Then
            Me.NewPassword = lowRead.ReadString()
        Else
            Me.NewPassword = ""
        End If
        If Me.MessageVersion > 3 Then
            Me.APISystem = CType(lowRead.ReadInt32(), Messages.APISystem)
        Else
            Me.APISystem = Messages.APISystem.TTTrader
        End If
        If Me.MessageVersion > 4 Then
            Me.MACAddress = Message.ReadShortString(lowRead)
            Me.ClientIP = Message.ReadShortString(lowRead)
        Else
            Me.MACAddress = ""
            Me.ClientIP = ""
        End If
        If Me.MessageVersion > 5 Then
            Me.Culture = Message.ReadShortString(lowRead)
        Else
            Me.Culture = ""
        End If
        If Me.MessageVersion > 6 Then
            Me.OSPlatform = Message.ReadShortString(lowRead)
            Me.OSVersion = Message.ReadShortString(lowRead)
        Else
            Me.OSPlatform = ""
            Me.OSVersion = ""
        End If
        If Me.MessageVersion > 7 Then
            Me.VirtualMachine = Message.ReadBoolean(lowRead)
        Else
            Me.VirtualMachine = False
        End If
        If Me.MessageVersion > 8 Then
            Me.AutoAccountSubscribe = Message.ReadBoolean(lowRead)
        Else
            Me.AutoAccountSubscribe = False
        End If
        If Me.MessageVersion > 9 Then
            Me.UserSettingsFile = Message.ReadShortString(lowRead)
        Else
            Me.UserSettingsFile = ""
        End If
        If Me.MessageVersion > 10 Then
            Me.InternetProviders.Internap = lowRead.ReadInt64()
            Me.InternetProviders.Level3 = lowRead.ReadInt64()
            Me.InternetProviders.Yipes = lowRead.ReadInt64()
            Me.InternetProviders.ATT = lowRead.ReadInt64()
        Else
            Me.InternetProviders.Internap = -1
            Me.InternetProviders.Level3 = -1
            Me.InternetProviders.Yipes = -1
            Me.InternetProviders.ATT = -1
        End If
        ' There is no Else branch: below version 12, SSIMethod keeps whatever value it held before
        ' parsing.
        If Me.MessageVersion > 11 Then
            Me.SSIMethod = CType(Message.ReadInt(lowRead, Message.IntSize.Byte), SimpleSignInMethod)
        End If
        If Me.MessageVersion > 12 Then
            Me.CreateAccount = lowRead.ReadBoolean()
        Else
            Me.CreateAccount = False
        End If
        ' Below version 14 there is no APIVersion on the wire, so Version stands in for it.
        If Me.MessageVersion > 13 Then
            Me.APIVersion = lowRead.ReadString()
        Else
            Me.APIVersion = Me.Version
        End If
        ' This also covers a version-14 sender that sent an empty APIVersion. For example, Version
        ' "2.1" with APIVersion "" results in APIVersion "2.1".
        If String.IsNullOrEmpty(Me.APIVersion) Then
            Me.APIVersion = Me.Version
        End If
    End Sub

    ''' <summary>
    ''' Produces a single element named after the MessageType, with one attribute per field and a
    ''' child element for the provider values. The three secret attributes always read "***", even
    ''' when the real value is empty.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New XmlDocument
        Dim msgNode As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, MyBase.MessageType.ToString, "")
        xmlDoc.AppendChild(msgNode)

        XMLUtil.SaveAttribute(msgNode, "Firm", Me.Firm)
        XMLUtil.SaveAttribute(msgNode, "Username", Me.Username)
        XMLUtil.SaveAttribute(msgNode, "Password", "***")
        XMLUtil.SaveAttribute(msgNode, "CreateAccount", Me.CreateAccount)
        XMLUtil.SaveAttribute(msgNode, "Version", Me.Version)
        XMLUtil.SaveAttribute(msgNode, "AppName", Me.AppName)
        XMLUtil.SaveAttribute(msgNode, "AppLicense", "***")
        XMLUtil.SaveAttribute(msgNode, "FirstLogin", Me.FirstLogin.ToString())
        XMLUtil.SaveAttribute(msgNode, "AdditionalUser", Me.AdditionalUser.ToString())
        XMLUtil.SaveAttribute(msgNode, "NewPassword", "***")
        XMLUtil.SaveAttribute(msgNode, "APISystem", Me.APISystem.ToString())
        XMLUtil.SaveAttribute(msgNode, "APIVersion", Me.APIVersion)
        XMLUtil.SaveAttribute(msgNode, "MACAddress", Me.MACAddress)
        XMLUtil.SaveAttribute(msgNode, "ClientIP", Me.ClientIP)
        XMLUtil.SaveAttribute(msgNode, "Culture", Me.Culture)
        XMLUtil.SaveAttribute(msgNode, "OSPlatform", Me.OSPlatform)
        XMLUtil.SaveAttribute(msgNode, "OSVersion", Me.OSVersion)
        XMLUtil.SaveAttribute(msgNode, "VirtualMachine", Me.VirtualMachine)
        XMLUtil.SaveAttribute(msgNode, "AutoAccountSubscribe", Me.AutoAccountSubscribe)
        XMLUtil.SaveAttribute(msgNode, "UserSettingsFile", Me.UserSettingsFile)
        XMLUtil.SaveAttribute(msgNode, "SSIMethod", Me.SSIMethod)
        Dim internodes As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, "InternetProviders", "")
        msgNode.AppendChild(internodes)
        XMLUtil.SaveAttribute(internodes, "Internap", Me.InternetProviders.Internap)
        XMLUtil.SaveAttribute(internodes, "Level3", Me.InternetProviders.Level3)
        XMLUtil.SaveAttribute(internodes, "Yipes", Me.InternetProviders.Yipes)
        XMLUtil.SaveAttribute(internodes, "ATT", Me.InternetProviders.ATT)

        Return msgNode.OuterXml

    End Function

    ''' <summary>
    ''' Parses pbData into a new login message and replaces each non-blank secret with "***". Values
    ''' that are empty or whitespace are left as they are, so an unset field can still be told apart
    ''' from a set one. The message is then serialized again through Unprepared and Bytes. This
    ''' instance's own fields are not changed.
    ''' </summary>
    Public Overrides Function GetScrubbedBytes(pbData() As Byte) As Byte()
        Dim loginMsg As Messages.MsgLogin = Nothing
        ' Rebuilds a login message from pbData with this message's own type and version. CType throws
        ' if the factory returns any other type.
        loginMsg = CType(Messages.Message.GetMessageFromMessageType(MessageType, Me.MessageVersion, pbData), Messages.MsgLogin)

        If Not String.IsNullOrWhiteSpace(loginMsg.Password) Then
            loginMsg.Password = "***"
        End If

        If Not String.IsNullOrWhiteSpace(loginMsg.NewPassword) Then
            loginMsg.NewPassword = "***"
        End If

        If Not String.IsNullOrWhiteSpace(loginMsg.AppLicense) Then
            loginMsg.AppLicense = "***"
        End If

        loginMsg.Unprepared()
        Return loginMsg.Bytes
    End Function
End Class
