''' <summary>
''' Carries a login response and converts it to binary, from binary and to XML. The response holds
''' the result, user and password-policy details, server data, exchanges, accounts, embedded
''' messages and firm details. The payload starts with a fixed header, then each exchange's core
''' record and then each account's core record. Later layout versions append separate passes over
''' the same exchanges or accounts rather than extending each record. These passes carry no count of
''' their own, so they rely on the earlier counts and on both lists keeping the same order when
''' written and read.
''' </summary>
Public Class MsgLoginResponse2 : Inherits Message
    ''' <summary>
    ''' Version 9 payloads are the first to end with the per-account Mode pass, which
    ''' BuildMessageBytes always writes.
    ''' </summary>
    Private Const mciMessageVersion As Int16 = 9

    Public UserID As String
    Public Result As LoginResult
    Public Roles As String
    Public BrandName As String
    Public UserName As String
    Public ServerName As String
    Public PwdComplexity As Boolean
    Public PwdExpireDays As Int32
    Public PwdHistoryDays As Int32
    Public AutoPull As AutoPullType
    Public PwdExpiresAt As DateTime
    Public ServerVersion As String
    ''' <summary>
    ''' An exchange's data is split across the payload. ExchangeID, Description, Disabled and
    ''' ContractType sit in the core record, while UDS, MarketDataType and ClearingExchange come in
    ''' later passes matched by position. ClearingExchange has no initializer, so it stays Nothing
    ''' when parsing payloads older than version 5.
    ''' </summary>
    Public Class Exchange
        Public ExchangeID As String
        Public Description As String
        Public Disabled As Boolean
        Public ContractType As ContractType
        Public UDS As Boolean
        Public MarketDataType As MarketDataType
        Public ClearingExchange As String
    End Class
    Public Exchanges As Generic.List(Of Exchange)
    ''' <summary>
    ''' Accounts keep these initializer values when parsing payloads older than version 6
    ''' (AccountName, DisplayName) or version 9 (Mode).
    ''' </summary>
    Public Class Account
        Public AccountID As String
        Public AccountNumber As String
        Public AccountName As String = ""
        Public DisplayName As String = ""
        Public Mode As AccountMode = AccountMode.None
    End Class
    Public Accounts As Generic.List(Of Account)
    ''' <summary>
    ''' Each embedded message is framed with its own type, version and length, so the reader can
    ''' skip over its bytes without knowing its layout.
    ''' </summary>
    Public Messages As Generic.List(Of Message)

    Public FirmID As String                 'v4.1
    Public Firm As String                   'v4.1
    Public ParentFirmID As String           'v4.1
    Public ParentFirm As String             'v4.1
    Public DeviceAuthorized As Boolean      'v4.2

    Public Sub New()
        MyBase.New(MessageType.LoginResponse2, MessageCategory.Misc, mciMessageVersion)

        'initialize

    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.LoginResponse2, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, False)

        'initialize

    End Sub

    ''' <summary>
    ''' The lists start empty rather than Nothing, so BuildMessageBytes on a fresh message writes
    ''' zero counts and skips its loops. Result, AutoPull and the password-policy numbers keep their
    ''' type defaults.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        UserID = ""
        Roles = ""
        BrandName = ""
        UserName = ""
        ServerName = ""
        ServerVersion = ""
        Exchanges = New Generic.List(Of Exchange)
        Accounts = New Generic.List(Of Account)
        Messages = New Generic.List(Of Message)
        FirmID = ""
        Firm = ""
        ParentFirmID = ""
        ParentFirm = ""
        DeviceAuthorized = False
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim poStream As New System.IO.MemoryStream
        Dim poWriter As New System.IO.BinaryWriter(poStream, System.Text.Encoding.UTF8)
        Dim poExchange As Exchange
        Dim poAccount As Account

        Message.WriteShortString(poWriter, UserID)
        Message.WriteInt(poWriter, Convert.ToInt32(Result), IntSize.Byte)
        Message.WriteMediumString(poWriter, Roles)
        Message.WriteShortString(poWriter, BrandName)
        Message.WriteShortString(poWriter, UserName)
        Message.WriteShortString(poWriter, ServerName)
        Message.WriteBoolean(poWriter, PwdComplexity)
        poWriter.Write(PwdExpireDays)
        poWriter.Write(PwdHistoryDays)
        ' The date goes out as its Int64 Ticks and comes back through New DateTime(ticks). The
        ' instant survives, but its Kind becomes Unspecified.
        poWriter.Write(PwdExpiresAt.Ticks)
        Message.WriteInt(poWriter, CInt(AutoPull), IntSize.Byte)
        Message.WriteShortString(poWriter, ServerVersion)

        ' The counts are Int32 values written once, and the later exchange and account passes
        ' reuse them instead of writing their own.
        poWriter.Write(Exchanges.Count)
        For Each poExchange In Exchanges
            Message.WriteShortString(poWriter, poExchange.ExchangeID)
            Message.WriteShortString(poWriter, poExchange.Description)
            Message.WriteBoolean(poWriter, poExchange.Disabled)
            Message.WriteInt(poWriter, CInt(poExchange.ContractType), IntSize.Byte)
            ' The parser reads these two booleans and discards them for every version. The real
            ' MarketDataType follows in its own pass further down.
            Message.WriteBoolean(poWriter, CBool(poExchange.MarketDataType))
            Message.WriteBoolean(poWriter, False) 'Memo: Was obsolete ExchangeRestricted
        Next

        poWriter.Write(Accounts.Count)
        For Each poAccount In Accounts
            Message.WriteShortString(poWriter, poAccount.AccountID)
            Message.WriteShortString(poWriter, poAccount.AccountNumber)
        Next

        ' The UDS pass is read from version 2 onward. It follows the account block in the stream,
        ' so it cannot move into the exchange record without breaking older readers.
        For Each poExchange In Exchanges
            Message.WriteBoolean(poWriter, poExchange.UDS)
        Next

        ' Each embedded message is framed as an Int16 type, its MessageVersion, an Int32 byte
        ' length and then the bytes. The parser reads the version as Int16, so that slot must stay
        ' two bytes.
        poWriter.Write(Messages.Count)
        For Each poMessage As Message In Messages
            poWriter.Write(CShort(poMessage.MessageType))
            poWriter.Write(poMessage.MessageVersion)
            poWriter.Write(poMessage.Bytes.Length)
            poWriter.Write(poMessage.Bytes)
        Next

        For Each poExchange In Exchanges
            Message.WriteInt(poWriter, CInt(poExchange.MarketDataType), IntSize.Byte)
        Next

        For Each poExchange In Exchanges
            Message.WriteShortString(poWriter, poExchange.ClearingExchange)
        Next

        For Each poAccount In Accounts
            Message.WriteShortString(poWriter, poAccount.AccountName)
            Message.WriteShortString(poWriter, poAccount.DisplayName)
        Next

        Message.WriteShortString(poWriter, FirmID)
        Message.WriteShortString(poWriter, Firm)
        Message.WriteShortString(poWriter, ParentFirmID)
        Message.WriteShortString(poWriter, ParentFirm)
        Message.WriteBoolean(poWriter, DeviceAuthorized)

        For Each oAccount As Account In Accounts
            Message.Write7BitInt(poWriter, CInt(oAccount.Mode))
        Next

        Return poStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim poStream As New System.IO.MemoryStream(pbData)
        Dim poReader As New System.IO.BinaryReader(poStream, System.Text.Encoding.UTF8)
        Dim piIndex As Int32
        Dim piExchangeCount As Int32
        Dim piAccountCount As Int32
        Dim poExchange As Exchange
        Dim poAccount As Account

        ' The lists are recreated so that parsing into an existing object does not append to its
        ' earlier contents.
        Exchanges = New Generic.List(Of Exchange)
        Accounts = New Generic.List(Of Account)
        Messages = New Generic.List(Of Message)

        ' UserID is upper-cased on parse, so a mixed-case ID changes on a round trip; for example,
        ' "ab12" is read back as "AB12".
        UserID = UCase(Message.ReadShortString(poReader))
        Result = CType(Message.ReadInt(poReader, IntSize.Byte), LoginResult)
        Roles = Message.ReadMediumString(poReader)
        BrandName = Message.ReadShortString(poReader)
        UserName = Message.ReadShortString(poReader)
        ServerName = Message.ReadShortString(poReader)
        PwdComplexity = Message.ReadBoolean(poReader)
        PwdExpireDays = poReader.ReadInt32
        PwdHistoryDays = poReader.ReadInt32
        PwdExpiresAt = New DateTime(poReader.ReadInt64)
        AutoPull = CType(Message.ReadInt(poReader, IntSize.Byte), AutoPullType)
        ServerVersion = Message.ReadShortString(poReader)

        piExchangeCount = poReader.ReadInt32
        ' Each exchange's two trailing booleans are read and discarded. MarketDataType is filled
        ' later from its own pass, or set to 0 for payloads before version 4.
        For piIndex = 0 To piExchangeCount - 1
            poExchange = New Exchange
            poExchange.ExchangeID = Message.ReadShortString(poReader)
            poExchange.Description = Message.ReadShortString(poReader)
            poExchange.Disabled = Message.ReadBoolean(poReader)
            poExchange.ContractType = CType(Message.ReadInt(poReader, IntSize.Byte), ContractType)
            Message.ReadBoolean(poReader) 'Memo: Was obsolete marketdata
            Message.ReadBoolean(poReader) 'Memo: Was obsolete restricted
            Exchanges.Add(poExchange)
        Next

        piAccountCount = poReader.ReadInt32
        For piIndex = 0 To piAccountCount - 1
            poAccount = New Account
            poAccount.AccountID = Message.ReadShortString(poReader)
            poAccount.AccountNumber = Message.ReadShortString(poReader)
            Accounts.Add(poAccount)
        Next

        ' The extension passes index Exchanges and Accounts by position, on the rule that the i-th
        ' value in each pass belongs to the i-th record read above. Their bounds come from
        ' piExchangeCount and piAccountCount, not from the stream.
        If MessageVersion > 1 Then
            For piIndex = 0 To piExchangeCount - 1
                Exchanges(piIndex).UDS = Message.ReadBoolean(poReader)
            Next
        End If

        If MessageVersion > 2 Then
            ' A VB For loop evaluates its end bound only once, so this ReadInt32 consumes the
            ' message count a single time, before the first iteration.
            For piIndex = 0 To poReader.ReadInt32 - 1
                Dim piMsgType As Int16 = poReader.ReadInt16
                Dim piMsgVer As Int16 = poReader.ReadInt16
                Dim piLen As Int32 = poReader.ReadInt32
                ' ReadBytes copies the piLen bytes into a separate array, so the outer reader
                ' moves past the embedded message however much of it that message's own parser
                ' uses.
                Dim pbMsgData() As Byte = poReader.ReadBytes(piLen)
                Dim poMessage As Message = Message.GetMessageFromMessageType(piMsgType, piMsgVer, pbMsgData)
                Messages.Add(poMessage)
            Next
        End If

        If MessageVersion > 3 Then
            For piIndex = 0 To piExchangeCount - 1
                Exchanges(piIndex).MarketDataType = CType(Message.ReadInt(poReader, IntSize.Byte), MarketDataType)
            Next
        Else
            For piIndex = 0 To piExchangeCount - 1
                Exchanges(piIndex).MarketDataType = 0
            Next
        End If

        If MessageVersion > 4 Then
            For piIndex = 0 To piExchangeCount - 1
                Exchanges(piIndex).ClearingExchange = Message.ReadShortString(poReader)
            Next
        End If

        If MessageVersion > 5 Then
            For piIndex = 0 To piAccountCount - 1
                Accounts(piIndex).AccountName = Message.ReadShortString(poReader)
                Accounts(piIndex).DisplayName = Message.ReadShortString(poReader)
            Next
        End If

        If MessageVersion > 6 Then
            FirmID = Message.ReadShortString(poReader)
            Firm = Message.ReadShortString(poReader)
            ParentFirmID = Message.ReadShortString(poReader)
            ParentFirm = Message.ReadShortString(poReader)
        End If

        If MessageVersion > 7 Then
            DeviceAuthorized = Message.ReadBoolean(poReader)
        End If

        ' For example, a version 6 payload reads through the account names and stops. FirmID,
        ' Firm, ParentFirmID, ParentFirm, DeviceAuthorized and account Mode are then not read, and
        ' Mode stays AccountMode.None on the new Account objects.
        If MessageVersion > 8 Then
            For piIndex = 0 To piAccountCount - 1
                Accounts(piIndex).Mode = CType(Message.Read7BitInt(poReader), AccountMode)
            Next
        End If
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim poXML As New System.Xml.XmlDocument
        Dim poNode As System.Xml.XmlNode
        Dim poSubNode As System.Xml.XmlNode
        Dim poMsgNode As System.Xml.XmlNode
        Dim poExchange As Exchange
        Dim poAccount As Account
        Dim poText As System.Text.StringBuilder
        Dim poMsg As Message

        ' The root element is named after MessageType, exchanges and accounts become child
        ' elements grouped under Exchanges and Accounts, and account Mode is written as an
        ' integer.
        poNode = poXML.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        poXML.AppendChild(poNode)
        XMLUtil.SaveAttribute(poNode, "UserID", UserID)
        XMLUtil.SaveAttribute(poNode, "UserName", UserName)
        XMLUtil.SaveAttribute(poNode, "Result", Result.ToString)
        XMLUtil.SaveAttribute(poNode, "Roles", Roles)
        XMLUtil.SaveAttribute(poNode, "BrandName", BrandName)
        XMLUtil.SaveAttribute(poNode, "PwdComplexity", PwdComplexity.ToString)
        XMLUtil.SaveAttribute(poNode, "PwdExpireDays", PwdExpireDays.ToString)
        XMLUtil.SaveAttribute(poNode, "PwdHistoryDays", PwdHistoryDays.ToString)
        XMLUtil.SaveAttribute(poNode, "PwdExpiresAt", PwdExpiresAt.ToString)
        XMLUtil.SaveAttribute(poNode, "AutoPull", AutoPull.ToString)
        XMLUtil.SaveAttribute(poNode, "ServerName", ServerName)
        XMLUtil.SaveAttribute(poNode, "ServerVersion", ServerVersion)
        XMLUtil.SaveAttribute(poNode, "FirmID", Me.FirmID)
        XMLUtil.SaveAttribute(poNode, "Firm", Me.Firm)
        XMLUtil.SaveAttribute(poNode, "ParentFirmID", Me.ParentFirmID)
        XMLUtil.SaveAttribute(poNode, "ParentFirm", Me.ParentFirm)
        XMLUtil.SaveAttribute(poNode, "DeviceAuthorized", Me.DeviceAuthorized)

        poSubNode = poXML.CreateNode(Xml.XmlNodeType.Element, "Exchanges", "")
        poNode.AppendChild(poSubNode)
        For Each poExchange In Exchanges
            poMsgNode = poXML.CreateNode(Xml.XmlNodeType.Element, "Exchange", "")
            poSubNode.AppendChild(poMsgNode)
            XMLUtil.SaveAttribute(poMsgNode, "ExchangeID", poExchange.ExchangeID)
            XMLUtil.SaveAttribute(poMsgNode, "Description", poExchange.Description)
            XMLUtil.SaveAttribute(poMsgNode, "Disabled", poExchange.Disabled)
            XMLUtil.SaveAttribute(poMsgNode, "ContractType", poExchange.ContractType.ToString)
            XMLUtil.SaveAttribute(poMsgNode, "UDS", poExchange.UDS)
            XMLUtil.SaveAttribute(poMsgNode, "MarketDataType", poExchange.MarketDataType.ToString)
            XMLUtil.SaveAttribute(poMsgNode, "ClearingExchange", poExchange.ClearingExchange)
        Next

        poSubNode = poXML.CreateNode(Xml.XmlNodeType.Element, "Accounts", "")
        poNode.AppendChild(poSubNode)
        For Each poAccount In Accounts
            poMsgNode = poXML.CreateNode(Xml.XmlNodeType.Element, "Account", "")
            poSubNode.AppendChild(poMsgNode)
            XMLUtil.SaveAttribute(poMsgNode, "AccountID", poAccount.AccountID)
            XMLUtil.SaveAttribute(poMsgNode, "AccountNumber", poAccount.AccountNumber)
            XMLUtil.SaveAttribute(poMsgNode, "AccountName", poAccount.AccountName)
            XMLUtil.SaveAttribute(poMsgNode, "DisplayName", poAccount.DisplayName)
            XMLUtil.SaveAttribute(poMsgNode, "Mode", CInt(poAccount.Mode))
        Next

        poSubNode = poXML.CreateNode(Xml.XmlNodeType.Element, "Messages", "")
        poNode.AppendChild(poSubNode)
        ' The embedded messages' XML strings are joined and assigned to InnerXml, which parses
        ' them. Each ToXML result must therefore be a well-formed fragment, or the assignment
        ' throws an XmlException.
        poText = New Text.StringBuilder
        For Each poMsg In Messages
            poText.Append(poMsg.ToXML())
        Next
        poSubNode.InnerXml = poText.ToString

        Return poNode.OuterXml
    End Function
End Class
