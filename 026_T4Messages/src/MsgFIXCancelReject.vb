' Holds the fields of an order cancel-reject message and converts them between venue-specific FIX
' tag=value bytes, tag-by-tag parsing and an XML element. InitMessageData resets every field to an
' empty string and gives the two repeating groups new empty lists. BuildMessageBytes picks one tag
' layout by MessageVersion, so each venue sends only its own subset of fields. ParseTag fills the
' same fields from incoming tags for every venue, after the base class has first refusal.
' BuildMessageXML writes every field whatever the version, so values that one venue's byte layout
' drops still appear in the XML.
Option Strict Off
Option Explicit On

Imports System.Text

Public Class MsgFIXCancelReject
    Inherits MsgFIXBase

    ''' <summary>
    ''' Every scalar field keeps the raw tag text exactly as received or assigned; nothing here
    ''' validates or converts it, and a field a venue layout does not write is silently left out of
    ''' the bytes.
    ''' </summary>
    Public Account As String
    Public ClOrdID As String
    Public ExecID As String
    Public OrderID As String
    Public OrdStatus As String
    Public OrigClOrdID As String
    Public Text As String
    Public TransactTime As String
    Public CxlRejReason As String
    Public CxlRejResponseTo As String
    Public OrigSession As String
    Public OrigCompID As String
    Public CorrelationClOrdID As String
    Public ClientId As String
    Public OriginatorUserId As String
    Public ExecBroker As String
    Public ReturnCode As String
    Public RiskID As String
    Public ManualOrderIndicator As String
    Public Memo As String
    Public Side As String
    Public Symbol As String
    Public ListID As String
    ''' <summary>
    ''' Repeating allocation group: ParseTag fills AllocAccount through GetActive for tag 79, and
    ''' only the CME layout writes it, as a count tag 78 followed by one tag 79 per entry.
    ''' </summary>
    Public Allocs As MsgFIXRoot.GroupList(Of FIXAlloc)
    Public SelfMatchPreventionID As String
    Public SelfMatchPreventionInstruction As String
    Public MemoField As String
    Public PreTradeAnonymity As String
    Public MassCancelID As String
    ''' <summary>
    ''' Repeating party group: tags 448, 447 and 452 go to the entry that GetActive returns, and
    ''' only the Fidessa layout writes it, as count tag 453 followed by three tags per party.
    ''' </summary>
    Public Parties As MsgFIXRoot.GroupList(Of FIXParty)
    Public SettlMethod As String

    ''' <summary>
    ''' The fields from here to the end of the list are written only by the EuronextOptiq layout,
    ''' except CustOrderHandlingInst (CME only) and ExchangeRejectCode (ICE only).
    ''' </summary>
    Public ClientMessageSendingTime As String
    Public OEGINFromMember As String
    Public OEGOUTToME As String
    Public BookINTime As String
    Public BookOUTTime As String
    Public OEGINFromME As String
    Public SecurityID As String
    Public SecurityIDSource As String
    Public EMM As String
    Public ErrorCode As String
    Public CollarRejType As String
    Public BreachedCollarPrice As String
    Public AckQualifiers As String
    Public CustOrderHandlingInst As String
    Public ExchangeRejectCode As String

    Public LogicalAccessID As String
    Public OEPartitionID As String

    ''' <summary>
    ''' Used to build an outgoing message; it passes only the message type and category to the base.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.FIXCancelReject, MessageCategory.Order)
    End Sub

    ''' <summary>
    ''' Used for received data; the version and raw bytes go to the base constructor with the same
    ''' type and category.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.FIXCancelReject, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' The base part is reset first, then every field here. Strings get "" rather than Nothing, so
    ''' later building and XML code always sees a string, and new group lists keep entries from an
    ''' earlier use from carrying over.
    ''' </summary>
    Protected Overrides Sub InitMessageData()

        BaseInitMessageData()

        Account = ""
        ClOrdID = ""
        ExecID = ""
        OrderID = ""
        OrdStatus = ""
        OrigClOrdID = ""
        Text = ""
        TransactTime = ""
        CxlRejReason = ""
        CxlRejResponseTo = ""
        OrigSession = ""
        OrigCompID = ""
        CorrelationClOrdID = ""
        ClientId = ""
        OriginatorUserId = ""
        ExecBroker = ""
        ReturnCode = ""
        RiskID = ""
        ManualOrderIndicator = ""
        Memo = ""
        Side = ""
        Symbol = ""
        ListID = ""
        Allocs = New MsgFIXRoot.GroupList(Of FIXAlloc)
        SelfMatchPreventionID = ""
        SelfMatchPreventionInstruction = ""
        MemoField = ""
        PreTradeAnonymity = ""
        MassCancelID = ""
        Parties = New MsgFIXRoot.GroupList(Of FIXParty)
        SettlMethod = ""

        ClientMessageSendingTime = ""
        OEGINFromMember = ""
        OEGOUTToME = ""
        BookINTime = ""
        BookOUTTime = ""
        OEGINFromME = ""
        SecurityID = ""
        SecurityIDSource = ""
        EMM = ""
        ErrorCode = ""
        CollarRejType = ""
        BreachedCollarPrice = ""
        AckQualifiers = ""
        CustOrderHandlingInst = ""
        ExchangeRejectCode = ""

        LogicalAccessID = ""
        OEPartitionID = ""

    End Sub

    ''' <summary>
    ''' Base header tags come first, then one venue's tags appended in call order, which becomes
    ''' their order on the wire. A MessageVersion that matches no case produces only the base part.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim msg As New StringBuilder

        msg.Append(BaseBuildMessage())

        ' For example, with version CME and two Allocs entries holding accounts A and B, the
        ' output after the common tags carries 78=2, then 79=A, then 79=B, followed by the
        ' self-match and memo tags.
        Select Case CType(MessageVersion, FIXUtil.FixMessageVersion)

            ' Only the ICE layout writes ClientId, OriginatorUserId, MemoField and
            ' ExchangeRejectCode.
            Case FIXUtil.FixMessageVersion.ICE
                AddTag(msg, "37", OrderID, False)
                AddTag(msg, "11", ClOrdID, False)
                AddTag(msg, "41", OrigClOrdID, False)
                AddTag(msg, "39", OrdStatus, False)
                AddTag(msg, "109", ClientId, False)
                AddTag(msg, "9139", OriginatorUserId, False)
                AddTag(msg, "434", CxlRejResponseTo, False)
                AddTag(msg, "102", CxlRejReason, False)
                AddTag(msg, "58", Text, True)
                AddTag(msg, "9121", MemoField, True)
                AddTag(msg, "9058", ExchangeRejectCode, True)
                AddTag(msg, "60", TransactTime, True)

            ' Only the CME layout writes ExecID, CorrelationClOrdID, CustOrderHandlingInst, the
            ' self-match prevention pair, PreTradeAnonymity, Memo and the Allocs group.
            Case FIXUtil.FixMessageVersion.CME
                AddTag(msg, "1", Account, False)
                AddTag(msg, "11", ClOrdID, False)
                AddTag(msg, "17", ExecID, False)
                AddTag(msg, "37", OrderID, False)
                AddTag(msg, "39", OrdStatus, False)
                AddTag(msg, "41", OrigClOrdID, False)
                AddTag(msg, "58", Text, False)
                AddTag(msg, "60", TransactTime, False)
                AddTag(msg, "102", CxlRejReason, False)
                AddTag(msg, "434", CxlRejResponseTo, False)
                AddTag(msg, "9717", CorrelationClOrdID, False)
                AddTag(msg, "1028", ManualOrderIndicator, False)
                AddTag(msg, "1031", CustOrderHandlingInst, True)
                ' The count tag is written only when entries exist, so an empty list produces
                ' neither 78 nor any 79 tag rather than a zero count.
                If Allocs.Count > 0 Then
                    ' The count must come before the entries it describes, and it must equal the
                    ' number of 79 tags the loop writes next.
                    AddTag(msg, "78", Allocs.Count, False)
                    For Each alloc As FIXAlloc In Allocs
                        AddTag(msg, "79", alloc.AllocAccount, False)
                    Next
                End If
                AddTag(msg, "7928", SelfMatchPreventionID, True)
                AddTag(msg, "8000", SelfMatchPreventionInstruction, True)
                AddTag(msg, "1091", PreTradeAnonymity, True)
                AddTag(msg, "5149", Memo, False)

            ' The LME layout is the shortest, seven tags with no TransactTime.
            Case FIXUtil.FixMessageVersion.LME
                AddTag(msg, "37", OrderID, True)
                AddTag(msg, "11", ClOrdID, False)
                AddTag(msg, "41", OrigClOrdID, False)
                AddTag(msg, "39", OrdStatus, False)
                AddTag(msg, "434", CxlRejResponseTo, False)
                AddTag(msg, "102", CxlRejReason, False)
                AddTag(msg, "58", Text, False)

            ' Only the CBOE layout writes ExecBroker (tag 76).
            Case FIXUtil.FixMessageVersion.CBOE
                AddTag(msg, "37", OrderID, False)
                AddTag(msg, "11", ClOrdID, False)
                AddTag(msg, "39", OrdStatus, False)
                AddTag(msg, "76", ExecBroker, False)
                AddTag(msg, "41", OrigClOrdID, False)
                AddTag(msg, "60", TransactTime, False)
                AddTag(msg, "102", CxlRejReason, False)
                AddTag(msg, "434", CxlRejResponseTo, False)
                AddTag(msg, "58", Text, False)

            ' Only the CFEBats layout writes MassCancelID.
            Case FIXUtil.FixMessageVersion.CFEBats
                AddTag(msg, "11", ClOrdID, False)
                AddTag(msg, "41", OrigClOrdID, False)
                AddTag(msg, "37", OrderID, False)
                AddTag(msg, "39", OrdStatus, False)
                AddTag(msg, "1", Account, False)
                AddTag(msg, "434", CxlRejResponseTo, False)
                AddTag(msg, "102", CxlRejReason, False)
                AddTag(msg, "58", Text, False)
                AddTag(msg, "7695", MassCancelID, False)

            ' Only the NADEX layout writes Symbol and Side, placing them after Text.
            Case FIXUtil.FixMessageVersion.NADEX
                AddTag(msg, "37", OrderID, False)
                AddTag(msg, "11", ClOrdID, False)
                AddTag(msg, "39", OrdStatus, False)
                AddTag(msg, "434", CxlRejResponseTo, False)
                AddTag(msg, "102", CxlRejReason, False)
                AddTag(msg, "58", Text, True)
                AddTag(msg, "55", Symbol, False)
                AddTag(msg, "54", Side, False)

            ' The LiffeUTP layout is the only one that writes ReturnCode and RiskID, and it puts
            ' OrdStatus last.
            Case FIXUtil.FixMessageVersion.LiffeUTP
                AddTag(msg, "11", ClOrdID, False)
                AddTag(msg, "41", OrigClOrdID, True)
                AddTag(msg, "37", OrderID, False)
                AddTag(msg, "434", CxlRejResponseTo, False)
                AddTag(msg, "5555", ReturnCode, True)
                AddTag(msg, "102", CxlRejReason, True)
                AddTag(msg, "58", Text, True)
                AddTag(msg, "5837", RiskID, True)
                AddTag(msg, "39", OrdStatus, False)

            ' The Fidessa layout is the only one that writes SettlMethod and the Parties group;
            ' ListID appears here and in T4.
            Case FIXUtil.FixMessageVersion.Fidessa
                AddTag(msg, "37", OrderID, False)
                AddTag(msg, "11", ClOrdID, False)
                AddTag(msg, "41", OrigClOrdID, False)
                AddTag(msg, "39", OrdStatus, False)
                AddTag(msg, "66", ListID, False)
                AddTag(msg, "1", Account, False)
                AddTag(msg, "60", TransactTime, False)
                AddTag(msg, "434", CxlRejResponseTo, False)
                AddTag(msg, "102", CxlRejReason, False)
                AddTag(msg, "58", Text, False)
                ' As with Allocs, the 453 count is skipped for an empty list; each party then
                ' writes ID, ID source and role in that fixed order.
                If Parties.Count > 0 Then
                    AddTag(msg, "453", Parties.Count, False)
                    For Each party As FIXParty In Parties
                        AddTag(msg, "448", party.PartyID, False)
                        AddTag(msg, "447", party.PartyIDSource, False)
                        AddTag(msg, "452", party.PartyRole, False)
                    Next
                End If
                AddTag(msg, "1193", SettlMethod, False)
                AddTag(msg, "1028", ManualOrderIndicator, False)

            ' The EuronextOptiq layout opens with its timing fields and writes none of
            ' OrigClOrdID, Text or CxlRejReason.
            Case FIXUtil.FixMessageVersion.EuronextOptiq
                AddTag(msg, "21005", ClientMessageSendingTime, True)
                AddTag(msg, "5979", OEGINFromMember, True)
                AddTag(msg, "7764", OEGOUTToME, True)
                AddTag(msg, "21002", BookINTime, True)
                AddTag(msg, "21003", BookOUTTime, True)
                AddTag(msg, "7765", OEGINFromME, True)
                AddTag(msg, "11", ClOrdID, True)
                AddTag(msg, "48", SecurityID, True)
                AddTag(msg, "22", SecurityIDSource, True)
                AddTag(msg, "20020", EMM, True)
                AddTag(msg, "37", OrderID, True)
                AddTag(msg, "9955", ErrorCode, True)
                AddTag(msg, "434", CxlRejResponseTo, False)
                AddTag(msg, "9962", CollarRejType, True)
                AddTag(msg, "21001", BreachedCollarPrice, True)
                AddTag(msg, "39", OrdStatus, False)
                AddTag(msg, "21014", AckQualifiers, False)
                AddTag(msg, "21021", LogicalAccessID, True)
                AddTag(msg, "21019", OEPartitionID, True)

            ' The T4 layout starts with Account and ends with ManualOrderIndicator.
            Case FIXUtil.FixMessageVersion.T4
                AddTag(msg, "1", Account, True)
                AddTag(msg, "37", OrderID, False)
                AddTag(msg, "11", ClOrdID, False)
                AddTag(msg, "41", OrigClOrdID, True)
                AddTag(msg, "66", ListID, True)
                AddTag(msg, "39", OrdStatus, False)
                AddTag(msg, "434", CxlRejResponseTo, False)
                AddTag(msg, "102", CxlRejReason, True)
                AddTag(msg, "58", Text, True)
                AddTag(msg, "60", TransactTime, True)
                AddTag(msg, "1028", ManualOrderIndicator, True)

            ' Only the MIAX layout writes OrigSession and OrigCompID (tags 9687 and 9688).
            Case FIXUtil.FixMessageVersion.MIAX
                AddTag(msg, "11", ClOrdID, False)
                AddTag(msg, "37", OrderID, False)
                AddTag(msg, "39", OrdStatus, False)
                AddTag(msg, "41", OrigClOrdID, True)
                AddTag(msg, "58", Text, False)
                AddTag(msg, "102", CxlRejReason, True)
                AddTag(msg, "434", CxlRejResponseTo, False)
                AddTag(msg, "9687", OrigSession, True)
                AddTag(msg, "9688", OrigCompID, True)

        End Select

        ' Encoding.ASCII turns any character outside ASCII in a field value into a question mark,
        ' so such text is not kept byte for byte.
        BuildMessageBytes = Encoding.ASCII.GetBytes(msg.ToString)

    End Function

    ''' <summary>
    ''' Returns True when the tag was consumed, by the base or here, and False for a tag neither one
    ''' knows. A repeated scalar tag overwrites the field, so if tag 58 arrives twice, Text holds
    ''' the second value.
    ''' </summary>
    Protected Overrides Function ParseTag(piTag As Integer, psValue As String) As Boolean
        ' The base is asked first, so a tag it claims never reaches the cases below, even if one
        ' of them lists the same number.
        If MyBase.ParseTag(piTag, psValue) Then
            Return True
        End If
        Select Case piTag
            Case 1
                Account = psValue
            Case 11
                ClOrdID = psValue
            Case 17
                ExecID = psValue
            Case 37
                OrderID = psValue
            Case 39
                OrdStatus = psValue
            Case 41
                OrigClOrdID = psValue
            Case 58
                Text = psValue
            Case 60
                TransactTime = psValue
            Case 76
                ExecBroker = psValue
            Case 102
                CxlRejReason = psValue
            Case 434
                CxlRejResponseTo = psValue
            Case 9687
                OrigSession = psValue
            Case 9688
                OrigCompID = psValue
            ' Party tags do not set a field directly; GetActive, given the tag number, picks the
            ' Parties entry that receives the value.
            Case 448
                Parties.GetActive(piTag).PartyID = psValue
            Case 447
                Parties.GetActive(piTag).PartyIDSource = psValue
            Case 452
                Parties.GetActive(piTag).PartyRole = psValue
            Case 9717
                CorrelationClOrdID = psValue
            Case 109
                ClientId = psValue
            Case 9139
                OriginatorUserId = psValue
            Case 5555
                ReturnCode = psValue
            Case 5837
                RiskID = psValue
            Case 1028
                ManualOrderIndicator = psValue
            Case 1031
                CustOrderHandlingInst = psValue
            Case 5149 'MEMO
                Memo = psValue
            Case 54
                Side = psValue
            Case 55
                Symbol = psValue
            Case 66
                ListID = psValue
            ' Allocation accounts are routed the same way, through Allocs.GetActive, so the list
            ' grows from the 79 tags themselves.
            Case 79
                Allocs.GetActive(piTag).AllocAccount = psValue
            Case 7928
                SelfMatchPreventionID = psValue
            Case 7695
                MassCancelID = psValue
            Case 8000
                SelfMatchPreventionInstruction = psValue
            Case 9121
                MemoField = psValue
            Case 1091
                PreTradeAnonymity = psValue
            Case 1193
                SettlMethod = psValue
            Case 21005 'ClientMessageSendingTime
                ClientMessageSendingTime = psValue
            Case 5979 'OEGINFromMember
                OEGINFromMember = psValue
            Case 7764 'OEGOUTToMe
                OEGOUTToME = psValue
            Case 21002 'BookINTime
                BookINTime = psValue
            Case 21003 'BookOUTTime
                BookOUTTime = psValue
            Case 7765 'OEGINFromME
                OEGINFromME = psValue
            Case 48 'SecurityID
                SecurityID = psValue
            Case 22 'SecurityIDSource
                SecurityIDSource = psValue
            Case 20020 'EMM
                EMM = psValue
            Case 9955 'ErrorCode
                ErrorCode = psValue
            Case 9962 'CollarRejType
                CollarRejType = psValue
            Case 21001 'BreachedCollarPrice
                BreachedCollarPrice = psValue
            Case 21014 'AckQualifiers
                AckQualifiers = psValue
            Case 21021 'LogicalAccessID
                LogicalAccessID = psValue
            Case 21019 'OEPartitionID
                OEPartitionID = psValue
            Case 9058 'ExchangeRejectCode
                ExchangeRejectCode = psValue
            ' The group count tags 78 and 453 are accepted so parsing reports success, but their
            ' values are discarded; after a parse, the list sizes come only from the entries that
            ' GetActive created.
            Case 78
            Case 453
            Case Else
                Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Every field is written as an attribute whatever MessageVersion is, then one child per party
    ''' and per allocation, parties first. Which empty values SaveAttribute omits depends on
    ''' XMLUtil.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String

        Dim doc As New Xml.XmlDocument()
        Dim node As Xml.XmlNode

        ' The root element is named after the message type and has an empty namespace URI.
        node = doc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        doc.AppendChild(node)

        ' Base attributes go on the root before this class's attributes, so they come first in the
        ' output.
        SaveBaseAttributes(node)

        XMLUtil.SaveAttribute(node, "Account", Account, False)
        XMLUtil.SaveAttribute(node, "ClOrdID", ClOrdID, False)
        XMLUtil.SaveAttribute(node, "ExecID", ExecID, False)
        XMLUtil.SaveAttribute(node, "ExecBroker", ExecBroker, False)
        XMLUtil.SaveAttribute(node, "OrderID", OrderID, False)
        XMLUtil.SaveAttribute(node, "OrdStatus", OrdStatus, False)
        XMLUtil.SaveAttribute(node, "OrigClOrdID", OrigClOrdID, False)
        XMLUtil.SaveAttribute(node, "ListID", ListID, False)
        XMLUtil.SaveAttribute(node, "Text", Text, False)
        XMLUtil.SaveAttribute(node, "TransactTime", TransactTime, False)
        XMLUtil.SaveAttribute(node, "CxlRejReason", CxlRejReason, False)
        XMLUtil.SaveAttribute(node, "CxlRejResponseTo", CxlRejResponseTo, False)
        XMLUtil.SaveAttribute(node, "OrigSession", OrigSession, False)
        XMLUtil.SaveAttribute(node, "OrigCompID", OrigCompID, False)
        XMLUtil.SaveAttribute(node, "CorrelationClOrdID", CorrelationClOrdID, False)
        XMLUtil.SaveAttribute(node, "ClientId", ClientId, False)
        XMLUtil.SaveAttribute(node, "OriginatorUserId", OriginatorUserId, False)
        XMLUtil.SaveAttribute(node, "ReturnCode", ReturnCode, False)
        XMLUtil.SaveAttribute(node, "RiskID", RiskID, False)
        XMLUtil.SaveAttribute(node, "ManualOrderIndicator", ManualOrderIndicator, False)
        XMLUtil.SaveAttribute(node, "CustOrderHandlingInst", CustOrderHandlingInst, False)
        XMLUtil.SaveAttribute(node, "Memo", Memo, False)
        XMLUtil.SaveAttribute(node, "Side", Side, False)
        XMLUtil.SaveAttribute(node, "Symbol", Symbol, False)
        XMLUtil.SaveAttribute(node, "SelfMatchPreventionID", SelfMatchPreventionID, False)
        XMLUtil.SaveAttribute(node, "SelfMatchPreventionInstruction", SelfMatchPreventionInstruction, False)
        XMLUtil.SaveAttribute(node, "MemoField", MemoField, False)
        XMLUtil.SaveAttribute(node, "PreTradeAnonymity", PreTradeAnonymity, False)
        XMLUtil.SaveAttribute(node, "MassCancelID", MassCancelID, False)
        XMLUtil.SaveAttribute(node, "SettlMethod", SettlMethod, False)
        XMLUtil.SaveAttribute(node, "ClientMessageSendingTime", ClientMessageSendingTime, False)
        XMLUtil.SaveAttribute(node, "OEGINFromMember", OEGINFromMember, False)
        XMLUtil.SaveAttribute(node, "OEGOUTToME", OEGOUTToME, False)
        XMLUtil.SaveAttribute(node, "BookINTime", BookINTime, False)
        XMLUtil.SaveAttribute(node, "BookOUTTime", BookOUTTime, False)
        XMLUtil.SaveAttribute(node, "OEGINFromME", OEGINFromME, False)
        XMLUtil.SaveAttribute(node, "SecurityID", SecurityID, False)
        XMLUtil.SaveAttribute(node, "SecurityIDSource", SecurityIDSource, False)
        XMLUtil.SaveAttribute(node, "EMM", EMM, False)
        XMLUtil.SaveAttribute(node, "ErrorCode", ErrorCode, False)
        XMLUtil.SaveAttribute(node, "CollarRejType", CollarRejType, False)
        XMLUtil.SaveAttribute(node, "BreachedCollarPrice", BreachedCollarPrice, False)
        XMLUtil.SaveAttribute(node, "AckQualifiers", AckQualifiers, False)
        XMLUtil.SaveAttribute(node, "ExchangeRejectCode", ExchangeRejectCode, False)
        XMLUtil.SaveAttribute(node, "LogicalAccessID", LogicalAccessID, False)
        XMLUtil.SaveAttribute(node, "OEPartitionID", OEPartitionID, False)

        For Each p As FIXParty In Parties
            p.AddMessageXML(node)
        Next

        For Each a As FIXAlloc In Allocs
            a.AddMessageXML(node)
        Next

        ' The root node is the document's only child, so its OuterXml is the whole document,
        ' without an XML declaration.
        Return node.OuterXml
    End Function


End Class
