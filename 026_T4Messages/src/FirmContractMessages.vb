' Carries account settings for a firm–contract pairing and for a firm as messages. Each class
' writes them either as a versioned binary payload or as a single XML element. BuildMessageBytes
' writes every field in one fixed order, and ParseMessageBytes reads them back in that same order.
' Fields added in later versions are read only when the incoming MessageVersion is high enough;
' otherwise they get fallback values. Both constructors pass the message type and category to the
' base Message. Only the two-argument one takes a version and raw bytes. MsgFirmContract also has
' Apply, which copies an update onto an existing instance.
Option Explicit On
Option Strict On
Imports System.Xml
Imports System.IO

''' <summary>
''' Per-firm, per-exchange, per-contract settings: enable state, margins, fees, expiry blocking,
''' auto-liquidation and active-month details.
''' </summary>
Public Class MsgFirmContract
    Inherits Message

    ''' <summary>
    ''' Stamped on outgoing messages by the parameterless constructor. ParseMessageBytes gates each
    ''' later field on MessageVersion &gt; 1 through &gt; 7. A new field must be appended at the end
    ''' of both BuildMessageBytes and ParseMessageBytes, behind a "&gt; 8" branch, when this is
    ''' raised.
    ''' </summary>
    Private Const mciMessageVersion As Int16 = 8
    '-----------------------------------------------------------------------
    ' New version 8 members please set default to preserve this message's previous behaviour by default
    ' Old verions will have this state set by the default authority
    Public FirmID As String
    Public ExchangeID As String
    Public ContractID As String
    ''' <summary>
    ''' Starts as Unspecified, and Apply never copies an Unspecified value onto an existing
    ''' instance.
    ''' </summary>
    Public Enabled As ThreeState
    Public Margin As Double ' for backward compatibility.
    Public StrategyMargin As Double
    Public CustomerFee As Double
    Public MemberFee As Double
    ''' <summary>
    ''' Travels through Message.WriteInt/ReadInt with IntSize.Short rather than as a full Int32, so
    ''' both sides must keep the same size.
    ''' </summary>
    Public BlockExpiring As Integer
    Public BlockExpiringCanOverride As Boolean
    Public FixedMargin As Boolean
    ''' <summary>
    ''' Both detail objects travel as strings produced by ToInvariant and rebuilt by FromInvariant,
    ''' in binary and XML alike.
    ''' </summary>
    Public AutoLiquidate As AutoLiquidateDetails
    Public ActiveMonth As ActiveMonthDetails

    ''' <summary>
    ''' The four values below exist only in version 8 payloads; older payloads leave them at 0.
    ''' </summary>
    Public DayMargin As Double
    Public DayStrategyMargin As Double
    Public PreTradeMargin As Double
    Public PreTradeStrategyMargin As Double

    '-----------------------------------------------------------------------
    Public Sub New()
        ' Builds an outgoing message stamped with the current version.
        MyBase.New(MessageType.FirmContract, MessageCategory.Account, mciMessageVersion)
    End Sub

    ''' <summary>
    ''' Builds a received message: piMessageVersion is the sender's version and decides which fields
    ''' ParseMessageBytes reads from pbData.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.FirmContract, MessageCategory.Account, piMessageVersion, _
                   mciMessageVersion, pbData, True, False)
    End Sub

    '-----------------------------------------------------------------------
    Protected Overrides Sub InitMessageData()
        FirmID = ""
        ExchangeID = ""
        ContractID = ""
        ' The Double, Integer and Boolean fields are not set here and keep their type defaults (0
        ' or False).
        Enabled = ThreeState.Unspecified
        AutoLiquidate = New AutoLiquidateDetails
        ActiveMonth = New ActiveMonthDetails
    End Sub

    '-----------------------------------------------------------------------
    Protected Overrides Function BuildMessageBytes() As Byte()
        ' The write order here is the wire format; it must match ParseMessageBytes field for
        ' field, or every later field is read from the wrong offset.
        Dim oMem As MemoryStream = New MemoryStream
        Dim oWriter As New BinaryWriter(oMem, System.Text.Encoding.UTF8)

        ' IfNull turns Nothing into "", since BinaryWriter.Write(String) rejects a null string;
        ' each string goes out length-prefixed in UTF-8.
        oWriter.Write(Message.IfNull(FirmID, ""))
        oWriter.Write(Message.IfNull(ExchangeID, ""))
        oWriter.Write(Message.IfNull(ContractID, ""))
        ' The enum goes out as a 4-byte Int32 so ParseMessageBytes can read it with ReadInt32 and
        ' cast back.
        oWriter.Write(CType(Enabled, Int32))
        oWriter.Write(Margin)
        oWriter.Write(StrategyMargin)
        oWriter.Write(CustomerFee)
        oWriter.Write(MemberFee)
        Message.WriteInt(oWriter, BlockExpiring, IntSize.Short)
        Message.WriteBoolean(oWriter, BlockExpiringCanOverride)
        Message.WriteBoolean(oWriter, FixedMargin)
        oWriter.Write(AutoLiquidateDetails.ToInvariant(AutoLiquidate))
        oWriter.Write(ActiveMonthDetails.ToInvariant(ActiveMonth))
        oWriter.Write(DayMargin)
        oWriter.Write(DayStrategyMargin)
        oWriter.Write(PreTradeMargin)
        oWriter.Write(PreTradeStrategyMargin)
        ' ToArray returns only the bytes written, not the stream's spare capacity.
        Return oMem.ToArray()
    End Function

    '-----------------------------------------------------------------------
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' Reads the fields in BuildMessageBytes order. Each version gate either reads the next
        ' field or assigns the value an older sender implied. For example, a version 3 payload
        ' reads the fees and BlockExpiring, then sets BlockExpiringCanOverride True, FixedMargin
        ' False, fresh detail objects and zero day/pre-trade margins.
        Dim oMem As MemoryStream = New MemoryStream(pbData)
        Dim oReader As New BinaryReader(oMem, System.Text.Encoding.UTF8)

        ' Upper-casing the ID on arrival makes IDs from any sender compare in one case.
        FirmID = UCase(oReader.ReadString)
        ExchangeID = oReader.ReadString
        ContractID = oReader.ReadString
        Enabled = CType(oReader.ReadInt32, ThreeState)
        Margin = oReader.ReadDouble
        StrategyMargin = oReader.ReadDouble
        If (MessageVersion > 1) Then
            CustomerFee = oReader.ReadDouble
            MemberFee = oReader.ReadDouble
        Else
            CustomerFee = 0
            MemberFee = 0
        End If
        If (MessageVersion > 2) Then
            BlockExpiring = Message.ReadInt(oReader, IntSize.Short)
        Else
            BlockExpiring = 0
        End If
        If (MessageVersion > 3) Then
            BlockExpiringCanOverride = Message.ReadBoolean(oReader)
        Else
            ' Senders older than version 4 had no such flag, so overriding is allowed by default.
            BlockExpiringCanOverride = True
        End If
        If (MessageVersion > 4) Then
            FixedMargin = Message.ReadBoolean(oReader)
        Else
            FixedMargin = False
        End If
        ' Version 6 added AutoLiquidate as an invariant string; older payloads get a fresh default
        ' object.
        If (MessageVersion > 5) Then
            AutoLiquidate = AutoLiquidateDetails.FromInvariant(oReader.ReadString)
        Else
            AutoLiquidate = New AutoLiquidateDetails
        End If
        If (MessageVersion > 6) Then
            ActiveMonth = ActiveMonthDetails.FromInvariant(oReader.ReadString)
        Else
            ActiveMonth = New ActiveMonthDetails
        End If
        ' Version 8 appended the four day and pre-trade margins together, so they are read or
        ' zeroed as a group.
        If (MessageVersion > 7) Then
            DayMargin = oReader.ReadDouble
            DayStrategyMargin = oReader.ReadDouble
            PreTradeMargin = oReader.ReadDouble
            PreTradeStrategyMargin = oReader.ReadDouble
        Else
            DayMargin = 0
            DayStrategyMargin = 0
            PreTradeMargin = 0
            PreTradeStrategyMargin = 0
        End If
    End Sub

    '-----------------------------------------------------------------------
    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As New XmlDocument
        ' The root element is named after the MessageType value, and every field becomes an
        ' attribute on it.
        Dim oNode As XmlNode = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oNode)

        XMLUtil.SaveAttribute(oNode, "FirmID", FirmID)
        XMLUtil.SaveAttribute(oNode, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(oNode, "ContractID", ContractID)
        XMLUtil.SaveAttribute(oNode, "Enabled", Enabled.ToString)
        XMLUtil.SaveAttribute(oNode, "Margin", Margin)
        XMLUtil.SaveAttribute(oNode, "StrategyMargin", StrategyMargin)
        ' These two fees are passed as Double.ToString text, while the other numbers are passed as
        ' Double to SaveAttribute.
        XMLUtil.SaveAttribute(oNode, "CustomerFee", CustomerFee.ToString)
        XMLUtil.SaveAttribute(oNode, "MemberFee", MemberFee.ToString)
        XMLUtil.SaveAttribute(oNode, "BlockExpiring", BlockExpiring)
        XMLUtil.SaveAttribute(oNode, "BlockExpiringCanOverride", BlockExpiringCanOverride)
        XMLUtil.SaveAttribute(oNode, "FixedMargin", FixedMargin)
        XMLUtil.SaveAttribute(oNode, "AutoLiquidate", AutoLiquidateDetails.ToInvariant(AutoLiquidate))
        XMLUtil.SaveAttribute(oNode, "ActiveMonth", ActiveMonthDetails.ToInvariant(ActiveMonth))
        XMLUtil.SaveAttribute(oNode, "DayMargin", DayMargin)
        XMLUtil.SaveAttribute(oNode, "DayStrategyMargin", DayStrategyMargin)
        XMLUtil.SaveAttribute(oNode, "PreTradeMargin", PreTradeMargin)
        XMLUtil.SaveAttribute(oNode, "PreTradeStrategyMargin", PreTradeStrategyMargin)
        ' Returns just the element's markup, with no XML declaration.
        Return oNode.OuterXml
    End Function

    ''' <summary>
    ''' Overwrites this instance with an update, field by field. Strings and numbers are always
    ''' taken from poUpdate, even when empty or zero. Enabled is the only conditional field: if the
    ''' current value is Enabled and the update carries Unspecified, Enabled stays.
    ''' </summary>
    Public Sub Apply(poUpdate As MsgFirmContract)

        ' Don't apply down the <Default> value.
        If (poUpdate.Enabled <> ThreeState.Unspecified) Then
            Me.Enabled = poUpdate.Enabled
        End If

        FirmID = poUpdate.FirmID
        ExchangeID = poUpdate.ExchangeID
        ContractID = poUpdate.ContractID
        Margin = poUpdate.Margin
        StrategyMargin = poUpdate.StrategyMargin
        CustomerFee = poUpdate.CustomerFee
        MemberFee = poUpdate.MemberFee
        BlockExpiring = poUpdate.BlockExpiring
        BlockExpiringCanOverride = poUpdate.BlockExpiringCanOverride
        FixedMargin = poUpdate.FixedMargin
        AutoLiquidate = poUpdate.AutoLiquidate
        ActiveMonth = poUpdate.ActiveMonth
        DayMargin = poUpdate.DayMargin
        DayStrategyMargin = poUpdate.DayStrategyMargin
        PreTradeMargin = poUpdate.PreTradeMargin
        PreTradeStrategyMargin = poUpdate.PreTradeStrategyMargin
    End Sub

End Class

''' <summary>
''' Firm-wide account settings: identity, parent firm, branding, password policy, risk limits,
''' alerts and JSON-encoded trigger and auto-liquidation settings.
''' </summary>
Public Class MsgFirmDetails
    Inherits Message

    ''' <summary>
    ''' The version written on outgoing messages; ParseMessageBytes gates fields up to "&gt; 16", so
    ''' a new field needs a "&gt; 17" branch.
    ''' </summary>
    Private Const mciMessageVersion As Int16 = 17
    '-----------------------------------------------------------------------
    ' New version 11 members please set default to preserve this message's previous behaviour by default
    ' Old verions will have this state set by the default authority
    Public FirmID As String
    Public Firm As String
    Public Description As String
    Public Enabled As Boolean
    Public ParentFirmID As String
    ''' <summary>
    ''' Bracketed because Alias is a Visual Basic keyword.
    ''' </summary>
    Public [Alias] As String
    Public BrandName As String
    Public Statements As Boolean
    Public Salesman As String
    Public AdministratorUserID As String
    Public PwdComplexity As Boolean
    ''' <summary>
    ''' Defaults to 100000 both in InitMessageData and for payloads before version 4.
    ''' </summary>
    Public PwdExpireDays As Int32
    Public PwdHistoryDays As Int32
    Public HasLiveSim As Boolean
    Public MaxClipSize As Int32
    Public MaxPosition As Int32
    Public UsePremium As Boolean
    Public PwdLockout As Int32
    Public EditMargin As Boolean
    Public PreTradeDisabled As Boolean
    Public Balance As Double
    Public AlertEmail As String
    Public AlertRepeatDelay As Int32
    Public NewBackofficeImport As Boolean
    Public ExpireExchangeAccess As Boolean
    Public AlgoIdentifiers As AlgoIdentifierDetails
    Public TriggerActionJSON As String
    Private UnusedPlaceholder As Boolean
    Public AutoLiqJSON As String
    Public ChildFirmContracts As Boolean

    Public Sub New()
        MyBase.New(MessageType.FirmDetails, MessageCategory.Account, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.FirmDetails, MessageCategory.Account, piMessageVersion, _
                   mciMessageVersion, pbData, True, False)
    End Sub

    '-----------------------------------------------------------------------
    ' Variables must be initialized to some reasonable default before parsing raw data is attempted
    Protected Overrides Sub InitMessageData()
        Me.FirmID = ""
        Me.Firm = ""
        Me.Description = ""
        Me.ParentFirmID = ""
        Me.Alias = ""
        Me.BrandName = ""
        Me.Statements = False
        Me.Salesman = ""
        Me.AdministratorUserID = ""

        Me.PwdComplexity = False
        Me.PwdExpireDays = 100000
        Me.PwdHistoryDays = 0
        Me.PwdLockout = 5

        Me.AlertEmail = ""
        Me.AlertRepeatDelay = 5
        Me.NewBackofficeImport = False
        Me.ExpireExchangeAccess = False
        Me.AlgoIdentifiers = New AlgoIdentifierDetails
        Me.TriggerActionJSON = ""
        Me.AutoLiqJSON = ""
        Me.ChildFirmContracts = False
    End Sub

    '-----------------------------------------------------------------------
    Protected Overrides Function BuildMessageBytes() As Byte()
        ' This write order is the wire layout read by ParseMessageBytes; reordering or inserting a
        ' field in the middle breaks every later read.
        Dim oMem As MemoryStream = New MemoryStream
        Dim oWriter As New BinaryWriter(oMem, System.Text.Encoding.UTF8)

        oWriter.Write(Message.IfNull(Me.FirmID, ""))
        oWriter.Write(Message.IfNull(Me.Firm, ""))
        oWriter.Write(Message.IfNull(Me.Description, ""))
        ' Written with BinaryWriter.Write(Boolean) and read back with ReadBoolean; later flags use
        ' Message.WriteBoolean/ReadBoolean, and each pair must stay matched.
        oWriter.Write(Me.Enabled)
        oWriter.Write(Message.IfNull(Me.ParentFirmID, ""))
        oWriter.Write(Message.IfNull(Me.Alias, ""))
        oWriter.Write(Message.IfNull(Me.BrandName, ""))
        oWriter.Write(Me.Statements)
        oWriter.Write(Message.IfNull(Me.Salesman, ""))
        oWriter.Write(Message.IfNull(Me.AdministratorUserID, ""))
        oWriter.Write(Me.PwdComplexity)
        oWriter.Write(Me.PwdExpireDays)
        oWriter.Write(Me.PwdHistoryDays)
        Message.WriteBoolean(oWriter, Me.HasLiveSim)
        oWriter.Write(Me.MaxClipSize)
        oWriter.Write(Me.MaxPosition)
        oWriter.Write(Me.PwdLockout)
        Message.WriteBoolean(oWriter, Me.EditMargin)
        Message.WriteBoolean(oWriter, Me.PreTradeDisabled)
        oWriter.Write(Me.Balance)
        ' AlertEmail uses Message.WriteShortString, paired with Message.ReadShortString in
        ' ParseMessageBytes, not the plain length-prefixed string used elsewhere.
        Message.WriteShortString(oWriter, Me.AlertEmail)
        oWriter.Write(Me.AlertRepeatDelay)
        Message.WriteBoolean(oWriter, Me.NewBackofficeImport)
        ' UsePremium is written in its version 11 position after NewBackofficeImport; its place in
        ' the field declarations does not matter, only this order.
        Message.WriteBoolean(oWriter, Me.UsePremium)
        Message.WriteBoolean(oWriter, Me.ExpireExchangeAccess)
        oWriter.Write(AlgoIdentifierDetails.ToInvariant(Me.AlgoIdentifiers))
        Message.WriteBoolean(oWriter, Me.UnusedPlaceholder)
        oWriter.Write(Message.IfNull(Me.TriggerActionJSON, ""))
        oWriter.Write(Message.IfNull(Me.AutoLiqJSON, ""))
        Message.WriteBoolean(oWriter, Me.ChildFirmContracts)
        Return oMem.ToArray
    End Function

    '-----------------------------------------------------------------------
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMem As MemoryStream = New MemoryStream(pbData)
        Dim oReader As New BinaryReader(oMem, System.Text.Encoding.UTF8)

        ' FirmID and ParentFirmID are upper-cased on arrival so firm IDs compare in one case
        ' regardless of sender.
        Me.FirmID = UCase(oReader.ReadString)
        Me.Firm = oReader.ReadString
        Me.Description = oReader.ReadString
        Me.Enabled = oReader.ReadBoolean
        Me.ParentFirmID = UCase(oReader.ReadString)
        ' Each gate reads fields from the version that added them. A version 9 payload reads
        ' through AlertEmail and AlertRepeatDelay, then falls back to False flags, a new
        ' AlgoIdentifierDetails and empty JSON strings.
        If (Me.MessageVersion > 1) Then
            Me.Alias = oReader.ReadString
            Me.BrandName = oReader.ReadString
            Me.Statements = oReader.ReadBoolean
            Me.Salesman = oReader.ReadString
        Else
            Me.Alias = ""
            Me.BrandName = ""
            Me.Statements = False
            Me.Salesman = ""
        End If
        If (Me.MessageVersion > 2) Then
            Me.AdministratorUserID = oReader.ReadString
        Else
            Me.AdministratorUserID = ""
        End If
        If (Me.MessageVersion > 3) Then
            Me.PwdComplexity = oReader.ReadBoolean
            Me.PwdExpireDays = oReader.ReadInt32
            Me.PwdHistoryDays = oReader.ReadInt32
        Else
            Me.PwdComplexity = False
            Me.PwdExpireDays = 100000
            Me.PwdHistoryDays = 0
        End If
        If (Me.MessageVersion > 4) Then
            Me.HasLiveSim = Message.ReadBoolean(oReader)
        Else
            Me.HasLiveSim = False
        End If
        If (Me.MessageVersion > 5) Then
            Me.MaxClipSize = oReader.ReadInt32
            Me.MaxPosition = oReader.ReadInt32
        Else
            Me.MaxClipSize = 0
            Me.MaxPosition = 0
        End If
        If (Me.MessageVersion > 6) Then
            Me.PwdLockout = oReader.ReadInt32
        Else
            Me.PwdLockout = 5
        End If
        If (Me.MessageVersion > 7) Then
            Me.EditMargin = Message.ReadBoolean(oReader)
            Me.PreTradeDisabled = Message.ReadBoolean(oReader)
            Me.Balance = oReader.ReadDouble
        Else
            ' Senders before version 8 had no such flags, so both default to True and Balance to
            ' 0.
            Me.EditMargin = True
            Me.PreTradeDisabled = True
            Me.Balance = 0.0
        End If
        If (Me.MessageVersion > 8) Then
            Me.AlertEmail = Message.ReadShortString(oReader)
            Me.AlertRepeatDelay = oReader.ReadInt32
        Else
            Me.AlertEmail = ""
            Me.AlertRepeatDelay = 5
        End If
        If (Me.MessageVersion > 9) Then
            Me.NewBackofficeImport = Message.ReadBoolean(oReader)
        Else
            Me.NewBackofficeImport = False
        End If
        If (Me.MessageVersion > 10) Then
            Me.UsePremium = Message.ReadBoolean(oReader)
        Else
            Me.UsePremium = False
        End If
        If (Me.MessageVersion > 11) Then
            Me.ExpireExchangeAccess = Message.ReadBoolean(oReader)
        Else
            Me.ExpireExchangeAccess = False
        End If
        If (Me.MessageVersion > 12) Then
            ' Version 13 added the algo identifiers as one invariant string, rebuilt by
            ' FromInvariant.
            Me.AlgoIdentifiers = AlgoIdentifierDetails.FromInvariant(oReader.ReadString)
        Else
            Me.AlgoIdentifiers = New AlgoIdentifierDetails
        End If
        If (Me.MessageVersion > 13) Then
            Me.UnusedPlaceholder = Message.ReadBoolean(oReader)
        Else
            Me.UnusedPlaceholder = False
        End If
        If (Me.MessageVersion > 14) Then
            Me.TriggerActionJSON = oReader.ReadString
        Else
            Me.TriggerActionJSON = ""
        End If
        If (Me.MessageVersion > 15) Then
            Me.AutoLiqJSON = oReader.ReadString
        Else
            Me.AutoLiqJSON = ""
        End If
        If (Me.MessageVersion > 16) Then
            Me.ChildFirmContracts = Message.ReadBoolean(oReader)
        Else
            Me.ChildFirmContracts = False
        End If
    End Sub

    '-----------------------------------------------------------------------
    Protected Overrides Function BuildMessageXML() As String
        ' Builds one element named after MessageType, with each public field as an attribute.
        Dim oDoc As New XmlDocument
        Dim oNode As XmlNode = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oNode)

        XMLUtil.SaveAttribute(oNode, "FirmID", Me.FirmID)
        XMLUtil.SaveAttribute(oNode, "Firm", Me.Firm)
        XMLUtil.SaveAttribute(oNode, "Description", Me.Description)
        XMLUtil.SaveAttribute(oNode, "Enabled", Me.Enabled)
        XMLUtil.SaveAttribute(oNode, "ParentFirmID", Me.ParentFirmID)
        XMLUtil.SaveAttribute(oNode, "Alias", Me.Alias)
        XMLUtil.SaveAttribute(oNode, "BrandName", Me.BrandName)
        XMLUtil.SaveAttribute(oNode, "Statements", Me.Statements)
        XMLUtil.SaveAttribute(oNode, "Salesman", Me.Salesman)
        XMLUtil.SaveAttribute(oNode, "AdministratorUserID", Me.AdministratorUserID)
        XMLUtil.SaveAttribute(oNode, "PwdComplexity", Me.PwdComplexity)
        XMLUtil.SaveAttribute(oNode, "PwdExpireDays", Me.PwdExpireDays)
        XMLUtil.SaveAttribute(oNode, "PwdHistoryDays", Me.PwdHistoryDays)
        XMLUtil.SaveAttribute(oNode, "HasLiveSim", Me.HasLiveSim)
        XMLUtil.SaveAttribute(oNode, "MaxClipSize", Me.MaxClipSize)
        XMLUtil.SaveAttribute(oNode, "MaxPosition", Me.MaxPosition)
        XMLUtil.SaveAttribute(oNode, "PwdLockout", Me.PwdLockout)
        XMLUtil.SaveAttribute(oNode, "EditMargin", Me.EditMargin)
        XMLUtil.SaveAttribute(oNode, "PreTradeDisabled", Me.PreTradeDisabled)
        XMLUtil.SaveAttribute(oNode, "Balance", Me.Balance)
        XMLUtil.SaveAttribute(oNode, "AlertEmail", Me.AlertEmail)
        XMLUtil.SaveAttribute(oNode, "AlertRepeatDelay", Me.AlertRepeatDelay)
        XMLUtil.SaveAttribute(oNode, "NewBackofficeImport", Me.NewBackofficeImport)
        XMLUtil.SaveAttribute(oNode, "UsePremium", Me.UsePremium)
        XMLUtil.SaveAttribute(oNode, "ExpireExchangeAccess", Me.ExpireExchangeAccess)
        ' AlgoIdentifiers is stored as its invariant string, the same text sent in the binary
        ' payload.
        XMLUtil.SaveAttribute(oNode, "AlgoIdentifiers", AlgoIdentifierDetails.ToInvariant(Me.AlgoIdentifiers))
        XMLUtil.SaveAttribute(oNode, "TriggerActionJSON", Me.TriggerActionJSON)
        XMLUtil.SaveAttribute(oNode, "AutoLiqJSON", Me.AutoLiqJSON)
        XMLUtil.SaveAttribute(oNode, "ChildFirmContracts", Me.ChildFirmContracts)
        Return oNode.OuterXml
    End Function

End Class
