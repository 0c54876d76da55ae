' Modal picker dialog that lets the user choose a contract, one market, a historical market or a
' list of markets from a tree of the host's enabled exchanges. A Display function sets the mode
' and filters, builds the exchange and contract levels through InitExchanges and InitContracts,
' then blocks in ShowDialog until OK or Cancel hides the form, and reads the result from the
' selected node or the selection list. Deeper levels load on demand: BeforeExpand swaps a
' placeholder child for an asynchronous GetMarkets request, and the completion handlers marshal to
' the UI thread to add strategy, expiry and market nodes under moExpandingNode. A pending flag
' allows only one such request at a time, and a timer rebuilds the tree when the search text
' changes.
Imports System.Runtime.InteropServices

Partial Friend Class frmContractPicker
    Inherits Form

    ''' <summary>
    ''' Controls must exist before initializeScreenText sets their captions, so it runs after
    ''' InitializeComponent.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
        initializeScreenText()
    End Sub

    ''' <summary>
    ''' Set by OK, Cancel or an accepting double-click; each Display function resets it before
    ''' ShowDialog and reads it afterwards to choose between the picked value and the caller's
    ''' default.
    ''' </summary>
    Private mbOK As Boolean
    ''' <summary>
    ''' Decides which radio buttons SetupToolbar shows, whether a double-click accepts or adds to
    ''' the list, and whether BeforeExpand takes the historical path.
    ''' </summary>
    Private meDisplayMode As DisplayModeType = DisplayModeType.Contract
    Private moHost As Host
    ''' <summary>
    ''' Node whose expansion started the outstanding market request; the completion handlers add
    ''' their children under it, so it is set before GetMarkets is called.
    ''' </summary>
    Private moExpandingNode As TreeNode
    ''' <summary>
    ''' Copied from BeforeExpand for the historical handlers: the contract-node flag lets
    ''' MarketListCompleteHistoricalExpiries create expiry nodes, and the expiry-node flag makes
    ''' MarketListCompleteHistorical add markets under the expanding node.
    ''' </summary>
    Private mblnExpandingIsContractNode As Boolean = False
    Private mblnExpandingIsExpiryNode As Boolean = False

    ' Setting this True prevents hanging while expanding a node, while frmContractPicker waits for a response from the back end.
    Private mblnMarketListRequestPending As Boolean = False

    ''' <summary>
    ''' Defaults to highlight while building; each is set to Nothing once its node is selected, so a
    ''' later match does not move the selection again.
    ''' </summary>
    Private moDefaultContract As Contract
    Private moDefaultMarket As Market
    ''' <summary>
    ''' Filters applied while building the tree; a list holding the All member lets every exchange
    ''' or strategy through.
    ''' </summary>
    Private moContractTypes As New List(Of ContractType)
    Private moStrategyTypes As New List(Of StrategyType)

    ''' <summary>
    ''' Node colours tell the levels apart: contracts, markets, strategy groups and expiry groups.
    ''' </summary>
    Private moContractColor As Color = Color.Blue
    Private moMarketColor As Color = Color.Green
    Private moStrategyColor As Color = Color.DarkRed
    Private moExpiryColor As Color = Color.DarkOrange

    ''' <summary>
    ''' When True, each Outrights strategy node created under a contract gets an extra Active child
    ''' tagged with the contract itself.
    ''' </summary>
    Private mbAddActiveMarket As Boolean = False
    ''' <summary>
    ''' Last search text the timer acted on; the tree is rebuilt only when the search box differs
    ''' from it.
    ''' </summary>
    Private msLastSearch As String = ""

    ''' <summary>
    ''' Keys of historical expiry nodes whose market detail was already requested; cleared by
    ''' InitExchanges.
    ''' </summary>
    Private moExchangeContractHistoricalStrategyRequested As New HashSet(Of String)

    ''' <summary>
    ''' Single-market mode. Cancel returns poDefault unchanged, and so does OK with no node
    ''' selected. OK on a node whose tag is not a Market, such as an exchange, contract or strategy
    ''' node, makes the cast throw and returns Nothing. A Nothing type list falls back to the All
    ''' member.
    ''' </summary>
    Friend Function DisplayMarket(ByRef poHost As Host, ByRef poDefault As Market, ByVal poContractTypes As List(Of ContractType), ByVal poStrategyTypes As List(Of StrategyType), ByVal psSearch As String) As Market

        Text = ResourceManager.GetResourceString(Me.GetType(), "Contract Picker")
        lblPrompt.Text = ResourceManager.GetResourceString(Me.GetType(), "Please select a market", ResourceStringFormatType.Sentence)

        ' The mode must be set before SetupToolbar and InitExchanges, because both read it.
        meDisplayMode = DisplayModeType.Market
        fraList.Visible = False
        moHost = poHost
        ' Widens the tree over the area of the hidden selection list.
        tvwContracts.Width = fraList.Left + fraList.Width
        moDefaultMarket = poDefault

        ' The filter lists are copied into the form's own lists, so later changes the caller makes
        ' to its lists do not affect the tree.
        moContractTypes.Clear()
        If poContractTypes Is Nothing Then
            moContractTypes.Add(ContractType.All)
        Else
            moContractTypes.AddRange(poContractTypes)
        End If

        moStrategyTypes.Clear()
        If poStrategyTypes Is Nothing Then
            moStrategyTypes.Add(StrategyType.All)
        Else
            moStrategyTypes.AddRange(poStrategyTypes)
        End If

        txtSearch.Text = psSearch

        SetupToolbar()

        InitExchanges()

        ' ShowDialog blocks until a button or a double-click hides the form; the selection is read
        ' after it returns and before Close.
        mbOK = False
        Me.TopMost = True
        ShowDialog()

        DisplayMarket = poDefault

        If mbOK Then

            Dim oNode As TreeNode = tvwContracts.SelectedNode

            If Not (oNode Is Nothing) Then
                Try
                    DisplayMarket = CType(oNode.Tag, Market)
                Catch Ex As Exception
                    DisplayMarket = Nothing
                End Try
            End If
        End If

        Close()

    End Function

    ''' <summary>
    ''' Behaves like the other DisplayMarket overload; only the order of the default and type-list
    ''' parameters differs.
    ''' </summary>
    Friend Function DisplayMarket(ByRef poHost As Host, ByVal poContractTypes As List(Of ContractType), ByVal poStrategyTypes As List(Of StrategyType), ByRef poDefault As Market, ByVal psSearch As String) As Market

        Text = ResourceManager.GetResourceString(Me.GetType(), "Contract Picker")
        lblPrompt.Text = ResourceManager.GetResourceString(Me.GetType(), "Please select a market", ResourceStringFormatType.Sentence)

        meDisplayMode = DisplayModeType.Market
        fraList.Visible = False
        moHost = poHost
        tvwContracts.Width = fraList.Left + fraList.Width
        moDefaultMarket = poDefault

        moContractTypes.Clear()
        If poContractTypes Is Nothing Then
            moContractTypes.Add(ContractType.All)
        Else
            moContractTypes.AddRange(poContractTypes)
        End If

        moStrategyTypes.Clear()
        If poStrategyTypes Is Nothing Then
            moStrategyTypes.Add(StrategyType.All)
        Else
            moStrategyTypes.AddRange(poStrategyTypes)
        End If

        txtSearch.Text = psSearch

        SetupToolbar()

        InitExchanges()

        mbOK = False
        Me.TopMost = True
        ShowDialog()

        DisplayMarket = poDefault

        If mbOK Then

            Dim oNode As TreeNode = tvwContracts.SelectedNode

            If Not (oNode Is Nothing) Then
                Try
                    DisplayMarket = CType(oNode.Tag, Market)
                Catch Ex As Exception
                    DisplayMarket = Nothing
                End Try
            End If
        End If

        Close()

    End Function

    ''' <summary>
    ''' Like DisplayMarket, but in historical mode. Expanding a contract first lists expiry groups,
    ''' and expanding an expiry then loads its markets, with that expiry's tag passed to GetMarkets.
    ''' </summary>
    Friend Function DisplayMarketHistorical(ByRef poHost As Host, ByRef poDefault As Market, ByVal poContractTypes As List(Of ContractType), ByVal poStrategyTypes As List(Of StrategyType), ByVal psSearch As String) As Market

        Text = ResourceManager.GetResourceString(Me.GetType(), "Contract Picker")
        lblPrompt.Text = ResourceManager.GetResourceString(Me.GetType(), "Please select a market", ResourceStringFormatType.Sentence)

        meDisplayMode = DisplayModeType.MarketHistorical
        fraList.Visible = False
        moHost = poHost
        tvwContracts.Width = fraList.Left + fraList.Width
        moDefaultMarket = poDefault

        moContractTypes.Clear()
        If poContractTypes Is Nothing Then
            moContractTypes.Add(ContractType.All)
        Else
            moContractTypes.AddRange(poContractTypes)
        End If

        moStrategyTypes.Clear()
        If poStrategyTypes Is Nothing Then
            moStrategyTypes.Add(StrategyType.All)
        Else
            moStrategyTypes.AddRange(poStrategyTypes)
        End If

        txtSearch.Text = psSearch

        SetupToolbar()

        InitExchanges()

        mbOK = False
        Me.TopMost = True
        ShowDialog()

        DisplayMarketHistorical = poDefault

        If mbOK Then

            Dim oNode As TreeNode = tvwContracts.SelectedNode

            If Not (oNode Is Nothing) Then
                Try
                    DisplayMarketHistorical = CType(oNode.Tag, Market)
                Catch Ex As Exception
                    DisplayMarketHistorical = Nothing
                End Try
            End If
        End If

        Close()

    End Function

    ''' <summary>
    ''' Multi-select mode: the user moves markets into lstSelected with Add, a double-click or whole
    ''' contracts and exchanges, and OK returns those items in list order. Cancel returns poDefault.
    ''' poFindMarket only decides which market node gets highlighted as the tree loads.
    ''' </summary>
    Friend Function DisplayMarketMulti(ByRef poHost As Host, ByRef poDefault As List(Of Market), ByRef poFindMarket As Market, ByVal poContractTypes As List(Of ContractType), ByVal poStrategyTypes As List(Of StrategyType), ByVal psSearch As String) As List(Of Market)

        Text = ResourceManager.GetResourceString(Me.GetType(), "Contract Picker")
        lblPrompt.Text = ResourceManager.GetResourceString(Me.GetType(), "Please select a contract", ResourceStringFormatType.Sentence)

        meDisplayMode = DisplayModeType.MarketList
        ' The selection list is shown, and the tree is narrowed to end where the list starts.
        fraList.Visible = True
        moHost = poHost

        moDefaultMarket = poFindMarket

        moContractTypes.Clear()
        If poContractTypes Is Nothing Then
            moContractTypes.Add(ContractType.All)
        Else
            moContractTypes.AddRange(poContractTypes)
        End If

        moStrategyTypes.Clear()
        If poStrategyTypes Is Nothing Then
            moStrategyTypes.Add(StrategyType.All)
        Else
            moStrategyTypes.AddRange(poStrategyTypes)
        End If

        txtSearch.Text = psSearch

        tvwContracts.Width = fraList.Left - tvwContracts.Left

        SetupToolbar()

        InitExchanges()

        ' Preloads the list after the tree is built, so OK with no changes returns the defaults
        ' minus any Nothing entries.
        SelectDefaultMarkets(poDefault)

        mbOK = False
        Me.TopMost = True
        ShowDialog()

        DisplayMarketMulti = poDefault

        If mbOK Then
            Dim lstMarkets As New List(Of Market)

            Dim oMarket As Market
            ' Items only ever enter the list as Market objects, so the cast holds for every entry.
            For lngPtr As Integer = 0 To lstSelected.Items.Count - 1
                oMarket = CType(lstSelected.Items(lngPtr), Market)
                lstMarkets.Add(oMarket)
            Next
            DisplayMarketMulti = lstMarkets
        End If

        Close()

    End Function

    ''' <summary>
    ''' Contract mode: the tree stops at contracts unless Markets is checked. OK returns the
    ''' Contract tagged on the selected node, or Nothing if that tag is another type; Cancel returns
    ''' poDefault.
    ''' </summary>
    Friend Function DisplayContract(ByRef poHost As Host, ByRef poDefault As Contract, ByVal poContractTypes As List(Of ContractType), ByVal poStrategyTypes As List(Of StrategyType), ByVal psSearch As String) As Contract

        Text = ResourceManager.GetResourceString(Me.GetType(), "Contract Picker")
        lblPrompt.Text = ResourceManager.GetResourceString(Me.GetType(), "Please select a contract", ResourceStringFormatType.Sentence)

        meDisplayMode = DisplayModeType.Contract
        fraList.Visible = False
        moHost = poHost
        tvwContracts.Width = fraList.Left + fraList.Width
        moDefaultContract = poDefault

        If Not poContractTypes Is Nothing Then

            moContractTypes = poContractTypes

        Else

            moContractTypes.Clear()
            moContractTypes.Add(ContractType.All)

        End If

        If Not poStrategyTypes Is Nothing Then

            moStrategyTypes = poStrategyTypes

        Else

            moStrategyTypes.Clear()
            moStrategyTypes.Add(StrategyType.All)

        End If

        txtSearch.Text = psSearch

        SetupToolbar()

        InitExchanges()

        mbOK = False
        Me.TopMost = True
        ShowDialog()

        DisplayContract = poDefault

        If mbOK Then

            Dim oNode As TreeNode

            oNode = tvwContracts.SelectedNode

            If Not (oNode Is Nothing) Then
                Try
                    DisplayContract = CType(oNode.Tag, Contract)
                Catch Ex As Exception
                    DisplayContract = Nothing
                End Try
            End If
        End If

        Close()

    End Function

    ''' <summary>
    ''' The radio buttons are set while the form is still hidden, so their CheckedChanged handlers
    ''' skip the rebuild; the Display functions call InitExchanges themselves afterwards.
    ''' </summary>
    Private Sub SetupToolbar()

        rbSynthetics.Checked = False
        rbContracts.Checked = True
        rbMarkets.Checked = False
        rbSynthetics.Visible = False
        pnlSynthetics.Visible = False

        Select Case meDisplayMode
            ' List mode starts on Contracts, so contract nodes are leaves that add their first
            ' markets; Markets is offered for browsing deeper.
            Case DisplayModeType.MarketList
                'contracts and markets
                rbContracts.Visible = True
                rbContracts.Checked = True
                rbMarkets.Visible = True
                pnlMarkets.Visible = True
            ' Single-market modes force Markets, so contract nodes get placeholders and can expand
            ' into markets.
            Case DisplayModeType.Market, DisplayModeType.MarketHistorical
                rbContracts.Visible = False
                rbContracts.Checked = False
                rbMarkets.Visible = True
                rbMarkets.Checked = True
            Case Else
                'only contracts
                rbContracts.Visible = True
                rbContracts.Checked = True
                rbMarkets.Visible = False
                pnlMarkets.Visible = False
        End Select

    End Sub

    ''' <summary>
    ''' Rebuilds the whole tree from the host's sorted exchanges. An exchange is listed only if its
    ''' contract type passes the filter, it is enabled, its market data type is not None and either
    ''' Contracts or Markets is checked. Clearing the request set here means historical expiry
    ''' detail is fetched again after any rebuild.
    ''' </summary>
    Private Sub InitExchanges()

        tvwContracts.Nodes.Clear()
        moExchangeContractHistoricalStrategyRequested.Clear()

        Me.Cursor = Cursors.AppStarting
        Me.Cursor = Cursors.Default

        Dim oNode As TreeNode = Nothing
        ' The search is trimmed and upper-cased, and contract IDs and descriptions are upper-cased
        ' before comparing, so matching ignores case.
        Dim strSearch As String = txtSearch.Text.Trim.ToUpper

        Dim oUserExchanges As List(Of UserExchange) = moHost.MasterUser.Exchanges.GetSortedList()
        For Each oUserExchange As UserExchange In oUserExchanges

            If moContractTypes.Contains(ContractType.All) OrElse moContractTypes.Contains(oUserExchange.Exchange.ContractType) Then
                If oUserExchange.Exchange.Enabled Then
                    If oUserExchange.MarketDataType <> MarketDataType.None Then
                        If rbContracts.Checked OrElse rbMarkets.Checked Then

                            Dim oExchangeNode As TreeNode = New TreeNode()
                            oExchangeNode.Text = oUserExchange.Exchange.Description
                            oExchangeNode.Tag = oUserExchange.Exchange


                            ' The exchange node goes into the tree first, so InitContracts adds
                            ' contract nodes to a node that is already attached.
                            AddNode(tvwContracts.Nodes, oExchangeNode)

                            ' get the exchange contracts (behind the scenes)
                            InitContracts(oExchangeNode, oUserExchange.Exchange.Contracts)


                            ' if we're searching, expand any exchanges with enabled/matching contracts
                            If Not String.IsNullOrEmpty(strSearch) Then
                                ' InitContracts adds only matching contracts, so an exchange node
                                ' with no children means nothing in it matched.
                                If oExchangeNode.Nodes.Count > 0 Then
                                    ' has contracts, expand the node (will display the matches)
                                    oExchangeNode.Expand()
                                Else
                                    ' no contracts, remove the node
                                    tvwContracts.Nodes.Remove(oExchangeNode)
                                End If
                            End If
                            ' Remembers the exchange that holds the default contract or, when
                            ' there is none, the default market, so that exchange is expanded
                            ' after the loop.
                            If moDefaultContract IsNot Nothing Then
                                If oUserExchange.Exchange.ExchangeID = moDefaultContract.Exchange.ExchangeID Then
                                    oNode = oExchangeNode
                                End If
                            Else
                                If moDefaultMarket IsNot Nothing AndAlso oUserExchange.Exchange.ExchangeID = moDefaultMarket.Exchange.ExchangeID Then
                                    oNode = oExchangeNode
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next

        If Not oNode Is Nothing Then
            oNode.Expand()
        End If

    End Sub

    ''' <summary>
    ''' Adds the enabled contracts of one exchange that match the search. With Markets checked, each
    ''' contract node gets a placeholder child so it can be expanded into markets later. Errors are
    ''' written to the trace and swallowed, leaving whatever nodes were already added.
    ''' </summary>
    Private Sub InitContracts(ByVal poExchangeNode As TreeNode, ByVal poContracts As ContractList)

        Dim oNode As TreeNode

        Try
            oNode = Nothing

            Dim strSearch As String = txtSearch.Text.Trim.ToUpper

            Dim oContracts As List(Of Contract) = poContracts.GetSortedList(True)
            If oContracts.Count > 0 Then
                For Each oContract As Contract In oContracts
                    If oContract.Enabled Then

                        ' assume this is one of the matching contracts;
                        ' if we were searching, check specifically for it
                        Dim isMatch As Boolean = False
                        ' An empty search takes everything. Otherwise the contract ID must start
                        ' with the search text or, for searches of three or more characters, the
                        ' description must contain it. For example, CL matches an ID of CLZ but is
                        ' too short to search descriptions. Like treats *, ?, # and [ in the
                        ' search text as pattern characters.
                        If String.IsNullOrEmpty(strSearch) Then
                            isMatch = True

                        ElseIf oContract.ContractID.ToUpper Like (strSearch & "*") Then
                            isMatch = True

                        Else
                            If (strSearch.Length > 2 AndAlso (oContract.Description.ToUpper Like ("*" & strSearch & "*"))) Then
                                isMatch = True
                            End If
                        End If

                        If isMatch Then
                            Dim oContractNode As TreeNode = New TreeNode()
                            ' The text joins the description, the localized contract type and the
                            ' ID in brackets; the tag holds the Contract for later casts.
                            oContractNode.Text = oContract.Description & " " & ResourceManager.GetResourceEnumString(oContract.ContractType) & " (" & oContract.ContractID & ")"
                            oContractNode.Tag = oContract
                            oContractNode.ForeColor = moContractColor

                            If rbMarkets.Checked Then
                                ' The placeholder child gives the node an expand glyph;
                                ' BeforeExpand removes it and requests the markets.
                                oContractNode.Nodes.Add("dummy")
                            End If

                            AddNode(poExchangeNode.Nodes, oContractNode)

                            If moDefaultContract IsNot Nothing Then
                                If oContract.Exchange.ExchangeID = moDefaultContract.Exchange.ExchangeID Then
                                    If oContract.ContractID = moDefaultContract.ContractID Then
                                        ' Selecting the default contract scrolls it into view;
                                        ' clearing the field stops any later contract from taking
                                        ' the selection.
                                        tvwContracts.SelectedNode = oContractNode
                                        tvwContracts.SelectedNode.EnsureVisible()
                                        moDefaultContract = Nothing
                                    End If
                                End If
                            Else
                                If moDefaultMarket IsNot Nothing Then
                                    If oContract.Exchange.ExchangeID = moDefaultMarket.Exchange.ExchangeID AndAlso oContract.ContractID = moDefaultMarket.Contract.ContractID Then
                                        ' The default market's contract node is expanded after the
                                        ' loop, which fires BeforeExpand and loads its markets so
                                        ' MarketListComplete can select the market.
                                        oNode = oContractNode
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If

            If Not oNode Is Nothing Then
                oNode.Expand()
            End If

        Catch ex As Exception
            Trace.WriteLine("frmContractPicker::InitContracts Error: " & ex.ToString, "Error")
        End Try

    End Sub

    ''' <summary>
    ''' Fills the selection list from the caller's defaults, skipping Nothing entries; a Nothing
    ''' list leaves it empty.
    ''' </summary>
    Private Sub SelectDefaultMarkets(ByVal phalDefault As List(Of Market))

        lstSelected.Items.Clear()

        If Not (phalDefault Is Nothing) Then
            For lngPtr As Integer = 0 To phalDefault.Count - 1
                Dim oMarket As Market = phalDefault(lngPtr)
                If Not (oMarket Is Nothing) Then
                    lstSelected.Items.Add(oMarket)
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Hiding rather than closing ends ShowDialog and keeps the controls readable by the Display
    ''' function.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles cmdCancel.Click
        mbOK = False
        Me.Hide()
    End Sub

    Private Sub cmdOK_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles cmdOK.Click
        mbOK = True
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Matches TreeNodeCollection.Add(TreeNode), which returns the new index, so that Add can be
    ''' bound as the delegate target.
    ''' </summary>
    Public Delegate Function AddNodeDelegate(ByVal poNode As TreeNode) As Integer
    ''' <summary>
    ''' Adds a node on the tree's thread. When called off the UI thread after the handle exists, the
    ''' add is queued with BeginInvoke and happens later; otherwise it runs at once.
    ''' </summary>
    Private Sub AddNode(ByVal poNodes As TreeNodeCollection, ByVal poNode As TreeNode)
        If Me.InvokeRequired AndAlso Me.IsHandleCreated Then
            Dim oParams() As Object = {poNode}
            Dim oDelegate As New AddNodeDelegate(AddressOf poNodes.Add)
            Me.tvwContracts.BeginInvoke(oDelegate, oParams)
        Else
            poNodes.Add(poNode)
        End If
    End Sub

    ''' <summary>
    ''' Linear search of one level by exact display text; it reuses strategy and expiry group nodes
    ''' and skips duplicate market nodes.
    ''' </summary>
    Private Function FindNode(ByVal poNodes As TreeNodeCollection, ByVal psNodeText As String) As TreeNode

        For Each oNode As TreeNode In poNodes
            If oNode.Text = psNodeText Then Return oNode
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Finds the top-level node tagged with this exact Exchange instance, comparing references
    ''' rather than values.
    ''' </summary>
    Private Function GetExchangeNode(ByVal poExchange As Exchange) As TreeNode

        For Each oNode As TreeNode In tvwContracts.Nodes
            If oNode.Tag Is poExchange Then Return oNode
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' A GetMarkets completion can arrive on another thread. Once the form has a handle, the tree
    ''' work is queued to the UI thread; otherwise it runs on the calling thread.
    ''' </summary>
    Private Sub OnMarketListComplete(ByVal e As MarketListEventArgs)
        If Me.IsHandleCreated Then
            BeginInvoke(New MarketListCompleteDelegate(AddressOf MarketListComplete), e.Markets)
        Else
            MarketListComplete(e.Markets)
        End If
    End Sub

    ''' <summary>
    ''' First stage of a historical contract expansion: when the outrights request completes, a
    ''' second outrights request is sent with True as its third argument, and its completion builds
    ''' the expiry groups.
    ''' </summary>
    Private Sub OnMarketListCompleteExpiries(ByVal e As MarketListEventArgs)
        e.Markets.Contract.GetMarkets(0,
                                      StrategyType.Outrights, True,
                                      AddressOf OnMarketListCompleteHistoricalExpiries,
                                      Nothing
                                )
    End Sub

    ''' <summary>
    ''' Hands the expiry builder the contract's list from its parameterless GetMarkets rather than
    ''' e.Markets, and marshals the same way as OnMarketListComplete.
    ''' </summary>
    Private Sub OnMarketListCompleteHistoricalExpiries(ByVal e As MarketListEventArgs)
        If Me.IsHandleCreated Then
            BeginInvoke(New MarketListCompleteDelegate(AddressOf MarketListCompleteHistoricalExpiries), e.Markets.Contract.GetMarkets())
        Else
            MarketListCompleteHistoricalExpiries(e.Markets.Contract.GetMarkets())
        End If
    End Sub

    ''' <summary>
    ''' Same marshalling for an expanded historical expiry node, again using the contract's
    ''' parameterless GetMarkets list.
    ''' </summary>
    Private Sub OnMarketListCompleteHistorical(ByVal e As MarketListEventArgs)
        If Me.IsHandleCreated Then
            BeginInvoke(New MarketListCompleteDelegate(AddressOf MarketListCompleteHistorical), e.Markets.Contract.GetMarkets())
        Else
            MarketListCompleteHistorical(e.Markets.Contract.GetMarkets())
        End If
    End Sub

    Public Delegate Sub MarketListCompleteDelegate(poMarketList As MarketList)

    ''' <summary>
    ''' Builds strategy groups under the expanding contract node. Disabled markets and filtered-out
    ''' strategies are skipped, each market goes under its strategy node, and option markets go one
    ''' level deeper under an expiry node. The pending flag is cleared at the end even for an empty
    ''' list, so the next expansion can send its request.
    ''' </summary>
    Private Sub MarketListComplete(poMarketList As MarketList)

        Me.Cursor = Cursors.Default

        If poMarketList.Count > 0 Then

            Dim alstMarkets As List(Of Market) = poMarketList.GetSortedList()

            If moExpandingNode IsNot Nothing Then

                Dim blnSelected As Boolean = False

                Dim oStrategyNode As TreeNode, oStrategyKey As String
                Dim oExpiryNode As TreeNode
                Dim oContractNode As TreeNode, oExpiryKey As String

                For Each oMarket As Market In alstMarkets

                    If Not oMarket.Enabled Then Continue For

                    If Not (moStrategyTypes.Contains(StrategyType.All) OrElse moStrategyTypes.Contains(oMarket.StrategyType)) Then Continue For

                    If oMarket.StrategyType = StrategyType.Outrights Then
                        oStrategyKey = ResourceManager.GetResourceString(Me.GetType(), "Outrights")
                    Else
                        ' Other strategies use the enum name split at capitals by AddSpaces,
                        ' giving readable group text that FindNode can match on later markets.
                        oStrategyKey = AddSpaces(oMarket.StrategyType.ToString)
                    End If
                    oStrategyNode = FindNode(moExpandingNode.Nodes, oStrategyKey)
                    If oStrategyNode Is Nothing Then

                        oStrategyNode = New TreeNode()
                        oStrategyNode.Text = oStrategyKey
                        oStrategyNode.Tag = oMarket.StrategyType
                        oStrategyNode.ForeColor = moStrategyColor
                        AddNode(moExpandingNode.Nodes, oStrategyNode)

                        If mbAddActiveMarket AndAlso oMarket.StrategyType = StrategyType.Outrights Then
                            Dim oActiveMarketNode As New TreeNode()
                            oActiveMarketNode.Text = "Active"
                            oActiveMarketNode.Tag = oMarket.Contract
                            oActiveMarketNode.ForeColor = moContractColor

                            AddNode(oStrategyNode.Nodes, oActiveMarketNode)
                        End If

                    End If

                    oContractNode = New TreeNode()
                    oContractNode.Text = oMarket.Description
                    oContractNode.Tag = oMarket
                    oContractNode.ForeColor = moMarketColor

                    If oMarket.Contract.ContractType = ContractType.Options Then

                        ' add expiry, if not already added
                        oExpiryKey = oMarket.ExpiryDateDisplay("{0:MMM yyyy}")
                        oExpiryNode = FindNode(oStrategyNode.Nodes, oExpiryKey)
                        If oExpiryNode Is Nothing Then

                            oExpiryNode = New TreeNode()
                            oExpiryNode.Text = oExpiryKey
                            oExpiryNode.Tag = oMarket.ExpiryDate
                            oExpiryNode.ForeColor = moExpiryColor

                            AddNode(oStrategyNode.Nodes, oExpiryNode)
                        End If
                        AddNode(oExpiryNode.Nodes, oContractNode)
                    Else
                        AddNode(oStrategyNode.Nodes, oContractNode)
                    End If

                    ' The first market whose ID equals the default is selected and the default is
                    ' cleared, so only one node is picked.
                    If Not (moDefaultMarket Is Nothing) Then
                        If oMarket.MarketID = moDefaultMarket.MarketID Then
                            tvwContracts.SelectedNode = oContractNode
                            tvwContracts.SelectedNode.EnsureVisible()
                            moDefaultMarket = Nothing
                            blnSelected = True
                        End If
                    End If
                Next

                ' Without a selection, the first child is scrolled into view so the newly loaded
                ' level can be seen.
                If Not blnSelected Then
                    If moExpandingNode.Nodes.Count > 0 Then
                        moExpandingNode.FirstNode.EnsureVisible()
                    End If
                End If

            End If

        End If


        mblnMarketListRequestPending = False

    End Sub

    ''' <summary>
    ''' Builds expiry groups for a historical contract node. Each outright market goes under a node
    ''' keyed by its expiry month and year, and that node is created only when the expanding node is
    ''' a contract node. When the expanding node is itself an expiry node, oExpiryNode stays Nothing
    ''' and nothing is added.
    ''' </summary>
    Private Sub MarketListCompleteHistoricalExpiries(ByVal poMarketList As MarketList)

        Me.Cursor = Cursors.Default

        If poMarketList.Count > 0 Then

            Dim alstMarkets As List(Of Market) = poMarketList.GetSortedList()

            If moExpandingNode IsNot Nothing Then

                Dim blnSelected As Boolean = False

                Dim oExpiryNode As TreeNode = Nothing

                Dim oMarketNode As TreeNode
                Dim oExpiryKey As String

                For Each oMarket As Market In alstMarkets
                    oMarketNode = New TreeNode
                    oMarketNode.Text = oMarket.Description
                    oMarketNode.Tag = oMarket
                    oMarketNode.ForeColor = moMarketColor

                    oExpiryKey = oMarket.ExpiryDateDisplay("{0:MMM yyyy}")
                    If Not mblnExpandingIsExpiryNode Then
                        oExpiryNode = FindNode(moExpandingNode.Nodes, oExpiryKey)
                        If mblnExpandingIsContractNode AndAlso oExpiryNode Is Nothing Then
                            oExpiryNode = New TreeNode()
                            oExpiryNode.Text = oExpiryKey
                            ' The tag holds the expiry value; BeforeExpand treats a numeric tag
                            ' above its threshold as an expiry node and passes it to GetMarkets.
                            oExpiryNode.Tag = oMarket.ExpiryDate
                            oExpiryNode.ForeColor = moExpiryColor

                            AddNode(moExpandingNode.Nodes, oExpiryNode)
                        End If
                    End If
                    ' Only outright markets are placed here, and a market whose text already sits
                    ' under the expiry node is skipped.
                    If oExpiryNode IsNot Nothing AndAlso FindNode(oExpiryNode.Nodes, oMarketNode.Text) Is Nothing AndAlso oMarket.StrategyType = StrategyType.Outrights Then
                        AddNode(oExpiryNode.Nodes, oMarketNode)
                    End If
                Next

                If Not blnSelected Then
                    If moExpandingNode.Nodes.Count > 0 Then
                        moExpandingNode.FirstNode.EnsureVisible()
                    End If
                End If

            End If

        End If


        mblnMarketListRequestPending = False

    End Sub

    ''' <summary>
    ''' Fills an expanded historical expiry node in two passes: outright markets first as direct
    ''' children, then every other market under a strategy node inside the expiry, so outrights come
    ''' before the strategy groups. Nothing is added unless moExpandingNode is an expiry node. The
    ''' duplicate checks compare market text only with the expiry node's direct children.
    ''' </summary>
    Private Sub MarketListCompleteHistorical(ByVal poMarketList As MarketList)

        Me.Cursor = Cursors.Default

        If poMarketList.Count > 0 Then

            Dim alstMarkets As List(Of Market) = poMarketList.GetSortedList()

            If moExpandingNode IsNot Nothing Then

                Dim blnSelected As Boolean = False

                Dim oStrategyNode As TreeNode, oStrategyKey As String
                Dim oExpiryNode As TreeNode = Nothing
                Dim oMarketNode As TreeNode
                Dim oExpiryKey As String

                For Each oMarket As Market In alstMarkets
                    If oMarket.StrategyType = StrategyType.Outrights Then
                        oMarketNode = New TreeNode
                        oMarketNode.Text = oMarket.Description
                        oMarketNode.Tag = oMarket
                        oMarketNode.ForeColor = moMarketColor

                        oExpiryKey = oMarket.ExpiryDateDisplay("{0:MMM yyyy}")
                        If mblnExpandingIsExpiryNode Then
                            oExpiryNode = moExpandingNode
                        End If
                        If oExpiryNode IsNot Nothing AndAlso FindNode(oExpiryNode.Nodes, oMarketNode.Text) Is Nothing Then
                            AddNode(oExpiryNode.Nodes, oMarketNode)
                        End If
                    End If
                Next

                For Each oMarket As Market In alstMarkets
                    If oMarket.StrategyType <> StrategyType.Outrights Then
                        oMarketNode = New TreeNode
                        oMarketNode.Text = oMarket.Description
                        oMarketNode.Tag = oMarket
                        oMarketNode.ForeColor = moMarketColor

                        oExpiryKey = oMarket.ExpiryDateDisplay("{0:MMM yyyy}")
                        If mblnExpandingIsExpiryNode Then
                            oExpiryNode = moExpandingNode
                        End If
                        If oExpiryNode IsNot Nothing AndAlso FindNode(oExpiryNode.Nodes, oMarketNode.Text) Is Nothing Then
                            oStrategyKey = AddSpaces(oMarket.StrategyType.ToString)
                            oStrategyNode = FindNode(oExpiryNode.Nodes, oStrategyKey)
                            If oStrategyNode Is Nothing Then

                                oStrategyNode = New TreeNode()
                                oStrategyNode.Text = oStrategyKey
                                oStrategyNode.Tag = oMarket.StrategyType
                                oStrategyNode.ForeColor = moStrategyColor
                                AddNode(oExpiryNode.Nodes, oStrategyNode)

                            End If
                            AddNode(oStrategyNode.Nodes, oMarketNode)
                        End If
                    End If
                Next

                If Not blnSelected Then
                    If moExpandingNode.Nodes.Count > 0 Then
                        moExpandingNode.FirstNode.EnsureVisible()
                    End If
                End If

            End If

        End If


        mblnMarketListRequestPending = False

    End Sub

    ''' <summary>
    ''' Marshals the contract's market list to the UI thread the same way as OnMarketListComplete.
    ''' </summary>
    Private Sub OnSelectContractMarketListComplete(ByVal e As MarketListEventArgs)
        If Me.IsHandleCreated Then
            BeginInvoke(New MarketListCompleteDelegate(AddressOf SelectContractMarketListComplete), e.Markets)
        Else
            SelectContractMarketListComplete(e.Markets)
        End If
    End Sub

    ''' <summary>
    ''' Adds the default pick for a contract to the selection list. For options it adds the first
    ''' outright option markets returned for expiry argument 0; otherwise it adds the single first
    ''' outright market. A Nothing or empty list adds nothing.
    ''' </summary>
    Private Sub SelectContractMarketListComplete(ByVal poMarketList As MarketList)

        Me.Cursor = Cursors.Default

        If Not poMarketList Is Nothing Then

            If poMarketList.Count > 0 Then

                If poMarketList.Contract.ContractType = ContractType.Options Then

                    Dim alstMarkets As ArrayList = poMarketList.GetFirstOptionMarkets(StrategyType.Outrights, 0)
                    For Each oMarket As Market In alstMarkets
                        SelectItem(oMarket)
                    Next

                Else

                    Dim oMarket As Market = poMarketList.GetFirstMarket(StrategyType.Outrights, "", True)
                    SelectItem(oMarket)

                End If

            End If

        End If


    End Sub

    ''' <summary>
    ''' Requests markets for every enabled, search-matching contract of an exchange; each completion
    ''' adds that contract's first outright markets to the list. The matching rules are the same as
    ''' in InitContracts.
    ''' </summary>
    Private Sub ProcessSelectExchangeContractList(ByVal poContractList As ContractList)

        Me.Cursor = Cursors.Default

        Dim strSearch As String = txtSearch.Text.Trim.ToUpper

        If Not (poContractList Is Nothing) Then
            For Each oContract As Contract In poContractList
                Dim blnEnabled As Boolean = oContract.Enabled

                Dim oUserExchange As UserExchange = moHost.MasterUser.Exchanges(oContract.Exchange.ExchangeID)
                If oUserExchange IsNot Nothing AndAlso oUserExchange.MarketDataType = MarketDataType.EnergyTradeServer AndAlso Not MarketUtil.IsEMiniContract(oContract.Description) Then
                    ' for ETS market data, only the E-mini contracts are listed;
                    ' any other contract is treated as disabled
                    blnEnabled = False
                End If

                If blnEnabled Then

                    ' assume this is one of the matching contracts;
                    ' if we were searching, check specifically for it
                    Dim isMatch As Boolean = False
                    If String.IsNullOrEmpty(strSearch) Then
                        isMatch = True

                    ElseIf oContract.ContractID.ToUpper Like (strSearch & "*") Then
                        isMatch = True

                    Else
                        If (strSearch.Length > 2 AndAlso (oContract.Description.ToUpper Like ("*" & strSearch & "*"))) Then
                            isMatch = True
                        End If
                    End If

                    If isMatch Then
                        ' Each contract sends its own asynchronous request, so items arrive in
                        ' completion order, not contract order.
                        oContract.GetMarkets(AddressOf OnSelectContractMarketListComplete, Nothing)
                    End If
                End If

            Next
        End If

    End Sub

    Private Sub cmdAdd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdAdd.Click
        AddSelectedMarketNode()
    End Sub

    Private Sub cmdRemove_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdRemove.Click
        RemoveSelectedItems()
    End Sub

    ''' <summary>
    ''' Decides whether expanding a node needs market data and sends at most one request at a time.
    ''' </summary>
    Private Sub tvwContracts_BeforeExpand(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles tvwContracts.BeforeExpand

        Dim blnIsContractNode As Boolean = False
        Dim blnIsExpiryNode As Boolean = False

        Dim blnRequestDetail As Boolean = False

        ' A single child named dummy is the placeholder from InitContracts or from a cancelled
        ' expansion; removing it means the detail must be fetched.
        If e.Node.GetNodeCount(False) = 1 Then
            If e.Node.FirstNode.Text = "dummy" Then
                e.Node.FirstNode.Remove()
                blnRequestDetail = True
            End If
        End If

        Dim year As Integer = 0
        ' In historical mode, a numeric tag above the threshold marks an expiry node, and the same
        ' integer is passed to GetMarkets as the first argument.
        If meDisplayMode = DisplayModeType.MarketHistorical Then
            If IsNumeric(e.Node.Tag) Then
                year = CType(e.Node.Tag, Integer)
                If year > 19000000 Then
                    blnIsExpiryNode = True
                End If
            End If

            If blnIsExpiryNode AndAlso e.Node.Parent IsNot Nothing AndAlso e.Node.Parent.Parent IsNot Nothing Then
                Dim exchange As String = e.Node.Parent.Parent.Text
                Dim ctrct As String = e.Node.Parent.Text
                Dim expiry As String = e.Node.Text
                ' The key joins the exchange text, contract text and expiry text with no
                ' separator. The set is cleared when the tree is rebuilt, so each expiry's detail
                ' is requested at most once per built tree.
                If Not moExchangeContractHistoricalStrategyRequested.Contains(exchange & ctrct & expiry) Then
                    blnRequestDetail = True
                End If
            End If
        End If

        ' Root exchange nodes never send a request. Any other node that gets here without being an
        ' expiry node is treated as a contract node.
        If blnRequestDetail AndAlso e.Node.Parent IsNot Nothing Then

            If Not blnIsExpiryNode Then
                blnIsContractNode = True
            End If

            ' While another request is outstanding, the expansion is cancelled. A contract node
            ' gets its placeholder back so the user can expand it again; an expiry node is retried
            ' next time because its key has not been recorded yet.
            If Not mblnMarketListRequestPending Then
                ' The state the completion handlers read is recorded before the request is sent.
                moExpandingNode = e.Node
                mblnExpandingIsContractNode = blnIsContractNode
                mblnExpandingIsExpiryNode = blnIsExpiryNode
                Me.Cursor = Cursors.AppStarting


                If meDisplayMode = DisplayModeType.MarketHistorical Then

                    If blnIsExpiryNode Then
                        Dim ctrct As Contract = TryCast(e.Node.Parent.Tag, Contract)
                        If ctrct IsNot Nothing Then
                            mblnMarketListRequestPending = True
                            ' The key is recorded before the request, so expanding the same expiry
                            ' again does not fetch it twice.
                            moExchangeContractHistoricalStrategyRequested.Add(e.Node.Parent.Parent.Text & e.Node.Parent.Text & e.Node.Text)
                            ctrct.GetMarkets(year, StrategyType.All, True, AddressOf OnMarketListCompleteHistorical, Nothing)
                        End If
                    Else
                        If TypeOf e.Node.Tag Is Contract Then
                            mblnMarketListRequestPending = True
                            ' In historical mode a contract node starts the two-stage expiry load
                            ' through OnMarketListCompleteExpiries.
                            DirectCast(e.Node.Tag, Contract).GetMarkets(0, StrategyType.Outrights, False, AddressOf OnMarketListCompleteExpiries, Nothing)
                        End If
                    End If

                Else
                    mblnMarketListRequestPending = True
                    ' Outside historical mode only contract nodes receive placeholders, so the tag
                    ' is a Contract here.
                    DirectCast(e.Node.Tag, Contract).GetMarkets(AddressOf OnMarketListComplete, Nothing)
                End If
            Else
                e.Cancel = True
                If blnIsContractNode Then e.Node.Nodes.Add("dummy")
            End If

        End If
    End Sub

    Private Sub lstSelected_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles lstSelected.DoubleClick
        RemoveSelectedItem()
    End Sub

    ''' <summary>
    ''' In single-pick modes, a double-click on a non-root node accepts it and hides the dialog only
    ''' when its tag suits the checked radio button: a Market with Markets checked, a Contract
    ''' otherwise. In list mode, a double-click on a leaf adds it to the selection instead.
    ''' </summary>
    Private Sub tvwContracts_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles tvwContracts.DoubleClick
        If tvwContracts.SelectedNode IsNot Nothing Then
            If meDisplayMode <> DisplayModeType.MarketList Then
                If tvwContracts.SelectedNode.Parent IsNot Nothing Then
                    'ok
                    If rbMarkets.Checked Then
                        If TypeOf tvwContracts.SelectedNode.Tag Is Market Then
                            mbOK = True
                            Me.Hide()
                        End If
                    Else
                        If TypeOf tvwContracts.SelectedNode.Tag Is Contract Then
                            mbOK = True
                            Me.Hide()
                        End If
                    End If
                End If
            Else
                If tvwContracts.SelectedNode.GetNodeCount(False) = 0 Then
                    'add tree node
                    AddSelectedMarketNode()
                End If
            End If
        End If
    End Sub

    Private Sub RemoveSelectedItem()
        If lstSelected.SelectedItem IsNot Nothing Then
            lstSelected.Items.Remove(lstSelected.SelectedItem)
        End If
    End Sub

    ''' <summary>
    ''' The selected items are copied first, because removing items while enumerating the live
    ''' SelectedItems would change the collection under the loop.
    ''' </summary>
    Private Sub RemoveSelectedItems()
        Dim hal As New ArrayList
        For Each o As Object In lstSelected.SelectedItems
            hal.Add(o)
        Next

        For Each o As Object In hal
            lstSelected.Items.Remove(o)
        Next

    End Sub

    ''' <summary>
    ''' Adds a market to the selection list without duplicates. Market callbacks can run on other
    ''' threads, so the method re-posts itself to the list's thread with BeginInvoke when needed.
    ''' </summary>
    Private Sub SelectItem(ByVal poMarket As Market)

        If lstSelected.InvokeRequired Then
            lstSelected.BeginInvoke(New Action(Of Market)(AddressOf SelectItem), poMarket)
            Return
        End If

        ' Contains uses the item's equality, so the same market arriving from two requests appears
        ' only once.
        If Not lstSelected.Items.Contains(poMarket) Then
            lstSelected.Items.Add(poMarket)
        End If

    End Sub

    ''' <summary>
    ''' Adds to the selection list according to the selected node's tag. A market is added directly.
    ''' A contract or an exchange goes through asynchronous market requests. A strategy node adds
    ''' its markets of that strategy, and an integer-tagged expiry node adds the first option
    ''' markets for its strategy and expiry. Exceptions are swallowed.
    ''' </summary>
    Private Sub AddSelectedMarketNode()

        ' Outside list mode the selection list is hidden, so nothing is added.
        If meDisplayMode <> DisplayModeType.MarketList Then Exit Sub

        Dim oContractList As ContractList
        If tvwContracts.SelectedNode Is Nothing Then Exit Sub

        Try

            If TypeOf tvwContracts.SelectedNode.Tag Is Market Then
                SelectItem(CType(tvwContracts.SelectedNode.Tag, Market))
            ElseIf TypeOf tvwContracts.SelectedNode.Tag Is Contract Then
                DirectCast(tvwContracts.SelectedNode.Tag, Contract).GetMarkets(AddressOf OnSelectContractMarketListComplete, Nothing)
            ElseIf TypeOf tvwContracts.SelectedNode.Tag Is Exchange Then
                oContractList = CType(tvwContracts.SelectedNode.Tag, Exchange).Contracts
                ProcessSelectExchangeContractList(oContractList)
            ElseIf TypeOf tvwContracts.SelectedNode.Tag Is StrategyType Then
                ' A strategy node's parent is the contract node built by MarketListComplete; the
                ' node itself travels as the request state and comes back as e.Tag.
                Dim oNode As TreeNode = tvwContracts.SelectedNode.Parent
                Dim oContract As Contract = DirectCast(oNode.Tag, Contract)
                oContract.GetMarkets(Sub(e As MarketListEventArgs)
                                         Dim estg As StrategyType = DirectCast(CType(e.Tag, TreeNode).Tag, StrategyType)

                                         Dim alstMarkets As ArrayList
                                         ' Options take the first option markets for this strategy
                                         ' with expiry argument 0; other contracts add every
                                         ' market of this strategy whose contract type equals the
                                         ' contract's.
                                         If (oContract.ContractType = ContractType.Options) Then
                                             alstMarkets = e.Markets.GetFirstOptionMarkets(estg, 0)
                                             For Each oMarket As Market In alstMarkets
                                                 SelectItem(oMarket)
                                             Next
                                         ElseIf (e.Markets IsNot Nothing) Then
                                             For Each mkt As Market In e.Markets
                                                 If (mkt.StrategyType.Equals(estg)) Then
                                                     If (mkt.ContractType.Equals(oContract.ContractType)) Then
                                                         SelectItem(mkt)
                                                     End If
                                                 End If
                                             Next
                                         End If
                                     End Sub, tvwContracts.SelectedNode)
            ElseIf TypeOf tvwContracts.SelectedNode.Tag Is Integer Then
                ' An Integer tag is read as an expiry node under a strategy node under a contract
                ' node, so the contract is two levels up and the strategy one level up.
                Dim oNode As TreeNode = tvwContracts.SelectedNode
                Dim oContract As Contract = DirectCast(oNode.Parent.Parent.Tag, Contract)
                oContract.GetMarkets(Sub(e As MarketListEventArgs)
                                         Dim oExpiryNode As TreeNode = CType(e.Tag, TreeNode)
                                         Dim estg As StrategyType = DirectCast(oExpiryNode.Parent.Tag, StrategyType)
                                         Dim intExpiry As Integer = DirectCast(oExpiryNode.Tag, Integer)
                                         Dim alstMarkets As ArrayList = e.Markets.GetFirstOptionMarkets(estg, intExpiry)
                                         For Each oMarket As Market In alstMarkets
                                             SelectItem(oMarket)
                                         Next
                                     End Sub, tvwContracts.SelectedNode)
            End If

        Catch Ex As Exception
            'do nothing
        End Try

    End Sub

    ''' <summary>
    ''' Puts a space before every character that equals its upper-case form, then trims the leading
    ''' one. CalendarSpread becomes Calendar Spread; digits count as well, so Fly2 becomes Fly 2,
    ''' and ABC becomes A B C.
    ''' </summary>
    Private Function AddSpaces(ByVal pstrText As String) As String
        Dim lngPtr As Integer
        Dim strOut As String = ""

        For lngPtr = 0 To pstrText.Length - 1
            If Char.ToUpper(pstrText.Chars(lngPtr)).CompareTo(pstrText.Chars(lngPtr)) = 0 Then
                strOut = strOut & " " & pstrText(lngPtr)
            Else
                strOut = strOut & pstrText(lngPtr)
            End If
        Next

        AddSpaces = Trim(strOut)
    End Function

	''' <summary>
	''' Localizes the fixed captions once from the constructor; the Display functions set the title
	''' and prompt on each call.
	''' </summary>
	Protected Sub initializeScreenText()

		cmdCancel.Text = ResourceManager.GetResourceString(Me.GetType(), "Cancel")
		cmdOK.Text = ResourceManager.GetResourceString(Me.GetType(), "OK")
		rbContracts.Text = ResourceManager.GetResourceString(Me.GetType(), "Contracts")
		rbSynthetics.Text = ResourceManager.GetResourceString(Me.GetType(), "Synthetics")
		rbMarkets.Text = ResourceManager.GetResourceString(Me.GetType(), "Markets")
		lblSearch.Text = ResourceManager.GetResourceString(Me.GetType(), "Search")

	End Sub

    ''' <summary>
    ''' Switching between Contracts and Markets rebuilds the tree, so contract nodes gain or lose
    ''' their placeholders; nothing happens while the form is hidden.
    ''' </summary>
    Private Sub rbContracts_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbContracts.CheckedChanged
        If Me.Visible Then
            tvwContracts.Nodes.Clear()
            InitExchanges()
        End If
    End Sub

    Private Sub rbSynthetics_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbSynthetics.CheckedChanged
        If Me.Visible Then
            tvwContracts.Nodes.Clear()
            InitExchanges()
        End If
    End Sub

    Private Sub rbMarkets_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbMarkets.CheckedChanged
        If Me.Visible Then
            tvwContracts.Nodes.Clear()
            InitExchanges()
        End If
    End Sub

    ''' <summary>
    ''' Explicit layout lays two 16-bit halves over one 32-bit integer: on little-endian Windows,
    ''' LoWord is the low half and HiWord the high half of LongValue. HiWord 120 with LoWord 1 gives
    ''' 120 * 65536 + 1 = 7864321.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit)> _
    Private Structure DWord
        <FieldOffset(0)> _
        Public LongValue As Integer

        <FieldOffset(0)> _
        Public LoWord As Short

        <FieldOffset(2)> _
        Public HiWord As Short
    End Structure

    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Long

    ''' <summary>
    ''' Forwards wheel turns over the search box to the tree as a WM_MOUSEWHEEL message, so the
    ''' results can be scrolled while typing.
    ''' </summary>
    Private Sub txtSearch_MouseWheel(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtSearch.MouseWheel
        Const WM_MOUSEWHEEL As Integer = &H20A

        Dim wParam As DWord
        ' In the WM_MOUSEWHEEL layout the high word carries the wheel delta and the low word
        ' carries the MK_ key-state flag of the pressed button.
        wParam.HiWord = CType(e.Delta, Short)

        Select Case e.Button
            Case Windows.Forms.MouseButtons.Left
                wParam.LoWord = 1
            Case Windows.Forms.MouseButtons.Middle
                wParam.LoWord = &H10
            Case Windows.Forms.MouseButtons.Right
                wParam.LoWord = 2
            Case Windows.Forms.MouseButtons.XButton1
                wParam.LoWord = &H20
            Case Windows.Forms.MouseButtons.XButton2
                wParam.LoWord = &H40
        End Select

        Dim lParam As DWord
        ' The pointer position goes in lParam, with y in the high word and x in the low word.
        lParam.HiWord = CType(e.Y, Short)
        lParam.LoWord = CType(e.X, Short)

        SendMessage(tvwContracts.Handle, WM_MOUSEWHEEL, wParam.LongValue, lParam.LongValue)
    End Sub

    Private Sub txtSearch_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtSearch.TextChanged
    End Sub

    ''' <summary>
    ''' Rebuilds the tree for the current search while painting is suspended; EndUpdate sits in
    ''' Finally so drawing resumes even if the rebuild throws. It is skipped while the form is
    ''' hidden.
    ''' </summary>
    Private Sub UpdateSearch()

        If Me.Visible Then

            Try
                tvwContracts.BeginUpdate()
                InitExchanges()
                ' Scrolls back to the top so the first result is visible.
                If tvwContracts.Nodes.Count > 0 Then tvwContracts.Nodes.Item(0).EnsureVisible()
            Catch ex As Exception
                Trace.WriteLine("frmContractPicker::UpdateSearch Error: " & ex.ToString, "Error")
            Finally
                tvwContracts.EndUpdate()
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Polls the search box instead of reacting to every keystroke: a rebuild happens only when the
    ''' text differs from the text last handled, so several keystrokes between ticks cause one
    ''' rebuild.
    ''' </summary>
    Private Sub tmrSearch_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrSearch.Tick
        If msLastSearch <> txtSearch.Text Then
            msLastSearch = txtSearch.Text
            UpdateSearch()
        End If
    End Sub

    ''' <summary>
    ''' Contract picks a contract, Market and MarketHistorical pick one market, and MarketList picks
    ''' several markets into lstSelected.
    ''' </summary>
    Private Enum DisplayModeType
        Contract
        MarketList
        Market
        MarketHistorical
    End Enum

End Class
