' Builds, parses and renders as XML the FIX logon and logout session messages, choosing which tags
' to write from the message's version. Both classes follow the same cycle with their base class.
' InitMessageData clears the fields, and ParseTag receives each incoming tag after the base class
' has declined it. BuildMessageBytes appends version-specific tags to the text from
' BaseBuildMessage and encodes the result as ASCII, and BuildMessageXML writes a single element
' for display. Apart from the MsgTypes group list, every field is held as a plain string with no
' validation or conversion. The logon class also keeps credentials out of its XML and offers
' GetScrubbedBytes, which masks them in a re-parsed copy.
Imports System.Text

''' <summary>
''' FIX only Logon Message
''' </summary>
Public Class MsgFIXLogin
    Inherits MsgFIXBase

    ' Logon fields
    Public UserName As String
    ''' <summary>
    ''' Some version branches write this as a RawDataLength tag followed by the data, and others
    ''' write the bare data. Any non-blank value is shown as "***" in the XML and in scrubbed bytes.
    ''' </summary>
    Public RawData As String
    ''' <summary>
    ''' Every version branch but one writes this under the EncryptMethod tag.
    ''' </summary>
    Public EncryptMethod As String
    ''' <summary>
    ''' Kept as text with no numeric check. Every version branch writes it under the
    ''' HeartBeatInterval tag, so it is the one logon field common to all of them.
    ''' </summary>
    Public HeartBtInt As String
    Public ResetSeqNumFlag As String
    ''' <summary>
    ''' Only three version branches write this field, and one of them passes it without the extra
    ''' True argument that the other two use.
    ''' </summary>
    Public NextExpectedMsgSeqNum As String
    ''' <summary>
    ''' Written in clear by the branches that send it, but masked as "***" in the XML and in
    ''' scrubbed bytes whenever it is non-blank.
    ''' </summary>
    Public Password As String
    ''' <summary>
    ''' A single version branch writes this field; it gets the same masking as Password.
    ''' </summary>
    Public NewPassword As String
    Public TestMessageIndicator As String
    Public UDFSupportIndicator As String
    Public SuppressOrderStatus As String
    Public CancelOnDisconnect As String
    Public TradingSystemName As String
    Public TradingSystemVersion As String
    Public TradingSystemVendor As String
    ''' <summary>
    ''' Besides holding its own masked value, this field decides in one branch whether the whole
    ''' encrypted-password block is sent at all.
    ''' </summary>
    Public EncodedText As String
    Public EncryptedPasswordMethod As String
    ''' <summary>
    ''' That branch reads this field's Length whenever EncodedText is non-blank, so it must not be
    ''' Nothing in that case.
    ''' </summary>
    Public EncryptedPassword As String
    Public SessionStatus As String
    Public PartyIDSessionID As String
    Public DefaultCstmApplVerID As String
    Public DefaultApplExtID As String
    Public ApplUsageOrders As String
    Public ApplUsageQuotes As String
    Public OrderRoutingIndicator As String
    Public FIXEngineName As String
    Public FIXEngineVersion As String
    Public FIXEngineVendor As String
    Public ApplicationSystemName As String
    Public ApplicationSystemVersion As String
    Public ApplicationSystemVendor As String
    Public ThrottleTimeInterval As String
    Public ThrottleNoMsgs As String
    Public ThrottleDisconnectLimit As String
    Public SessionInstanceID As String
    Public TradSesMode As String
    Public StrategyPreference As String
    Public TimeStampPreference As String
    ''' <summary>
    ''' This list holds the repeating group that the DALLEDEX dialect sends under NoMsgTypes.
    ''' </summary>
    Public MsgTypes As MsgFIXRoot.GroupList(Of FIXMsgType)

    ' Euronext Optiq fields
    Public OEPartitionID As String
    Public LogicalAccessID As String
    Public QueueingIndicator As String
    Public SoftwareProvider As String
    Public Text As String
    Public TimeStampPrecision As String
    Public EnableCompression As String

    ' QST fields
    Public QST30001 As String
    Public QST30002 As String
    Public QST30004 As String

    'Kalshi
    Public CancelOrdersOnDisconnect As String
    Public ListenerSession As String
    ''' <summary>
    ''' Filled by ParseTag from tag number 20127 and echoed to the XML.
    ''' </summary>
    Public ReceiveSettlementReports As String
    Public SkipPendingExecReports As String

    ''' <summary>
    ''' Both constructors mark the instance as FIXLogin in the Misc category. This one takes no
    ''' data, for composing a logon field by field.
    ''' </summary>
    Sub New()
        MyBase.New(MessageType.FIXLogin, MessageCategory.Misc)
    End Sub

    ''' <summary>
    ''' Takes a message version and the raw bytes. GetScrubbedBytes obtains its copy through a
    ''' factory given the same type, version and data.
    ''' </summary>
    Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.FIXLogin, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Resets the base data first, then sets the logon fields to empty strings rather than Nothing.
    ''' This lets BuildMessageBytes read RawData.Length and EncryptedPassword.Length with no null
    ''' check, and lets the XML writer test IsNullOrWhiteSpace uniformly.
    ''' </summary>
    Protected Overrides Sub InitMessageData()

        BaseInitMessageData()

        UserName = ""
        RawData = ""
        EncryptMethod = ""
        HeartBtInt = ""
        ResetSeqNumFlag = ""
        NextExpectedMsgSeqNum = ""
        Password = ""
        NewPassword = ""
        TestMessageIndicator = ""
        UDFSupportIndicator = ""
        SuppressOrderStatus = ""
        CancelOnDisconnect = ""
        TradingSystemName = ""
        TradingSystemVersion = ""
        TradingSystemVendor = ""
        EncodedText = ""
        EncryptedPasswordMethod = ""
        EncryptedPassword = ""
        SessionStatus = ""
        PartyIDSessionID = ""
        DefaultCstmApplVerID = ""
        DefaultApplExtID = ""
        ApplUsageOrders = ""
        ApplUsageQuotes = ""
        OrderRoutingIndicator = ""
        FIXEngineName = ""
        FIXEngineVersion = ""
        FIXEngineVendor = ""
        ApplicationSystemName = ""
        ApplicationSystemVersion = ""
        ApplicationSystemVendor = ""
        ThrottleTimeInterval = ""
        ThrottleNoMsgs = ""
        ThrottleDisconnectLimit = ""
        SessionInstanceID = ""
        TradSesMode = ""
        StrategyPreference = ""
        TimeStampPreference = ""
        ' A new list is created on every reset, so entries from an earlier parse are not carried
        ' over. An empty list means BuildMessageBytes writes no NoMsgTypes group.
        MsgTypes = New GroupList(Of FIXMsgType)

        OEPartitionID = ""
        LogicalAccessID = ""
        QueueingIndicator = ""
        SoftwareProvider = ""

        Text = ""
        TimeStampPrecision = ""
        EnableCompression = ""

        QST30001 = ""
        QST30002 = ""

        CancelOrdersOnDisconnect = ""
        ListenerSession = ""
        ReceiveSettlementReports = ""
        SkipPendingExecReports = ""

    End Sub

    ''' <summary>
    ''' Starts from BaseBuildMessage's text and appends only the tags for the current
    ''' MessageVersion. A version with no Case here sends the base text alone. Within each branch,
    ''' the order of the AddTag calls is the order on the wire, and length and count tags are
    ''' computed from the data instead of being stored. The finished string is encoded as ASCII,
    ''' which turns any non-ASCII character into a question mark.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim oMsg As New StringBuilder
        oMsg.Append(BaseBuildMessage)

        Select Case MessageVersion
            Case FIXUtil.FixMessageVersion.ICE
                ' This branch sends UserName and RawData with no RawDataLength tag in front of
                ' them.
                AddTag(oMsg, FIXTag.UserName, UserName)
                AddTag(oMsg, FIXTag.RawData, RawData)
                AddTag(oMsg, FIXTag.EncryptMethod, EncryptMethod)
                AddTag(oMsg, FIXTag.HeartBeatInterval, HeartBtInt)
                AddTag(oMsg, FIXTag.ResetSeqNumFlag, ResetSeqNumFlag, True)
                AddTag(oMsg, FIXTag.StrategyPreference, StrategyPreference, True)
                AddTag(oMsg, FIXTag.ApplicationSystemName, ApplicationSystemName, True)
                AddTag(oMsg, FIXTag.ApplicationSystemVersion, ApplicationSystemVersion, True)
                AddTag(oMsg, FIXTag.ApplicationSystemVendor, ApplicationSystemVendor, True)
                AddTag(oMsg, FIXTag.TimeStampPreference, TimeStampPreference, True)
                AddTag(oMsg, FIXTag.Text, Text, True)

            Case FIXUtil.FixMessageVersion.CME

                ' FIX requires a length field to sit directly before its data field, so
                ' RawDataLength is written immediately ahead of RawData. Both tags are skipped
                ' when RawData is blank or whitespace. For example, RawData "abc12" gives
                ' RawDataLength 5 followed by RawData abc12. The length is a character count,
                ' which equals the byte count only for ASCII content.
                If Not String.IsNullOrWhiteSpace(RawData) Then
                    AddTag(oMsg, FIXTag.RawDataLength, RawData.Length)
                    AddTag(oMsg, FIXTag.RawData, RawData)
                End If
                AddTag(oMsg, FIXTag.EncryptMethod, EncryptMethod)
                AddTag(oMsg, FIXTag.HeartBeatInterval, HeartBtInt)
                AddTag(oMsg, FIXTag.ResetSeqNumFlag, ResetSeqNumFlag, True)
                AddTag(oMsg, FIXTag.TradingSystemName, TradingSystemName)
                AddTag(oMsg, FIXTag.TradingSystemVersion, TradingSystemVersion)
                AddTag(oMsg, FIXTag.TradingSystemVendor, TradingSystemVendor)
                ' The encoded text and the whole encrypted-password block go out only when
                ' EncodedText is non-blank. When they do, EncryptedPasswordMethod and
                ' EncryptedPassword are written even if blank, and each length tag directly
                ' precedes its data.
                If Not String.IsNullOrWhiteSpace(EncodedText) Then
                    AddTag(oMsg, FIXTag.EncodedTextLen, EncodedText.Length)
                    AddTag(oMsg, FIXTag.EncodedText, EncodedText)
                    AddTag(oMsg, FIXTag.EncryptedPasswordMethod, EncryptedPasswordMethod)
                    AddTag(oMsg, FIXTag.EncryptedPasswordLen, EncryptedPassword.Length)
                    AddTag(oMsg, FIXTag.EncryptedPassword, EncryptedPassword)
                End If

            Case FIXUtil.FixMessageVersion.CME_FIXFAST
                ' This branch carries credentials as plain UserName and Password tags and sends no
                ' RawData.
                AddTag(oMsg, FIXTag.UserName, UserName)
                AddTag(oMsg, FIXTag.Password, Password)
                AddTag(oMsg, FIXTag.EncryptMethod, EncryptMethod)
                AddTag(oMsg, FIXTag.HeartBeatInterval, HeartBtInt)
                AddTag(oMsg, FIXTag.ResetSeqNumFlag, ResetSeqNumFlag, True)

            Case FIXUtil.FixMessageVersion.LME
                AddTag(oMsg, FIXTag.EncryptMethod, EncryptMethod)
                AddTag(oMsg, FIXTag.HeartBeatInterval, HeartBtInt)
                ' Unlike the branch above, this one writes the length with no blank check, so an
                ' empty RawData passes a length of 0. RawData must not be Nothing here.
                AddTag(oMsg, FIXTag.RawDataLength, RawData.Length)
                AddTag(oMsg, FIXTag.RawData, RawData)
                AddTag(oMsg, FIXTag.ResetSeqNumFlag, ResetSeqNumFlag, True)
                AddTag(oMsg, FIXTag.NextExpectedMsgSeqNum, NextExpectedMsgSeqNum, True)
                AddTag(oMsg, FIXTag.UserName, UserName)
                AddTag(oMsg, FIXTag.Password, Password)
                AddTag(oMsg, FIXTag.TestMessageIndicator, TestMessageIndicator, True)

            Case FIXUtil.FixMessageVersion.NADEX
                AddTag(oMsg, FIXTag.EncryptMethod, EncryptMethod)
                AddTag(oMsg, FIXTag.HeartBeatInterval, HeartBtInt)
                AddTag(oMsg, FIXTag.UserName, UserName)
                AddTag(oMsg, FIXTag.Password, Password)
                AddTag(oMsg, FIXTag.ResetSeqNumFlag, ResetSeqNumFlag, True)

            Case FIXUtil.FixMessageVersion.CBOE
                ' TargetSubID is inherited rather than declared in this class. This branch writes
                ' its current value among the logon tags.
                AddTag(oMsg, FIXTag.TargetSubID, TargetSubID)
                AddTag(oMsg, FIXTag.EncryptMethod, EncryptMethod)
                AddTag(oMsg, FIXTag.HeartBeatInterval, HeartBtInt)
                AddTag(oMsg, FIXTag.UDFSupportIndicator, UDFSupportIndicator, True)
                AddTag(oMsg, FIXTag.SuppressOrderStatus, SuppressOrderStatus, True)

            Case FIXUtil.FixMessageVersion.CFEBats
                ' Only the heartbeat interval is appended for this version.
                AddTag(oMsg, FIXTag.HeartBeatInterval, HeartBtInt)

            Case FIXUtil.FixMessageVersion.LiffeUTP
                AddTag(oMsg, FIXTag.HeartBeatInterval, HeartBtInt)
                AddTag(oMsg, FIXTag.EncryptMethod, EncryptMethod)
                ' SenderSubID and DefaultApplVerID are also inherited members, written here
                ' alongside the logon's own fields.
                AddTag(oMsg, FIXTag.SenderSubID, SenderSubID)
                AddTag(oMsg, FIXTag.CancelOnDisconnect, CancelOnDisconnect, True)
                AddTag(oMsg, FIXTag.DefaultApplVerID, DefaultApplVerID, True)

            Case FIXUtil.FixMessageVersion.Fidessa
                AddTag(oMsg, FIXTag.EncryptMethod, EncryptMethod)
                AddTag(oMsg, FIXTag.HeartBeatInterval, HeartBtInt)
                AddTag(oMsg, FIXTag.ResetSeqNumFlag, ResetSeqNumFlag, True)
                AddTag(oMsg, FIXTag.NextExpectedMsgSeqNum, NextExpectedMsgSeqNum, True)

            Case FIXUtil.FixMessageVersion.EuronextOptiq
                AddTag(oMsg, FIXTag.HeartBeatInterval, HeartBtInt)
                AddTag(oMsg, FIXTag.EncryptMethod, EncryptMethod)
                AddTag(oMsg, FIXTag.OEPartitionID, OEPartitionID)
                AddTag(oMsg, FIXTag.LogicalAccessID, LogicalAccessID)
                AddTag(oMsg, FIXTag.NextExpectedMsgSeqNum, NextExpectedMsgSeqNum)
                AddTag(oMsg, FIXTag.QueueingIndicator, QueueingIndicator)
                AddTag(oMsg, FIXTag.DefaultApplVerID, DefaultApplVerID)
                ' SoftwareProvider is written under FIXTag.SoftP and is read back under that same
                ' tag in ParseTag.
                AddTag(oMsg, FIXTag.SoftP, SoftwareProvider)

            Case FIXUtil.FixMessageVersion.T4
                AddTag(oMsg, FIXTag.EncryptMethod, EncryptMethod)
                AddTag(oMsg, FIXTag.HeartBeatInterval, HeartBtInt)
                AddTag(oMsg, FIXTag.ResetSeqNumFlag, ResetSeqNumFlag, True)
                AddTag(oMsg, FIXTag.UserName, UserName)
                AddTag(oMsg, FIXTag.Password, Password)
                AddTag(oMsg, FIXTag.NewPassword, NewPassword, True)
                AddTag(oMsg, FIXTag.SessionStatus, SessionStatus, True)
                AddTag(oMsg, FIXTag.DefaultCstmApplVerID, DefaultCstmApplVerID, True)
                AddTag(oMsg, FIXTag.DefaultApplExtID, DefaultApplExtID, True)

                ' The group is left out entirely when the list is empty. Otherwise NoMsgTypes
                ' carries the entry count, and each entry begins with RefMsgType, because in FIX
                ' the first field of a repeating-group entry marks where the next entry starts.
                ' With two entries the text reads NoMsgTypes=2, RefMsgType and its fields, then
                ' RefMsgType again.
                If MsgTypes.Count > 0 Then
                    AddTag(oMsg, FIXTag.NoMsgTypes, MsgTypes.Count)
                    For Each oMsgType As FIXMsgType In MsgTypes
                        AddTag(oMsg, FIXTag.RefMsgType, oMsgType.RefMsgType)
                        AddTag(oMsg, FIXTag.MsgDirection, oMsgType.MsgDirection, True)
                        AddTag(oMsg, FIXTag.RefApplVerID, oMsgType.RefApplVerID, True)
                        AddTag(oMsg, FIXTag.RefApplExtID, oMsgType.RefApplExtID, True)
                        AddTag(oMsg, FIXTag.RefCstmApplVerID, oMsgType.RefCstmApplVerID, True)
                        AddTag(oMsg, FIXTag.DefaultVerIndicator, oMsgType.DefaultVerIndicator, True)
                    Next
                End If

            Case FIXUtil.FixMessageVersion.QST
                ' This branch mixes named FIXTag values with bare tag numbers. It also writes the
                ' RawData length with no blank check, so an empty RawData passes 0.
                AddTag(oMsg, FIXTag.Text, Text)
                AddTag(oMsg, FIXTag.RawDataLength, RawData.Length)
                AddTag(oMsg, FIXTag.RawData, RawData, True)
                AddTag(oMsg, FIXTag.EncryptMethod, EncryptMethod)
                AddTag(oMsg, 30006, TimeStampPrecision) ' enum TimeStampPrecision 30006
                AddTag(oMsg, 30007, EnableCompression) ' enum EnableCompression 30007
                AddTag(oMsg, FIXTag.HeartBeatInterval, HeartBtInt)
                AddTag(oMsg, FIXTag.ResetSeqNumFlag, ResetSeqNumFlag, True)
                AddTag(oMsg, 30001, QST30001)
                AddTag(oMsg, 30002, False, True)
                AddTag(oMsg, 30004, QST30004, True)

            Case FIXUtil.FixMessageVersion.MIAX
                AddTag(oMsg, FIXTag.EncryptMethod, EncryptMethod)
                AddTag(oMsg, FIXTag.HeartBeatInterval, HeartBtInt)
                AddTag(oMsg, FIXTag.ResetSeqNumFlag, ResetSeqNumFlag, True)

            Case FIXUtil.FixMessageVersion.Kalshi
                ' In this branch RawData is written without a preceding length tag.
                AddTag(oMsg, FIXTag.RawData, RawData)
                AddTag(oMsg, FIXTag.EncryptMethod, EncryptMethod)
                AddTag(oMsg, FIXTag.HeartBeatInterval, HeartBtInt)
                AddTag(oMsg, FIXTag.ResetSeqNumFlag, ResetSeqNumFlag, True)
                AddTag(oMsg, FIXTag.DefaultApplVerID, DefaultApplVerID)
                AddTag(oMsg, FIXTag.CancelOrdersOnDisconnect, CancelOrdersOnDisconnect, True)
                AddTag(oMsg, FIXTag.ListenerSession, ListenerSession, True)
                AddTag(oMsg, 21003, SkipPendingExecReports, True)
        End Select

        Return System.Text.Encoding.ASCII.GetBytes(oMsg.ToString)

    End Function

    ''' <summary>
    ''' The base class sees each tag first, and only tags it rejects reach this Select. Returning
    ''' True means the tag was consumed, while False tells the caller that neither class knows the
    ''' tag. Each known tag overwrites its field, so a tag repeated within one message keeps its
    ''' last value.
    ''' </summary>
    Protected Overrides Function ParseTag(piTag As Integer, psValue As String) As Boolean

        If MyBase.ParseTag(piTag, psValue) Then
            Return True
        End If

        Select Case piTag
            Case FIXTag.Text
                Text = psValue
            Case FIXTag.UserName
                UserName = psValue
            Case FIXTag.RawData
                RawData = psValue
            Case FIXTag.EncryptMethod
                EncryptMethod = psValue
            Case FIXTag.HeartBeatInterval
                HeartBtInt = psValue
            Case FIXTag.ResetSeqNumFlag
                ResetSeqNumFlag = psValue
            Case FIXTag.NextExpectedMsgSeqNum
                NextExpectedMsgSeqNum = psValue
            Case FIXTag.TestMessageIndicator
                TestMessageIndicator = psValue
            Case FIXTag.Password
                Password = psValue
            Case FIXTag.NewPassword
                NewPassword = psValue
            Case FIXTag.UDFSupportIndicator
                UDFSupportIndicator = psValue
            Case FIXTag.SuppressOrderStatus
                SuppressOrderStatus = psValue
            Case FIXTag.CancelOnDisconnect
                CancelOnDisconnect = psValue
            Case FIXTag.TradingSystemName
                TradingSystemName = psValue
            Case FIXTag.TradingSystemVersion
                TradingSystemVersion = psValue
            Case FIXTag.TradingSystemVendor
                TradingSystemVendor = psValue
            Case FIXTag.EncodedText
                EncodedText = psValue
            Case FIXTag.EncryptedPasswordMethod
                EncryptedPasswordMethod = psValue
            Case FIXTag.EncryptedPassword
                EncryptedPassword = psValue
            Case FIXTag.SessionStatus
                SessionStatus = psValue
            ' Repeating-group fields are routed to whichever FIXMsgType entry MsgTypes.GetActive
            ' returns for the tag, so each entry's values stay in that entry and not in the
            ' logon's scalar fields.
            Case FIXTag.RefMsgType
                MsgTypes.GetActive(piTag).RefMsgType = psValue
            Case FIXTag.MsgDirection
                MsgTypes.GetActive(piTag).MsgDirection = psValue
            Case FIXTag.RefApplVerID
                MsgTypes.GetActive(piTag).RefApplVerID = psValue
            Case FIXTag.RefApplExtID
                MsgTypes.GetActive(piTag).RefApplExtID = psValue
            Case FIXTag.RefCstmApplVerID
                MsgTypes.GetActive(piTag).RefCstmApplVerID = psValue
            Case FIXTag.DefaultVerIndicator
                MsgTypes.GetActive(piTag).DefaultVerIndicator = psValue
            Case FIXTag.PartyIDSessionID
                PartyIDSessionID = psValue
            Case FIXTag.DefaultCstmApplVerID
                DefaultCstmApplVerID = psValue
            Case FIXTag.DefaultApplExtID
                DefaultApplExtID = psValue
            Case FIXTag.ApplUsageOrders
                ApplUsageOrders = psValue
            Case FIXTag.ApplUsageQuotes
                ApplUsageQuotes = psValue
            Case FIXTag.OrderRoutingIndicator
                OrderRoutingIndicator = psValue
            Case FIXTag.FIXEngineName
                FIXEngineName = psValue
            Case FIXTag.FIXEngineVersion
                FIXEngineVersion = psValue
            Case FIXTag.FIXEngineVendor
                FIXEngineVendor = psValue
            Case FIXTag.ThrottleTimeInterval
                ThrottleTimeInterval = psValue
            Case FIXTag.ThrottleNoMsgs
                ThrottleNoMsgs = psValue
            Case FIXTag.ThrottleDisconnectLimit
                ThrottleDisconnectLimit = psValue
            Case FIXTag.SessionInstanceID
                SessionInstanceID = psValue
            Case FIXTag.TradSesMode
                TradSesMode = psValue
            Case FIXTag.StrategyPreference
                StrategyPreference = psValue
            Case FIXTag.TimeStampPreference
                TimeStampPreference = psValue
            Case FIXTag.ApplicationSystemName
                ApplicationSystemName = psValue
            Case FIXTag.ApplicationSystemVersion
                ApplicationSystemVersion = psValue
            Case FIXTag.ApplicationSystemVendor
                ApplicationSystemVendor = psValue
            Case FIXTag.OEPartitionID
                OEPartitionID = psValue
            Case FIXTag.LogicalAccessID
                LogicalAccessID = psValue
            Case FIXTag.QueueingIndicator
                QueueingIndicator = psValue
            Case FIXTag.SoftP
                SoftwareProvider = psValue
            Case FIXTag.TimeStampPrecision
                TimeStampPrecision = psValue
            Case FIXTag.EnableCompression
                EnableCompression = psValue
            Case FIXTag.QST30001
                QST30001 = psValue
            Case FIXTag.QST30002
                QST30002 = psValue
            Case FIXTag.QST30004
                QST30004 = psValue
            Case FIXTag.CancelOrdersOnDisconnect
                CancelOrdersOnDisconnect = psValue
            Case FIXTag.ListenerSession
                ListenerSession = psValue
            Case 20127
                ReceiveSettlementReports = psValue

            ' Length and count tags are accepted but discarded: they fall through to Return True
            ' without storing anything, because BuildMessageBytes recomputes them from the data
            ' strings and from MsgTypes.Count. Without this Case they would reach Case Else and be
            ' reported as unknown.
            Case FIXTag.RawDataLength, FIXTag.EncodedTextLen, FIXTag.NoMsgTypes, FIXTag.EncryptedPasswordLen

            Case Else
                Return False
        End Select

        Return True

    End Function

    ''' <summary>
    ''' Produces one element named after MessageType, holding the base attributes and then one
    ''' attribute per logon field. RawData, Password, NewPassword, EncodedText and EncryptedPassword
    ''' are written as "***" when non-blank and omitted when blank, so the XML shows only whether a
    ''' secret was present. UserName and the other fields are written as they are.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String

        Dim oXML As New Xml.XmlDocument
        Dim xml As Xml.XmlNode = oXML.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString, "")
        oXML.AppendChild(xml)
        SaveBaseAttributes(xml)

        If Not String.IsNullOrWhiteSpace(RawData) Then XMLUtil.SaveAttribute(xml, "RawData", "***")
        XMLUtil.SaveAttribute(xml, "EncryptMethod", EncryptMethod)
        XMLUtil.SaveAttribute(xml, "HeartBtInt", HeartBtInt)
        XMLUtil.SaveAttribute(xml, "ResetSeqNumFlag", ResetSeqNumFlag)
        XMLUtil.SaveAttribute(xml, "NextExpectedMsgSeqNum", NextExpectedMsgSeqNum)
        XMLUtil.SaveAttribute(xml, "TestMessageIndicator", TestMessageIndicator)
        XMLUtil.SaveAttribute(xml, "UserName", UserName)
        If Not String.IsNullOrWhiteSpace(Password) Then XMLUtil.SaveAttribute(xml, "Password", "***")
        If Not String.IsNullOrWhiteSpace(NewPassword) Then XMLUtil.SaveAttribute(xml, "NewPassword", "***")
        XMLUtil.SaveAttribute(xml, "UDFSupportIndicator", UDFSupportIndicator)
        XMLUtil.SaveAttribute(xml, "SuppressOrderStatus", SuppressOrderStatus)
        XMLUtil.SaveAttribute(xml, "CancelOnDisconnect", CancelOnDisconnect)
        XMLUtil.SaveAttribute(xml, "TradingSystemName", TradingSystemName)
        XMLUtil.SaveAttribute(xml, "TradingSystemVersion", TradingSystemVersion)
        XMLUtil.SaveAttribute(xml, "TradingSystemVendor", TradingSystemVendor)
        If Not String.IsNullOrWhiteSpace(EncodedText) Then XMLUtil.SaveAttribute(xml, "EncodedText", "***")
        XMLUtil.SaveAttribute(xml, "EncryptedPasswordMethod", EncryptedPasswordMethod)
        If Not String.IsNullOrWhiteSpace(EncryptedPassword) Then XMLUtil.SaveAttribute(xml, "EncryptedPassword", "***")
        XMLUtil.SaveAttribute(xml, "SessionStatus", SessionStatus)
        XMLUtil.SaveAttribute(xml, "PartyIDSessionID", PartyIDSessionID)
        XMLUtil.SaveAttribute(xml, "DefaultCstmApplVerID", DefaultCstmApplVerID)
        XMLUtil.SaveAttribute(xml, "DefaultApplExtID", DefaultApplExtID)
        XMLUtil.SaveAttribute(xml, "ApplUsageOrders", ApplUsageOrders)
        XMLUtil.SaveAttribute(xml, "ApplUsageQuotes", ApplUsageQuotes)
        XMLUtil.SaveAttribute(xml, "OrderRoutingIndicator", OrderRoutingIndicator)
        XMLUtil.SaveAttribute(xml, "FIXEngineName", FIXEngineName)
        XMLUtil.SaveAttribute(xml, "FIXEngineVersion", FIXEngineVersion)
        XMLUtil.SaveAttribute(xml, "FIXEngineVendor", FIXEngineVendor)
        XMLUtil.SaveAttribute(xml, "ApplicationSystemName", ApplicationSystemName)
        XMLUtil.SaveAttribute(xml, "ApplicationSystemVersion", ApplicationSystemVersion)
        XMLUtil.SaveAttribute(xml, "ApplicationSystemVendor", ApplicationSystemVendor)
        XMLUtil.SaveAttribute(xml, "ThrottleTimeInterval", ThrottleTimeInterval)
        XMLUtil.SaveAttribute(xml, "ThrottleNoMsgs", ThrottleNoMsgs)
        XMLUtil.SaveAttribute(xml, "ThrottleDisconnectLimit", ThrottleDisconnectLimit)
        XMLUtil.SaveAttribute(xml, "SessionInstanceID", SessionInstanceID)
        XMLUtil.SaveAttribute(xml, "TradSesMode", TradSesMode)
        XMLUtil.SaveAttribute(xml, "StrategyPreference", StrategyPreference)
        XMLUtil.SaveAttribute(xml, "TimeStampPreference", TimeStampPreference)
        XMLUtil.SaveAttribute(xml, "OEPartitionID", OEPartitionID)
        XMLUtil.SaveAttribute(xml, "LogicalAccessID", LogicalAccessID)
        XMLUtil.SaveAttribute(xml, "QueueingIndicator", QueueingIndicator)
        XMLUtil.SaveAttribute(xml, "SoftwareProvider", SoftwareProvider)
        XMLUtil.SaveAttribute(xml, "Text", Text)
        XMLUtil.SaveAttribute(xml, "TimeStampPrecision", TimeStampPrecision)
        XMLUtil.SaveAttribute(xml, "EnableCompression", EnableCompression)
        XMLUtil.SaveAttribute(xml, "QST30001", QST30001)
        XMLUtil.SaveAttribute(xml, "QST30002", QST30002)
        XMLUtil.SaveAttribute(xml, "CancelOrdersOnDisconnect", CancelOrdersOnDisconnect)
        XMLUtil.SaveAttribute(xml, "ListenerSession", ListenerSession)
        XMLUtil.SaveAttribute(xml, "ReceiveSettlementReports", ReceiveSettlementReports)
        XMLUtil.SaveAttribute(xml, "SkipPendingExecReports", SkipPendingExecReports)

        ' Group entries are added after all the scalar attributes, in list order, each through its
        ' own AddMessageXML.
        For Each MsgType As FIXMsgType In MsgTypes
            MsgType.AddMessageXML(xml)
        Next

        Return xml.OuterXml

    End Function

    ''' <summary>
    ''' Works on a fresh message built from pbData, never on this instance, so this object's fields
    ''' are left unchanged. CType throws InvalidCastException if the factory returns a type other
    ''' than MsgFIXLogin. Non-blank secrets become "***", and blank ones are left as they are. The
    ''' masking happens before both Unprepared and Bytes are called. If the bytes are rebuilt from
    ''' the fields, any computed length follows the mask: a 20-character RawData becomes "***" with
    ''' RawDataLength 3 in the branches that write that tag.
    ''' </summary>
    Public Overrides Function GetScrubbedBytes(pbData() As Byte) As Byte()
        Dim oMsg As MsgFIXLogin = CType(Message.GetMessageFromMessageType(MessageType, MessageVersion, pbData), MsgFIXLogin)

        If Not String.IsNullOrWhiteSpace(oMsg.Password) Then oMsg.Password = "***"
        If Not String.IsNullOrWhiteSpace(oMsg.NewPassword) Then oMsg.NewPassword = "***"
        If Not String.IsNullOrWhiteSpace(oMsg.RawData) Then oMsg.RawData = "***"
        If Not String.IsNullOrWhiteSpace(oMsg.EncodedText) Then oMsg.EncodedText = "***"
        If Not String.IsNullOrWhiteSpace(oMsg.EncryptedPassword) Then oMsg.EncryptedPassword = "***"
        oMsg.Unprepared()

        Return oMsg.Bytes
    End Function

End Class

''' <summary>
''' FIX Logout Message
''' </summary>
Public Class MsgFIXLogout
    Inherits MsgFIXBase

    ''' <summary>
    ''' Most version branches write this field. One branch writes it twice, once under Text and once
    ''' under a bare tag number.
    ''' </summary>
    Public Text As String
    Public NextExpectedMsgSeqNum As String
    Public EncryptMethod As String
    ''' <summary>
    ''' Stored exactly as received. It is not used to check or trim VarText, and no branch writes it
    ''' back out.
    ''' </summary>
    Public VarTextLen As String
    Public VarText As String
    Public SessionStatus As String
    Public QST31409 As String


    ''' <summary>
    ''' Marks the instance as FIXLogout in the Misc category. This constructor takes no data, for
    ''' composing an outgoing logout.
    ''' </summary>
    Sub New()
        MyBase.New(MessageType.FIXLogout, MessageCategory.Misc)
    End Sub

    ''' <summary>
    ''' Takes the message version and raw bytes and passes both to the base class along with the
    ''' logout type and category.
    ''' </summary>
    Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.FIXLogout, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Resets the base data, then sets the logout fields to empty strings so the builders receive
    ''' strings rather than Nothing.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        Text = ""
        NextExpectedMsgSeqNum = ""
        EncryptMethod = ""
        VarTextLen = ""
        VarText = ""
        SessionStatus = ""
    End Sub

    ''' <summary>
    ''' Follows the same pattern as the logon builder: base text, then the tags for MessageVersion,
    ''' then ASCII bytes. A version with no Case here sends only the base text.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim s As New StringBuilder
        s.Append(BaseBuildMessage)

        Select Case MessageVersion
            Case FIXUtil.FixMessageVersion.ICE
                AddTag(s, FIXTag.Text, Text, True)

            Case FIXUtil.FixMessageVersion.CME
                AddTag(s, FIXTag.Text, Text, True)
                AddTag(s, FIXTag.NextExpectedMsgSeqNum, NextExpectedMsgSeqNum)

            Case FIXUtil.FixMessageVersion.CME_FIXFAST
                ' This branch sends the inherited ApplID instead of Text.
                AddTag(s, FIXTag.ApplID, ApplID, True)

            Case FIXUtil.FixMessageVersion.LME
                AddTag(s, FIXTag.Text, Text, True)

            Case FIXUtil.FixMessageVersion.NADEX
                AddTag(s, FIXTag.Text, Text, True)

            Case FIXUtil.FixMessageVersion.CBOE
                AddTag(s, FIXTag.Text, Text, True)

            Case FIXUtil.FixMessageVersion.CFEBats
                AddTag(s, FIXTag.Text, Text, True)

            Case FIXUtil.FixMessageVersion.LiffeUTP
                AddTag(s, FIXTag.Text, Text, True)
                AddTag(s, FIXTag.EncryptMethod, EncryptMethod)

            Case FIXUtil.FixMessageVersion.Fidessa
                AddTag(s, FIXTag.Text, Text, True)

            Case FIXUtil.FixMessageVersion.EuronextOptiq
                ' This branch sends SessionStatus and no Text at all.
                AddTag(s, FIXTag.SessionStatus, SessionStatus, True)

            Case FIXUtil.FixMessageVersion.T4
                AddTag(s, FIXTag.Text, Text, True)

            Case FIXUtil.FixMessageVersion.QST
                AddTag(s, FIXTag.Text, Text, True)
                AddTag(s, 31409, Text)

            Case FIXUtil.FixMessageVersion.MIAX
                AddTag(s, FIXTag.Text, Text, True)

        End Select

        Return System.Text.Encoding.ASCII.GetBytes(s.ToString)
    End Function

    ''' <summary>
    ''' Uses the same contract as the logon parser: the base class goes first, the method returns
    ''' True when it stores the tag here, and False for a tag neither class knows.
    ''' </summary>
    Protected Overrides Function ParseTag(piTag As Integer, psValue As String) As Boolean

        If MyBase.ParseTag(piTag, psValue) Then
            Return True
        End If

        Select Case piTag
            Case FIXTag.Text
                Text = psValue
            Case FIXTag.NextExpectedMsgSeqNum
                NextExpectedMsgSeqNum = psValue
            Case FIXTag.EncryptMethod
                EncryptMethod = psValue
            Case FIXTag.SessionStatus
                SessionStatus = psValue
            Case FIXTag.VarTextLen
                VarTextLen = psValue
            Case FIXTag.VarText
                VarText = psValue
            Case 31409
                QST31409 = psValue
            Case Else
                Return False
        End Select

        Return True

    End Function

    ''' <summary>
    ''' A logout has no secret fields, so after the base attributes every field is written into the
    ''' XML exactly as it is held.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String

        Dim oXML As New Xml.XmlDocument
        Dim xml As Xml.XmlNode = oXML.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString, "")
        oXML.AppendChild(xml)
        SaveBaseAttributes(xml)

        XMLUtil.SaveAttribute(xml, "Text", Text)
        XMLUtil.SaveAttribute(xml, "NextExpectedMsgSeqNum", NextExpectedMsgSeqNum)
        XMLUtil.SaveAttribute(xml, "EncryptMethod", EncryptMethod)
        XMLUtil.SaveAttribute(xml, "VarTextLen", VarTextLen)
        XMLUtil.SaveAttribute(xml, "VarText", VarText)
        XMLUtil.SaveAttribute(xml, "SessionStatus", SessionStatus)
        XMLUtil.SaveAttribute(xml, "QST31409", QST31409)

        Return xml.OuterXml

    End Function

End Class
