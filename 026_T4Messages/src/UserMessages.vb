''' <summary>
''' Defines several message types that derive from Message, each filling in the same four overrides.
''' InitMessageData resets the fields. BuildMessageBytes writes them as a UTF-8 binary payload.
''' ParseMessageBytes reads them back in exactly the same order, and BuildMessageXML renders an XML
''' element named after the message type. Each class has two constructors: one for an outgoing
''' message at the class's current version constant, and one that passes a received version and
''' payload to the base. ParseMessageBytes checks MessageVersion before reading trailing fields, so
''' a new field must be written last, read under a new version test, and matched by raising the
''' version constant.
''' </summary>
Public Class MsgUserSettings
  Inherits Message
  ''' <summary>
  ''' Highest layout this class writes; ParseMessageBytes knows the fields of every version from 1
  ''' to 5.
  ''' </summary>
  Private Const mciMessageVersion As Int16 = 5

  Public Settings As String
  Public FileData() As Byte
  Public UserID As String
  Public Filename As String
  Public Username As String

  Public Sub New()
    MyBase.New(MessageType.UserSettings, MessageCategory.Misc, mciMessageVersion)
  End Sub

  ''' <summary>
  ''' Used for received data: both the payload's version and this class's current version go to the
  ''' base along with the bytes.
  ''' </summary>
  Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
    MyBase.New(MessageType.UserSettings, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    Settings = ""
    UserID = ""
    Filename = ""
    Username = ""
    ' Decoding an empty Base64 string gives a zero-length array rather than Nothing, so
    ' FileData.Length can be read in BuildMessageBytes and BuildMessageXML.
    FileData = System.Convert.FromBase64String("")
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim aoMemStream As New IO.MemoryStream
    Dim aoWriter As New IO.BinaryWriter(aoMemStream, System.Text.Encoding.UTF8)

    ' BinaryWriter.Write(String) throws on Nothing, so IfNull substitutes an empty string; the
    ' string is written with a 7-bit length prefix followed by UTF-8 bytes.
    aoWriter.Write(Message.IfNull(Settings, ""))
    aoWriter.Write(Message.IfNull(UserID, ""))
    ' Filename and Username go through the shared short-string helper rather than
    ' BinaryWriter.Write, so the parser has to use the matching ReadShortString for these two
    ' fields.
    Message.WriteShortString(aoWriter, Filename)
    Message.WriteShortString(aoWriter, Username)

    ' The file bytes are framed by a 4-byte little-endian Int32 count; for example, 3 bytes of
    ' data become 03 00 00 00 followed by those 3 bytes.
    aoWriter.Write(FileData.Length)
    aoWriter.Write(FileData)

    Return aoMemStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim aoMemStream As New System.IO.MemoryStream(pbData)
    Dim aoReader As New System.IO.BinaryReader(aoMemStream, System.Text.Encoding.UTF8)

    ' Settings is the only field present at every version; the reads below follow the write order
    ' and stop at the sender's version.
    Me.Settings = aoReader.ReadString
    ' Each later field is read only if the payload's version includes it; a version 3 payload, for
    ' example, yields Settings, UserID and Filename, while Username and FileData are left empty.
    If MessageVersion > 1 Then Me.UserID = aoReader.ReadString Else Me.UserID = ""
    If MessageVersion > 2 Then Me.Filename = Message.ReadShortString(aoReader) Else Me.Filename = ""
    If MessageVersion > 3 Then Me.Username = Message.ReadShortString(aoReader) Else Me.Username = ""

    If MessageVersion > 4 Then
      Dim aiSettingsLength As Int32
      aiSettingsLength = aoReader.ReadInt32
      ' The declared length is capped at the bytes left in the stream; a prefix of 100 with 40
      ' bytes remaining reads 40. A negative prefix stays negative after Math.Min, and ReadBytes
      ' throws on it.
      FileData = aoReader.ReadBytes(CInt(Math.Min(CLng(aiSettingsLength), aoMemStream.Length - aoMemStream.Position)))
    Else
      FileData = System.Convert.FromBase64String("")
    End If
  End Sub 'ParseMessageBytes

  Protected Overrides Function BuildMessageXML() As String
    Dim aoDoc As New System.Xml.XmlDocument
    Dim aoRoot As Xml.XmlNode

    aoRoot = aoDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
    aoDoc.AppendChild(aoRoot)

    XMLUtil.SaveAttribute(aoRoot, "UserID", UserID)
    XMLUtil.SaveAttribute(aoRoot, "Username", Username)
    XMLUtil.SaveAttribute(aoRoot, "Filename", Filename)
    ' Both branches put Settings in as inner XML, so it must be well-formed markup. The branch
    ' only picks which length attribute is recorded, and the file bytes themselves never appear in
    ' the XML.
    If FileData.Length > 0 Then
      XMLUtil.SaveAttribute(aoRoot, "FileDataLength", FileData.Length)
      aoRoot.InnerXml = Settings
    Else
      XMLUtil.SaveAttribute(aoRoot, "SettingsLength", Settings.Length)
      aoRoot.InnerXml = Settings
    End If

    Return aoRoot.OuterXml
  End Function 'BuildMessageXML
End Class 'MsgUserSettings

''' <summary>
''' Carries a user ID and a list of ClearingExchange entries; each entry serializes itself into the
''' same writer and reads itself back from the same reader.
''' </summary>
Public Class MsgUserClearingExchange
  Inherits Message
  Private Const mciMessageVersion As Int16 = 1

  Public UserID As String
  Public ClearingExchanges As List(Of ClearingExchange)

  Public Sub New()
    MyBase.New(MessageType.UserClearingExchange, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
    MyBase.New(MessageType.UserClearingExchange, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    UserID = ""
    ClearingExchanges = New List(Of ClearingExchange)
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim aoMemStream As New IO.MemoryStream
    Dim aoWriter As New IO.BinaryWriter(aoMemStream, System.Text.Encoding.UTF8)

    ' Unlike MsgUserSettings, UserID is written without an IfNull guard.
    aoWriter.Write(UserID)
    ' The entry count uses the 7-bit variable-length encoding, so counts below 128 take a single
    ' byte.
    Write7BitInt(aoWriter, ClearingExchanges.Count)
    For Each aoClearingExchange As MsgUserClearingExchange.ClearingExchange In ClearingExchanges
      aoClearingExchange.BuildMessageBytes(aoWriter)
    Next

    Return aoMemStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim aoMemStream As New System.IO.MemoryStream(pbData)
    Dim aoReader As New System.IO.BinaryReader(aoMemStream, System.Text.Encoding.UTF8)

    UserID = aoReader.ReadString
    ClearingExchanges = New List(Of ClearingExchange)
    ' The count minus one is the loop's inclusive upper bound; a count of 0 gives -1 and no
    ' entries are read.
    Dim aiCount As Integer = CType(Read7BitInt(aoReader), Integer) - 1
    For aiIndex As Integer = 0 To aiCount
      ' Each ClearingExchange constructor consumes exactly its own bytes, leaving the reader at
      ' the start of the next entry.
      ClearingExchanges.Add(New ClearingExchange(aoReader))
    Next
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim aoDoc As New System.Xml.XmlDocument
    Dim aoRoot As Xml.XmlNode

    aoRoot = aoDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
    aoDoc.AppendChild(aoRoot)

    XMLUtil.SaveAttribute(aoRoot, "UserID", Me.UserID)

    ' PresenceMap is not emitted. Optional fields that were never set appear as whatever
    ' SaveAttribute makes of Nothing or of the enum's default value.
    For Each aoSub As MsgUserClearingExchange.ClearingExchange In Me.ClearingExchanges
      Dim aoNode As Xml.XmlNode = aoDoc.CreateNode(Xml.XmlNodeType.Element, "ClearingExchange", "")
      aoRoot.AppendChild(aoNode)
      XMLUtil.SaveAttribute(aoNode, "ClearingExchange", aoSub.ExchangeID)
      XMLUtil.SaveAttribute(aoNode, "ExchangeLoginID", aoSub.ExchangeLoginID)
      XMLUtil.SaveAttribute(aoNode, "ExchangeLoginID2", aoSub.ExchangeLoginID2)
      XMLUtil.SaveAttribute(aoNode, "ExchangeLocation", aoSub.ExchangeLocation)
      ' MarketDataType is written as its integer value rather than its name.
      XMLUtil.SaveAttribute(aoNode, "MarketDataType", CInt(aoSub.MarketDataType))
      XMLUtil.SaveAttribute(aoNode, "SMPID", aoSub.SMPID)
      XMLUtil.SaveAttribute(aoNode, "ExtraDetail", aoSub.ExtraDetail)
    Next

    Return aoRoot.OuterXml
  End Function

  ''' <summary>
  ''' An immutable entry. PresenceMap records which optional fields were supplied, and only those
  ''' are written, always after ExchangeID and the map itself.
  ''' </summary>
  Public Class ClearingExchange
    Public ReadOnly ExchangeID As String
    Public ReadOnly PresenceMap As PresenceMapType
    Public ReadOnly ExchangeLoginID As String
    Public ReadOnly ExchangeLoginID2 As String
    Public ReadOnly ExchangeLocation As String
    Public ReadOnly MarketDataType As MarketDataType
    Public ReadOnly SMPID As String
    Public ReadOnly ExtraDetail As String

    ''' <summary>
    ''' Each public constructor sets exactly the map bits for the optional fields it assigns;
    ''' ExchangeID is always written, so it has no bit.
    ''' </summary>
    Public Sub New(ByVal psClearingExchange As String, ByVal psExchangeLocation As String)
      ExchangeID = psClearingExchange
      ExchangeLocation = psExchangeLocation
      PresenceMap = (PresenceMapType.ExchangeLocation)
    End Sub

    Public Sub New(ByVal psClearingExchange As String, ByVal psExchangeLoginID As String, psExchangeLocation As String)
      ExchangeID = psClearingExchange
      ExchangeLoginID = psExchangeLoginID
      ExchangeLocation = psExchangeLocation
      PresenceMap = (PresenceMapType.ExchangeLoginID Or PresenceMapType.ExchangeLocation)
    End Sub

    ''' <summary>
    ''' This overload sets five optional fields but not MarketDataType, so that bit stays clear and
    ''' the field is never written.
    ''' </summary>
    Public Sub New(ByVal psClearingExchange As String, psExchangeLoginID As String, psExchangeLoginID2 As String, psExchangeLocation As String, ByVal psSMPID As String, ByVal psExtraDetail As String)
      ExchangeID = psClearingExchange
      ExchangeLoginID = psExchangeLoginID
      ExchangeLoginID2 = psExchangeLoginID2
      ExchangeLocation = psExchangeLocation
      SMPID = psSMPID
      ExtraDetail = psExtraDetail

      PresenceMap = (PresenceMapType.ExchangeLoginID Or PresenceMapType.ExchangeLoginID2 Or PresenceMapType.ExchangeLocation Or PresenceMapType.SMPID Or PresenceMapType.ExtraDetail)
    End Sub

    Public Sub New(ByVal psClearingExchange As String, ByVal penMarketDataType As MarketDataType)
      ExchangeID = psClearingExchange
      MarketDataType = penMarketDataType
      PresenceMap = (PresenceMapType.MarketDataType)
    End Sub

    ''' <summary>
    ''' Reads ExchangeID and then the map, then each flagged field in ascending bit order. For
    ''' example, a map of 5 (ExchangeLoginID plus ExchangeLocation) reads two short strings and
    ''' nothing more, and unflagged fields keep their default values.
    ''' </summary>
    Friend Sub New(ByVal poReader As IO.BinaryReader)
      ExchangeID = ReadShortString(poReader)
      PresenceMap = CType(Read7BitInt(poReader), PresenceMapType)
      If (PresenceMap And PresenceMapType.ExchangeLoginID) > 0 Then ExchangeLoginID = ReadShortString(poReader)
      If (PresenceMap And PresenceMapType.ExchangeLoginID2) > 0 Then ExchangeLoginID2 = ReadShortString(poReader)
      If (PresenceMap And PresenceMapType.ExchangeLocation) > 0 Then ExchangeLocation = ReadShortString(poReader)
      If (PresenceMap And PresenceMapType.MarketDataType) > 0 Then MarketDataType = CType(Read7BitInt(poReader), MarketDataType)
      If (PresenceMap And PresenceMapType.SMPID) > 0 Then SMPID = ReadShortString(poReader)
      ' ExtraDetail uses ReadString rather than ReadShortString; the writer uses WriteString at
      ' the same point, and the two must stay paired.
      If (PresenceMap And PresenceMapType.ExtraDetail) > 0 Then ExtraDetail = ReadString(poReader)
    End Sub

    ''' <summary>
    ''' The write order must match the reading constructor bit for bit: ID, map, then the optional
    ''' fields from the lowest flag to the highest.
    ''' </summary>
    Friend Sub BuildMessageBytes(ByVal poWriter As IO.BinaryWriter)
      WriteShortString(poWriter, ExchangeID)
      Write7BitInt(poWriter, PresenceMap)
      If (PresenceMap And PresenceMapType.ExchangeLoginID) > 0 Then WriteShortString(poWriter, ExchangeLoginID)
      If (PresenceMap And PresenceMapType.ExchangeLoginID2) > 0 Then WriteShortString(poWriter, ExchangeLoginID2)
      If (PresenceMap And PresenceMapType.ExchangeLocation) > 0 Then WriteShortString(poWriter, ExchangeLocation)
      If (PresenceMap And PresenceMapType.MarketDataType) > 0 Then Write7BitInt(poWriter, MarketDataType)
      If (PresenceMap And PresenceMapType.SMPID) > 0 Then WriteShortString(poWriter, SMPID)
      If (PresenceMap And PresenceMapType.ExtraDetail) > 0 Then WriteString(poWriter, ExtraDetail)
    End Sub

    ''' <summary>
    ''' Each member is a distinct power of two, so any combination is a unique integer. A new flag
    ''' needs a new bit and must be handled at the same position in both the reader and the writer.
    ''' </summary>
    <Flags()>
    Public Enum PresenceMapType
      None = 0
      ExchangeLoginID = 1
      ExchangeLoginID2 = 2
      ExchangeLocation = 4
      MarketDataType = 8
      SMPID = 16
      ExtraDetail = 32
    End Enum
  End Class
End Class

''' <summary>
''' Carries a user ID, an AssignedType and a list of accounts. The list is kept private and exposed
''' through Add, Count, Item and GetEnumerator.
''' </summary>
Public Class MsgUserAccounts
  Inherits Message
  ''' <summary>
  ''' Version 2 added AssignedType and version 3 added per-account modes; both are appended after
  ''' the account list.
  ''' </summary>
  Private Const mciMessageVersion As Int16 = 3

  Public UserID As String
  Public AssignedType As AssignedType

#Region "Supporting Collection Classes"
  Public Class Account
    Public AccountID As String
    Public Allowed As Boolean
    Public Mode As AccountMode
    Public Sub New(ByVal psAccountID As String, ByVal pbAllowd As Boolean, ByVal penMode As AccountMode)
      AccountID = psAccountID
      Allowed = pbAllowd
      Me.Mode = penMode
    End Sub
  End Class
  Private moCol As List(Of Account) 'Of Account
#End Region

  Public Sub New()
    MyBase.New(MessageType.UserAccounts, MessageCategory.Account, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
    MyBase.New(MessageType.UserAccounts, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    UserID = ""
    moCol = New List(Of Account)
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim aoMemStream As New IO.MemoryStream
    Dim aoWriter As New IO.BinaryWriter(aoMemStream, System.Text.Encoding.UTF8)

    WriteShortString(aoWriter, UserID)

    ' The account count is a fixed 4-byte Int32, unlike the 7-bit count used by
    ' MsgUserClearingExchange.
    aoWriter.Write(moCol.Count)
    For Each aoAccount As Account In moCol
      WriteShortString(aoWriter, aoAccount.AccountID)
      WriteBoolean(aoWriter, aoAccount.Allowed)
    Next

    ' AssignedType is packed into one byte, so its value must fit in a byte.
    WriteInt(aoWriter, Convert.ToInt32(AssignedType), IntSize.Byte)

    ' Modes form a second block, in the same account order, placed after AssignedType, so the
    ' parser can fill them in by index after the first pass.
    For Each aoAccount As Account In moCol
      Write7BitInt(aoWriter, aoAccount.Mode)
    Next

    Return aoMemStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim aoMemStream As New System.IO.MemoryStream(pbData)
    Dim aoReader As New IO.BinaryReader(aoMemStream, System.Text.Encoding.UTF8)

    moCol = New List(Of Account)

    UserID = ReadShortString(aoReader)

    Dim aiCount As Int32 = aoReader.ReadInt32
    For aiLoop As Int32 = 0 To aiCount - 1
      Dim asAccountID As String = ReadShortString(aoReader)
      Dim bAllowed As Boolean = ReadBoolean(aoReader)
      ' Mode starts as the integer -1 cast to AccountMode; payloads below version 3 keep that
      ' value.
      moCol.Add(New Account(asAccountID, bAllowed, CType(-1, AccountMode)))
    Next

    If MessageVersion > 1 Then
      Me.AssignedType = CType(ReadInt(aoReader, IntSize.Byte), AssignedType)
    Else
      ' Version 1 payloads carry no assigned type, so AT is used as the default.
      Me.AssignedType = AssignedType.AT
    End If

    If MessageVersion > 2 Then
      ' Reuses aiCount and list indexes, which depends on accounts having been added in the order
      ' they were written.
      For aiLoop As Int32 = 0 To aiCount - 1
        moCol(aiLoop).Mode = CType(Read7BitInt(aoReader), AccountMode)
      Next
    End If
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim aoDoc As Xml.XmlDocument = New Xml.XmlDocument
    Dim aoRoot As Xml.XmlNode = aoDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
    aoDoc.AppendChild(aoRoot)

    XMLUtil.SaveAttribute(aoRoot, "UserID", UserID)
    XMLUtil.SaveAttribute(aoRoot, "AssignedType", Me.AssignedType.ToString)
    XMLUtil.SaveAttribute(aoRoot, "Count", moCol.Count.ToString)

    For Each aoAccount As Account In moCol
      Dim aoAcount As Xml.XmlNode = aoDoc.CreateNode(Xml.XmlNodeType.Element, "Account", "")
      aoRoot.AppendChild(aoAcount)

      XMLUtil.SaveAttribute(aoAcount, "AccountID", aoAccount.AccountID)
      XMLUtil.SaveAttribute(aoAcount, "Allowed", aoAccount.Allowed)
      ' Mode is emitted as an integer, so accounts parsed from older payloads show -1.
      XMLUtil.SaveAttribute(aoAcount, "Mode", CInt(aoAccount.Mode))
    Next
    Return aoRoot.OuterXml
  End Function

  Public Sub Add(ByVal psAccountID As String, ByVal pbAllowed As Boolean, ByVal penMode As AccountMode)
    moCol.Add(New Account(psAccountID, pbAllowed, penMode))
  End Sub
  Public ReadOnly Property Count() As Integer
    Get
      Return moCol.Count
    End Get
  End Property
  ''' <summary>
  ''' Indexes straight into the list, so an out-of-range index throws ArgumentOutOfRangeException.
  ''' </summary>
  Default Public ReadOnly Property Item(ByVal index As Integer) As Account
    Get
      Return moCol.Item(index)
    End Get
  End Property

#Region " IEnumerable "
  ''' <summary>
  ''' Returns the list's non-generic enumerator, yielding Account objects in insertion order.
  ''' </summary>
  Public Function GetEnumerator() As IEnumerator
    Return moCol.GetEnumerator
  End Function
#End Region

End Class

''' <summary>
''' Announces a user together with firm and parent-firm details, a list of role names and a list of
''' exchange entries. Each list is framed by an Int32 count followed by short strings.
''' </summary>
Public Class MsgPrivilagedLoginAnnouncement
  Inherits Message
  Private Const mciMessageVersion As Int16 = 1

  Public UserID As String
  Public UserName As String
  Public Firm As String
  Public FirmID As String
  Public ParentFirmID As String
  Public ParentFirm As String
  Public Roles As List(Of String)
  Public Exchanges As List(Of Exchange)

    ''' <summary>
    ''' Fields default to empty strings rather than Nothing, so a new Exchange can be serialized
    ''' without setting every field.
    ''' </summary>
    Public Class Exchange
        Public ExchangeID As String = ""
        Public PrimaryUserID As String = ""
        Public SecondaryUserID As String = ""
        Public Location As String = ""
    End Class

    Public Sub New()
    MyBase.New(MessageType.PrivilegedLoginAnnouncement, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
    MyBase.New(MessageType.PrivilegedLoginAnnouncement, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
        UserID = ""
        UserName = ""
        Firm = ""
        FirmID = ""
        ParentFirmID = ""
        ParentFirm = ""
        Roles = New List(Of String)
        Exchanges = New List(Of Exchange)
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim aoMemStream As New IO.MemoryStream
    Dim aoWriter As New IO.BinaryWriter(aoMemStream, System.Text.Encoding.UTF8)

        WriteShortString(aoWriter, UserID)
        WriteShortString(aoWriter, UserName)
        ' FirmID is written before Firm, the reverse of the field declarations; ParseMessageBytes
        ' reads them in this same order.
        WriteShortString(aoWriter, FirmID)
        WriteShortString(aoWriter, Firm)
        WriteShortString(aoWriter, ParentFirmID)
        WriteShortString(aoWriter, ParentFirm)
        ' The roles and exchanges lists each get a 4-byte Int32 count, then their elements.
        aoWriter.Write(Roles.Count)
        For Each Role As String In Roles
            WriteShortString(aoWriter, Role)
        Next
        aoWriter.Write(Exchanges.Count)
        For Each Exchange As Exchange In Exchanges
            WriteShortString(aoWriter, Exchange.ExchangeID)
            WriteShortString(aoWriter, Exchange.PrimaryUserID)
            WriteShortString(aoWriter, Exchange.SecondaryUserID)
            WriteShortString(aoWriter, Exchange.Location)
        Next
    Return aoMemStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim aoMemStream As New System.IO.MemoryStream(pbData)
    Dim aoReader As New System.IO.BinaryReader(aoMemStream, System.Text.Encoding.UTF8)

    Me.UserID = ReadShortString(aoReader)
    Me.UserName = ReadShortString(aoReader)
    Me.FirmID = ReadShortString(aoReader)
    Me.Firm = ReadShortString(aoReader)
    Me.ParentFirmID = ReadShortString(aoReader)
    Me.ParentFirm = ReadShortString(aoReader)
    ' A count of 0 or less leaves the list empty, because the loop's upper bound is below its
    ' start.
    Dim RoleCount As Integer = aoReader.ReadInt32
        Roles = New List(Of String)
        For i As Integer = 0 To RoleCount - 1
            Roles.Add(ReadShortString(aoReader))
        Next
        Dim ExchangeCount As Integer = aoReader.ReadInt32
        Exchanges = New List(Of Exchange)
        For i As Integer = 0 To ExchangeCount - 1
            ' Each exchange takes four consecutive short strings, in the order BuildMessageBytes
            ' wrote them.
            Dim Ex As New Exchange
            Ex.ExchangeID = ReadShortString(aoReader)
            Ex.PrimaryUserID = ReadShortString(aoReader)
            Ex.SecondaryUserID = ReadShortString(aoReader)
            Ex.Location = ReadShortString(aoReader)
            Exchanges.Add(Ex)
        Next
    End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim aoDoc As New System.Xml.XmlDocument
        Dim aoRoot As Xml.XmlNode = aoDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
    aoDoc.AppendChild(aoRoot)
    ' The XML attribute is spelled UserId here, while the other messages use UserID.
    XMLUtil.SaveAttribute(aoRoot, "UserId", UserID)
    XMLUtil.SaveAttribute(aoRoot, "Username", UserName)
    XMLUtil.SaveAttribute(aoRoot, "FirmID", FirmID)
    XMLUtil.SaveAttribute(aoRoot, "Firm", Firm)
    XMLUtil.SaveAttribute(aoRoot, "ParentFirmID", ParentFirmID)
    XMLUtil.SaveAttribute(aoRoot, "ParentFirm", ParentFirm)
    For Each Role As String In Roles
      Dim aoNode As Xml.XmlNode = aoDoc.CreateNode(Xml.XmlNodeType.Element, "Role", "")
      aoRoot.AppendChild(aoNode)
      XMLUtil.SaveAttribute(aoNode, "Name", Role)
    Next
    For Each Exchange As Exchange In Exchanges
      Dim aoNode As Xml.XmlNode = aoDoc.CreateNode(Xml.XmlNodeType.Element, "Exchange", "")
      aoRoot.AppendChild(aoNode)
            XMLUtil.SaveAttribute(aoNode, "ExchangeID", Exchange.ExchangeID)
            XMLUtil.SaveAttribute(aoNode, "PrimaryUserID", Exchange.PrimaryUserID)
            XMLUtil.SaveAttribute(aoNode, "SecondaryUserID", Exchange.SecondaryUserID)
            XMLUtil.SaveAttribute(aoNode, "Location", Exchange.Location)
        Next
    Return aoRoot.OuterXml
  End Function

End Class

''' <summary>
''' Carries a single opaque byte array framed by an Int32 length; its XML form holds it as Base64.
''' </summary>
Public Class MsgSSIChallenge
  Inherits Message
  Private Const mciMessageVersion As Int16 = 1

  Public ChallengeValue() As Byte

  Public Sub New()
    MyBase.New(MessageType.SSIChallenge, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
    MyBase.New(MessageType.SSIChallenge, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    ' ReDim with an upper bound of -1 makes a zero-length array, so ChallengeValue.Length works
    ' before anything is assigned.
    ReDim ChallengeValue(-1)
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim aoMemStream As New IO.MemoryStream
    Dim aoWriter As New IO.BinaryWriter(aoMemStream, System.Text.Encoding.UTF8)

    ' A 4-byte Int32 length is written first, then the raw bytes.
    aoWriter.Write(ChallengeValue.Length)
    aoWriter.Write(ChallengeValue, 0, ChallengeValue.Length)

    Return aoMemStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    ' No encoding is passed because only an integer and raw bytes are read.
    Dim aoReader As New IO.BinaryReader(New IO.MemoryStream(pbData))
    ' Reads the length prefix and then that many bytes. If the stream ends early, ReadBytes
    ' returns fewer bytes, and a negative length makes it throw.
    ChallengeValue = aoReader.ReadBytes(aoReader.ReadInt32)
  End Sub


  Protected Overrides Function BuildMessageXML() As String
    Dim aoDoc As New System.Xml.XmlDocument
    Dim aoRoot As Xml.XmlNode = aoDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
    aoDoc.AppendChild(aoRoot)
    ' The bytes are Base64-encoded, because an XML attribute can only hold text.
    XMLUtil.SaveAttribute(aoRoot, "ChallengeValue", Convert.ToBase64String(ChallengeValue))
    Return aoRoot.OuterXml
  End Function

End Class
