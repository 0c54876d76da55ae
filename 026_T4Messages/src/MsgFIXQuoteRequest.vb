
''' <summary>
''' Represents a quote request order message and converts it between tagged ASCII text, parsed tag
''' values and XML. InitMessageData sets every scalar field to an empty string and replaces the
''' Symbols and Parties group lists with new empty ones. BuildMessageBytes then picks which fields
''' and groups to emit based on the venue version. ParseTag routes each incoming tag either to a
''' scalar field or to the active entry of one of the group lists. These scalar fields and the two
''' lists are the state that all three paths share, and BuildMessageXML writes the scalars as
''' attributes and lets each symbol and party add its own XML.
''' </summary>
Public Class MsgFIXQuoteRequest
    Inherits MsgFIXBase

    ''' <summary>
    ''' Parameterless form for building a message to send; only the message type and the Order
    ''' category are fixed here.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.FIXQuoteRequest, MessageCategory.Order)
    End Sub

    ''' <summary>
    ''' Form used when raw data and a version number are at hand; both are passed to the base
    ''' constructor unchanged.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.FIXQuoteRequest, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' The base reset runs first, then this class's own fields. Each string is set to empty rather
    ''' than Nothing, so AddTag and SaveAttribute always receive a string.
    ''' </summary>
    Protected Overrides Sub InitMessageData()

        BaseInitMessageData()

        ' New lists are created rather than cleared, so any code still holding the previous
        ' Symbols or Parties list keeps its old entries.
        Symbols = New MsgFIXRoot.GroupList(Of FIXSymbol)

        QuoteReqID = ""
        MarketSegmentID = ""
        RegulatoryText = ""
        ManualOrderIndicator = ""
        OrignatorUserID = ""
        TransactTime = ""
        MatchEventIndicator = ""
        ClientIDCode = ""
        ExecutionDecision = ""
        DirectElectronicAccess = ""
        Memo = ""
        ClOrdID = ""
        SecurityID = ""
        SecurityIDSource = ""
        EMM = ""
        Side = ""
        OrderQty = ""
        DarkExecutionInstruction = ""
        MinQty = ""
        Parties = New MsgFIXRoot.GroupList(Of FIXParty)
        ClearingFirm = ""
        ClearingAccount = ""
        AccountCode = ""
        CustomerAccountRefID = ""
        CTICode = ""

    End Sub

    ''' <summary>
    ''' The output starts from whatever BaseBuildMessage returns, and only the tags for the current
    ''' venue version are appended, so the same fields give a different wire layout per venue. A
    ''' version with no Case below, such as CBOE, adds nothing beyond the base part. The text is
    ''' encoded as ASCII, which replaces any character outside that range with a question mark.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim messageString As New System.Text.StringBuilder()
        messageString.Append(BaseBuildMessage())

        ' MessageVersion is cast to the enum so each Case compares against a named version.
        Select Case CType(MessageVersion, FIXUtil.FixMessageVersion)
            Case FIXUtil.FixMessageVersion.CME_FIXFAST
                ' The count tag 146 comes before the repeated entries. With two symbols, 146
                ' carries 2 and is followed by the seven per-symbol tags twice, in the same order
                ' each time.
                AddTag(messageString, "146", Symbols.Count, False) 'Number of SecurityIDGroups in message
                For Each symbol As FIXSymbol In Symbols
                    AddTag(messageString, "55", symbol.Symbol, False)
                    AddTag(messageString, "38", symbol.OrderQty, False)
                    AddTag(messageString, "54", symbol.Side, False)
                    AddTag(messageString, "60", symbol.TransactTime, False)
                    AddTag(messageString, "48", symbol.SecurityID, False)
                    AddTag(messageString, "22", symbol.SecurityIDSource, False)
                    AddTag(messageString, "537", symbol.QuoteType, False)            'BOTH      (Indicative, firm)
                Next
                ' In this layout QuoteReqID follows the symbol group, whereas the CME, LiffeUTP
                ' and ICE branches write it before the count.
                AddTag(messageString, "131", QuoteReqID, False)                       '	128	Optional

            ' CME sends the quote type under tag 9943 instead of 537, and identifies each symbol
            ' by SecurityDesc and SecurityType rather than SecurityID. The final flag passed to
            ' AddTag also differs from the FIXFAST branch for several of the same tags.
            Case FIXUtil.FixMessageVersion.CME
                AddTag(messageString, "131", QuoteReqID, False)                       '	128	Optional
                AddTag(messageString, "1028", ManualOrderIndicator, False) '	11	Optional
                AddTag(messageString, "5149", Memo, True)
                AddTag(messageString, "146", Symbols.Count, False) 'Number of SecurityIDGroups in message
                For Each symbol As FIXSymbol In Symbols
                    AddTag(messageString, "55", symbol.Symbol, False)
                    AddTag(messageString, "38", symbol.OrderQty, True)
                    AddTag(messageString, "54", symbol.Side, True)
                    AddTag(messageString, "60", symbol.TransactTime, True)
                    AddTag(messageString, "107", symbol.SecurityDesc, False)
                    AddTag(messageString, "167", symbol.SecurityType, True)
                    AddTag(messageString, "9943", symbol.QuoteType, True)                               'determines if firm, indicative or both
                Next

            ' LiffeUTP identifies each symbol only by source, ID and quantity, then appends three
            ' message-level tags after the group.
            Case FIXUtil.FixMessageVersion.LiffeUTP
                AddTag(messageString, "131", QuoteReqID, False)                       '	128	Optional
                AddTag(messageString, "146", Symbols.Count, False) 'Number of SecurityIDGroups in message
                For Each symbol As FIXSymbol In Symbols
                    AddTag(messageString, "22", symbol.SecurityIDSource, False)
                    AddTag(messageString, "48", symbol.SecurityID, False)
                    AddTag(messageString, "38", symbol.OrderQty, False)
                Next
                AddTag(messageString, "20051", ClientIDCode, True)
                AddTag(messageString, "20128", ExecutionDecision, True)
                AddTag(messageString, "21017", DirectElectronicAccess, True)

            ' All the listed EMDI versions share one layout. A new EMDI version must be added to
            ' this list, or it falls through with only the base part.
            Case FIXUtil.FixMessageVersion.EurexEMDI25,
                 FIXUtil.FixMessageVersion.EurexEMDI40,
                 FIXUtil.FixMessageVersion.EurexEMDI50,
                 FIXUtil.FixMessageVersion.EurexEMDI60,
                 FIXUtil.FixMessageVersion.EurexEMDI61,
                 FIXUtil.FixMessageVersion.EurexEMDI70,
                 FIXUtil.FixMessageVersion.EurexEMDI71,
                 FIXUtil.FixMessageVersion.EurexEMDI80,
                 FIXUtil.FixMessageVersion.EurexEMDI81,
                 FIXUtil.FixMessageVersion.EurexEMDI90,
                 FIXUtil.FixMessageVersion.EurexEMDI91,
                 FIXUtil.FixMessageVersion.EurexEMDI100,
                 FIXUtil.FixMessageVersion.EurexEMDI101,
                 FIXUtil.FixMessageVersion.EurexEMDI110,
                 FIXUtil.FixMessageVersion.EurexEMDI111,
                 FIXUtil.FixMessageVersion.EurexEMDI120,
                 FIXUtil.FixMessageVersion.EurexEMDI121,
                 FIXUtil.FixMessageVersion.EurexEMDI130,
                 FIXUtil.FixMessageVersion.EurexEMDI131,
                 FIXUtil.FixMessageVersion.EurexEMDI140,
                 FIXUtil.FixMessageVersion.EurexEMDI    'EMDI

                ' Unlike the other branches, tag 146 and the whole group are skipped when Symbols
                ' is empty. A request with no symbols therefore carries only tag 1300 after the
                ' base part.
                AddTag(messageString, "1300", MarketSegmentID, False)
                If Symbols.Count > 0 Then
                    AddTag(messageString, "146", Symbols.Count, False) 'Number of SecurityIDGroups in message
                    For Each symbol As FIXSymbol In Symbols
                        AddTag(messageString, "48", symbol.SecurityID, False)
                        AddTag(messageString, "22", symbol.SecurityIDSource, False)
                        AddTag(messageString, "38", symbol.OrderQty, True)
                        AddTag(messageString, "60", symbol.TransactTime, False)
                    Next
                End If

            ' ICE writes the originator user ID before the group, and the clearing and account
            ' identifiers after it, all as message-level fields.
            Case FIXUtil.FixMessageVersion.ICE
                AddTag(messageString, "131", QuoteReqID, False) 'Optional for NY-SIS. Not defined for WBSI (Required for CS-WEB)
                AddTag(messageString, "9139", OrignatorUserID, False)
                AddTag(messageString, "146", Symbols.Count, False) 'Number of SecurityIDGroups in message
                For Each symbol As FIXSymbol In Symbols
                    AddTag(messageString, "55", symbol.Symbol, False)
                    AddTag(messageString, "167", symbol.SecurityType, False)
                    AddTag(messageString, "537", symbol.QuoteType, False)            'BOTH      (Firm/Indicative)
                    AddTag(messageString, "38", symbol.OrderQty, True)
                    AddTag(messageString, "54", symbol.Side, True)
                Next
                AddTag(messageString, "439", ClearingFirm, False)                       'CL Clearing Firm ID
                AddTag(messageString, "440", ClearingAccount, False)                       'CL Clearing Account
                AddTag(messageString, "9195", AccountCode, False)
                AddTag(messageString, "9207", CustomerAccountRefID, False)
                AddTag(messageString, "9208", CTICode, False)

            ' EuronextOptiq takes the instrument, side and quantity from the message-level fields
            ' rather than from Symbols, and writes a Parties group counted by tag 453 instead.
            Case FIXUtil.FixMessageVersion.EuronextOptiq
                AddTag(messageString, "60", TransactTime, False)
                AddTag(messageString, "11", ClOrdID, False)
                AddTag(messageString, "48", SecurityID, False)
                AddTag(messageString, "22", SecurityIDSource, False)
                AddTag(messageString, "20020", EMM, False)
                AddTag(messageString, "54", Side, True)
                AddTag(messageString, "38", OrderQty, False)
                AddTag(messageString, "20052", DarkExecutionInstruction, True)
                AddTag(messageString, "110", MinQty, True)
                AddTag(messageString, "453", Parties.Count, False)
                ' Each party writes five tags in a fixed order. With one party, tag 453 carries 1
                ' and is followed by 448, 447, 452, 2376 and 6399.
                For Each party As FIXParty In Parties
                    AddTag(messageString, "448", party.PartyID, False)
                    AddTag(messageString, "447", party.PartyIDSource, False)
                    AddTag(messageString, "452", party.PartyRole, False)
                    AddTag(messageString, "2376", party.PartyRoleQualifier, False)
                    AddTag(messageString, "6399", party.AccountCode, True)
                Next


        End Select

        Return System.Text.Encoding.ASCII.GetBytes(messageString.ToString())

    End Function


    ''' <summary>
    ''' The base class gets the first claim on each tag, and only tags it declines reach the Select
    ''' Case. The result is True when a tag was stored or deliberately ignored, and False for a tag
    ''' neither level knows.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
        If MyBase.ParseTag(piTag, psValue) Then
            Return True
        Else
            Select Case piTag
                Case 131
                    QuoteReqID = psValue
                Case 1028
                    ManualOrderIndicator = psValue
                ' Under CBOE, transact time, quantity and side are message-level values. For every
                ' other version they go to the symbol entry that Symbols.GetActive returns for
                ' this tag.
                Case 60
                    If MessageVersion = FIXUtil.FixMessageVersion.CBOE Then
                        TransactTime = psValue
                    Else
                        Symbols.GetActive(piTag).TransactTime = psValue
                    End If
                Case 5799
                    MatchEventIndicator = psValue
                Case 55
                    ' Per-symbol tags pass their tag number to GetActive, so the group list
                    ' decides which entry receives the value.
                    Symbols.GetActive(piTag).Symbol = psValue
                Case 38
                    If MessageVersion = FIXUtil.FixMessageVersion.CBOE Then
                        OrderQty = psValue
                    Else
                        Symbols.GetActive(piTag).OrderQty = psValue
                    End If

                Case 54
                    If MessageVersion = FIXUtil.FixMessageVersion.CBOE Then
                        Side = psValue
                    Else
                        Symbols.GetActive(piTag).Side = psValue
                    End If
                Case 107
                    Symbols.GetActive(piTag).SecurityDesc = psValue
                Case 167
                    Symbols.GetActive(piTag).SecurityType = psValue
                Case 48
                    Symbols.GetActive(piTag).SecurityID = psValue
                Case 22
                    Symbols.GetActive(piTag).SecurityIDSource = psValue
                Case 146 'NoRelatedSym
                    'Ignore. We know by counting the Symbols below
                Case 537
                    ' Tags 537 and 9943 both land in QuoteType, matching the two tags the builder
                    ' writes for different versions.
                    Symbols.GetActive(piTag).QuoteType = psValue
                Case 9943
                    Symbols.GetActive(piTag).QuoteType = psValue
                Case 20051
                    ClientIDCode = psValue
                Case 20128
                    ExecutionDecision = psValue
                Case 1300
                    MarketSegmentID = psValue
                Case 25015
                    RegulatoryText = psValue
                Case 9139
                    OrignatorUserID = psValue
                Case 21017
                    DirectElectronicAccess = psValue
                Case 11
                    ClOrdID = psValue
                Case 20020
                    EMM = psValue
                Case 20052
                    DarkExecutionInstruction = psValue
                Case 110
                    MinQty = psValue
                Case 448
                    ' Party tags are routed the same way, through Parties.GetActive.
                    Parties.GetActive(piTag).PartyID = psValue
                Case 447
                    Parties.GetActive(piTag).PartyIDSource = psValue
                Case 452
                    Parties.GetActive(piTag).PartyRole = psValue
                Case 2376
                    Parties.GetActive(piTag).PartyRoleQualifier = psValue
                Case 453
                    'Ignore. We'll use the actual list!
                Case 439
                    ClearingFirm = psValue
                Case 440
                    ClearingAccount = psValue
                Case 9195
                    AccountCode = psValue
                Case 9207
                    CustomerAccountRefID = psValue
                Case 9208
                    CTICode = psValue
                Case 6399
                    ' Tag 6399 sets the AccountCode of the active party, which is separate from
                    ' the message-level AccountCode filled by tag 9195.
                    Parties.GetActive(piTag).AccountCode = psValue
                Case Else
                    Return False
            End Select
            Return True
        End If
    End Function


    ''' <summary>
    ''' Creates a standalone element named after the message type and adds the base attributes
    ''' first. It then adds one attribute per scalar field, followed by the children contributed by
    ''' each symbol and each party in list order. Only the element's OuterXml is returned.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As New Xml.XmlDocument()
        Dim root As Xml.XmlNode = oDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        oDoc.AppendChild(root)

        SaveBaseAttributes(root)

        XMLUtil.SaveAttribute(root, "QuoteReqID", QuoteReqID, False)
        XMLUtil.SaveAttribute(root, "MarketSegmentID", MarketSegmentID, False)
        XMLUtil.SaveAttribute(root, "RegulatoryText", RegulatoryText, False)
        XMLUtil.SaveAttribute(root, "ManualOrderIndicator", ManualOrderIndicator, False)
        XMLUtil.SaveAttribute(root, "OrignatorUserID", OrignatorUserID, False)
        XMLUtil.SaveAttribute(root, "TransactTime", TransactTime, False)
        ' MatchEventIndicator and Memo use the SaveAttribute form without the trailing False
        ' argument, unlike the calls around them.
        XMLUtil.SaveAttribute(root, "MatchEventIndicator", MatchEventIndicator)
        XMLUtil.SaveAttribute(root, "Memo", Memo)
        XMLUtil.SaveAttribute(root, "ClientIDCode", ClientIDCode, False)
        XMLUtil.SaveAttribute(root, "ExecutionDecision", ExecutionDecision, False)
        XMLUtil.SaveAttribute(root, "DirectElectronicAccess", DirectElectronicAccess, False)
        XMLUtil.SaveAttribute(root, "ClOrdID", ClOrdID, False)
        XMLUtil.SaveAttribute(root, "SecurityID", SecurityID, False)
        XMLUtil.SaveAttribute(root, "SecurityIDSource", SecurityIDSource, False)
        XMLUtil.SaveAttribute(root, "EMM", EMM, False)
        XMLUtil.SaveAttribute(root, "Side", Side, False)
        XMLUtil.SaveAttribute(root, "OrderQty", OrderQty, False)
        XMLUtil.SaveAttribute(root, "DarkExecutionInstruction", DarkExecutionInstruction, False)
        XMLUtil.SaveAttribute(root, "MinQty", MinQty, False)
        XMLUtil.SaveAttribute(root, "ClearingFirm", ClearingFirm, False)
        XMLUtil.SaveAttribute(root, "ClearingAccount", ClearingAccount, False)
        XMLUtil.SaveAttribute(root, "AccountCode", AccountCode, False)
        XMLUtil.SaveAttribute(root, "CustomerAccountRefID", CustomerAccountRefID, False)
        XMLUtil.SaveAttribute(root, "CTICode", CTICode, False)

        ' Symbols are written before parties, so symbol children come before party children in the
        ' output.
        For Each symbol As FIXSymbol In Symbols
            symbol.AddMessageXML(root)
        Next
        For Each party As FIXParty In Parties
            party.AddMessageXML(root)
        Next

        Return root.OuterXml
    End Function

#Region "Properties"

    ''' <summary>
    ''' These are public fields rather than properties. Each holds raw tag text, including
    ''' quantities and times, so no numeric conversion happens on parse or build.
    ''' </summary>
    Public QuoteReqID As String
    Public MarketSegmentID As String
    Public RegulatoryText As String
    Public ManualOrderIndicator As String
    Public OrignatorUserID As String
    Public TransactTime As String
    Public MatchEventIndicator As String
    ''' <summary>
    ''' Repeating symbol group whose size is written as tag 146; the incoming 146 value is ignored,
    ''' and entries are collected through GetActive instead.
    ''' </summary>
    Public Symbols As MsgFIXRoot.GroupList(Of FIXSymbol)
    Public ClientIDCode As String
    Public ExecutionDecision As String
    Public DirectElectronicAccess As String
    Public Memo As String
    Public ClOrdID As String
    Public SecurityID As String
    Public SecurityIDSource As String
    Public EMM As String
    Public Side As String
    Public OrderQty As String
    Public DarkExecutionInstruction As String
    Public MinQty As String
    ''' <summary>
    ''' Repeating party group; only the EuronextOptiq layout writes it, and the incoming 453 count
    ''' is ignored.
    ''' </summary>
    Public Parties As MsgFIXRoot.GroupList(Of FIXParty)
    Public ClearingFirm As String
    Public ClearingAccount As String
    Public AccountCode As String
    Public CustomerAccountRefID As String
    Public CTICode As String

#End Region

End Class
