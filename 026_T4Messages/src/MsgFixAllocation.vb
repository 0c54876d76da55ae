' Holds an allocation message whose flat fields and three repeating lists of orders, executions
' and allocations are filled by ParseTag. BuildMessageBytes writes them out in the ICE version,
' and BuildMessageXML renders them as one element with a child per list entry. On send, each
' list's count tag is written before its entries, so the order of the AddTag calls defines the
' group layout. The nested classes Order, Exec and Alloc are field holders for the list entries.
Imports System.Xml
Imports FIXUtil

Public Class MsgFixAllocation
  Inherits MsgFIXBase

#Region "MESSAGE VARIABLES"

  Public AllocID As String
  Public AllocTransType As String
  Public Side As String
  Public Symbol As String
  Public SecurityType As String
  Public PutOrCall As String
  Public StrikePrice As String
  Public Shares As String
  Public AvgPx As String
  Public TradeDate As String
  Public TransactTime As String

  ''' <summary>
  ''' Repeating groups. Entries are created through GetActive when parsing, and are expected to be
  ''' added by the caller when sending.
  ''' </summary>
  Public Orders As GroupList(Of Order)
  Public Execs As GroupList(Of Exec)
  Public Allocs As GroupList(Of Alloc)

  Public DirectElectronicAccess As String
  Public TradingCapacity As String
  Public LiquidityProvision As String
  Public CommodityDerivIndicator As String
  Public InvestmentDecision As String
  Public ExecutionDecision As String
  Public ClientIDCode As String
  Public MiFIDID As String

#End Region 'MESSAGE VARIABLES

#Region "NEW and INIT"

  Public Sub New()
    MyBase.New(MessageType.FixAllocation, MessageCategory.Order)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.FixAllocation, MessageCategory.Order, piMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Clears the base and flat fields and creates new empty lists, so a reused instance does not
  ''' keep entries from an earlier fill.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    BaseInitMessageData()

    AllocID = ""
    AllocTransType = ""
    Side = ""
    Symbol = ""
    SecurityType = ""
    PutOrCall = ""
    StrikePrice = ""
    Shares = ""
    AvgPx = ""
    TradeDate = ""
    TransactTime = ""

    Me.Orders = New GroupList(Of Order)
    Me.Execs = New GroupList(Of Exec)
    Me.Allocs = New GroupList(Of Alloc)

    DirectElectronicAccess = ""
    TradingCapacity = ""
    LiquidityProvision = ""
    CommodityDerivIndicator = ""
    InvestmentDecision = ""
    ExecutionDecision = ""
    ClientIDCode = ""
    MiFIDID = ""
  End Sub

#End Region 'NEW and INIT

#Region "SEND"

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim oBuf As New System.Text.StringBuilder
    oBuf.Append(BaseBuildMessage)

    ' Only the ICE version adds allocation tags; any other version sends the base message alone.
    Select Case CType(Me.MessageVersion, FixMessageVersion)
      Case FixMessageVersion.ICE
        AddTag(oBuf, "70", Me.AllocID, False)
        AddTag(oBuf, "71", Me.AllocTransType, False)

        ' The count is written even when the list is empty, for example as "73" with value "0",
        ' while the entry loop is skipped.
        AddTag(oBuf, "73", CStr(Me.Orders.Count), False)
        If Me.Orders.Count > 0 Then
          For Each oOrder As Order In Me.Orders
            ' ClOrdID opens each order entry. OrderID is the only field in the entry passed True
            ' as AddTag's last argument.
            AddTag(oBuf, "11", oOrder.ClOrdID, False)
            AddTag(oBuf, "37", oOrder.OrderID, True)
            AddTag(oBuf, "109", oOrder.ClientID, False)
            AddTag(oBuf, "9139", oOrder.OriginatorUserID, False)
          Next
        End If

        ' Executions follow the same pattern: the count tag 124 comes first, then LastShares,
        ' ExecID and LastPx for each entry.
        AddTag(oBuf, "124", CStr(Me.Execs.Count), False)
        If Me.Execs.Count > 0 Then
          For Each x As Exec In Me.Execs
            AddTag(oBuf, "32", x.LastShares, False)
            AddTag(oBuf, "17", x.ExecID, False)
            AddTag(oBuf, "31", x.LastPx, False)
          Next
        End If

        ' Flat instrument and trade fields sit between the execution and allocation groups; the
        ' order of the tags here is the order they are written.
        AddTag(oBuf, "54", Me.Side, False)
        AddTag(oBuf, "55", Me.Symbol, False)
        AddTag(oBuf, "167", Me.SecurityType, True)
        AddTag(oBuf, "201", Me.PutOrCall, True)
        AddTag(oBuf, "202", Me.StrikePrice, True)
        AddTag(oBuf, "53", Me.Shares, False)
        AddTag(oBuf, "6", Me.AvgPx, False)
        AddTag(oBuf, "75", Me.TradeDate, False)
        AddTag(oBuf, "60", Me.TransactTime, True)

        AddTag(oBuf, "9700", Me.DirectElectronicAccess, True)
        AddTag(oBuf, "9701", Me.TradingCapacity, True)
        AddTag(oBuf, "9702", Me.LiquidityProvision, True)
        AddTag(oBuf, "9703", Me.CommodityDerivIndicator, True)
        AddTag(oBuf, "9704", Me.InvestmentDecision, True)
        AddTag(oBuf, "9705", Me.ExecutionDecision, True)
        AddTag(oBuf, "9706", Me.ClientIDCode, True)
        AddTag(oBuf, "9707", Me.MiFIDID, True)

        ' The allocation group comes last: tag 78 holds the count, and each entry is an account
        ' plus its share quantity.
        AddTag(oBuf, "78", CStr(Me.Allocs.Count), False)
        If Me.Allocs.Count > 0 Then
          For Each oAlloc As Alloc In Me.Allocs
            AddTag(oBuf, "79", oAlloc.AllocAccount, False)
            AddTag(oBuf, "80", oAlloc.AllocShares, False)
          Next
        End If
    End Select
    Return Text.Encoding.ASCII.GetBytes(oBuf.ToString)
  End Function

#End Region 'SEND

#Region "RECEIVE"

  Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
    ' The base class sees each tag first, so tags it handles are never assigned to fields here.
    If MyBase.ParseTag(piTag, psValue) Then Return True
    Select Case piTag
      Case 70 : Me.AllocID = psValue
      Case 71 : Me.AllocTransType = psValue
      ' Count tags 73, 124 and 78 are accepted but ignored; list sizes come from the entries
      ' GetActive returns.
      Case 73  'NoOrders

      Case 54 : Me.Side = psValue
      Case 55 : Me.Symbol = psValue
      Case 167 : Me.SecurityType = psValue
      Case 201 : Me.PutOrCall = psValue
      Case 202 : Me.StrikePrice = psValue
      Case 53 : Me.Shares = psValue
      Case 6 : Me.AvgPx = psValue
      Case 75 : Me.TradeDate = psValue
      Case 60 : Me.TransactTime = psValue
      ' GetActive receives the tag number and returns the order entry that this value belongs to.
      Case 11 : Me.Orders.GetActive(piTag).ClOrdID = psValue
      Case 37 : Me.Orders.GetActive(piTag).OrderID = psValue
      Case 66 : Me.Orders.GetActive(piTag).ListID = psValue
      Case 109 : Me.Orders.GetActive(piTag).ClientID = psValue
      Case 9139 : Me.Orders.GetActive(piTag).OriginatorUserID = psValue

      ' Execution tags 32, 17 and 31 fill the execution returned by GetActive in the same way.
      Case 124 'NoExecs
      Case 32 : Me.Execs.GetActive(piTag).LastShares = psValue
      Case 17 : Me.Execs.GetActive(piTag).ExecID = psValue
      Case 31 : Me.Execs.GetActive(piTag).LastPx = psValue


      Case 78 'NoAlloc
      Case 79 : Me.Allocs.GetActive(piTag).AllocAccount = psValue
      Case 80 : Me.Allocs.GetActive(piTag).AllocShares = psValue

      Case 9700 : Me.DirectElectronicAccess = psValue
      Case 9701 : Me.TradingCapacity = psValue
      Case 9702 : Me.LiquidityProvision = psValue
      Case 9703 : Me.CommodityDerivIndicator = psValue
      Case 9704 : Me.InvestmentDecision = psValue
      Case 9705 : Me.ExecutionDecision = psValue
      Case 9706 : Me.ClientIDCode = psValue
      Case 9707 : Me.MiFIDID = psValue

      ' Any tag not matched here or in the base class returns False.
      Case Else : Return False
    End Select

    Return True
  End Function

#End Region 'RECEIVE

#Region "XML"

  ''' <summary>
  ''' Builds the XML view: flat fields become root attributes, and each list entry becomes a child
  ''' element named Order, Exec or Alloc.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    ' Root element
    Dim oDoc As New XmlDocument
    Dim oRootNode As XmlNode = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    oDoc.AppendChild(oRootNode)
    SaveBaseAttributes(oRootNode)

    ' Message variables
    XMLUtil.SaveAttribute(oRootNode, "AllocID", Me.AllocID, False)
    XMLUtil.SaveAttribute(oRootNode, "AllocTransType", Me.AllocTransType, False)

    XMLUtil.SaveAttribute(oRootNode, "Side", Me.Side, False)
    XMLUtil.SaveAttribute(oRootNode, "Symbol", Me.Symbol, False)
    XMLUtil.SaveAttribute(oRootNode, "SecurityType", Me.SecurityType, False)
    XMLUtil.SaveAttribute(oRootNode, "PutOrCall", Me.PutOrCall, False)
    XMLUtil.SaveAttribute(oRootNode, "StrikePrice", Me.StrikePrice, False)
    XMLUtil.SaveAttribute(oRootNode, "Shares", Me.Shares, False)
    XMLUtil.SaveAttribute(oRootNode, "AvgPx", Me.AvgPx, False)
    XMLUtil.SaveAttribute(oRootNode, "TradeDate", Me.TradeDate, False)
    XMLUtil.SaveAttribute(oRootNode, "TransactTime", Me.TransactTime, False)

    XMLUtil.SaveAttribute(oRootNode, "DirectElectronicAccess", Me.DirectElectronicAccess, False)
    XMLUtil.SaveAttribute(oRootNode, "TradingCapacity", Me.TradingCapacity, False)
    XMLUtil.SaveAttribute(oRootNode, "LiquidityProvision", Me.LiquidityProvision, False)
    XMLUtil.SaveAttribute(oRootNode, "CommodityDerivIndicator", Me.CommodityDerivIndicator, False)
    XMLUtil.SaveAttribute(oRootNode, "InvestmentDecision", Me.InvestmentDecision, False)
    XMLUtil.SaveAttribute(oRootNode, "ExecutionDecision", Me.ExecutionDecision, False)
    XMLUtil.SaveAttribute(oRootNode, "ClientIDCode", Me.ClientIDCode, False)
    XMLUtil.SaveAttribute(oRootNode, "MiFIDID", Me.MiFIDID, False)

    For Each oOrder As Order In Me.Orders
      ' AppendChild returns the node it added, so oOrderNode is the new child element already
      ' attached under the root.
      Dim oOrderNode As XmlNode = oRootNode.AppendChild(oDoc.CreateNode(XmlNodeType.Element, "Order", ""))
      XMLUtil.SaveAttribute(oOrderNode, "ClOrdID", oOrder.ClOrdID, False)
      XMLUtil.SaveAttribute(oOrderNode, "OrderID", oOrder.OrderID, False)
      XMLUtil.SaveAttribute(oOrderNode, "ListID", oOrder.ListID, False)
      XMLUtil.SaveAttribute(oOrderNode, "ClientID", oOrder.ClientID, False)
      XMLUtil.SaveAttribute(oOrderNode, "OriginatorUserID", oOrder.OriginatorUserID, False)
    Next

    For Each x As Exec In Me.Execs
      Dim oExecNode As XmlNode = oRootNode.AppendChild(oDoc.CreateNode(XmlNodeType.Element, "Exec", ""))
      XMLUtil.SaveAttribute(oExecNode, "LastShares", x.LastShares, False)
      XMLUtil.SaveAttribute(oExecNode, "ExecID", x.ExecID, False)
      XMLUtil.SaveAttribute(oExecNode, "LastPx", x.LastPx, False)
    Next

    For Each oAlloc As Alloc In Me.Allocs
      Dim oAllocNode As XmlNode = oRootNode.AppendChild(oDoc.CreateNode(XmlNodeType.Element, "Alloc", ""))
      XMLUtil.SaveAttribute(oAllocNode, "AllocAccount", oAlloc.AllocAccount, False)
      XMLUtil.SaveAttribute(oAllocNode, "AllocShares", oAlloc.AllocShares, False)
    Next

    Return oRootNode.OuterXml
  End Function

#End Region 'XML

#Region "SUBCLASSES"

  ''' <summary>
  ''' Order entry fields start as Nothing, because only the message's own fields are initialized in
  ''' InitMessageData.
  ''' </summary>
  Public Class Order
    Public ClOrdID As String
    Public OrderID As String
    Public ListID As String
    Public ClientID As String
    Public OriginatorUserID As String
  End Class

  ''' <summary>
  ''' Execution entry; its LastShares, ExecID and LastPx are written in that order both on the wire
  ''' and in the XML.
  ''' </summary>
  Public Class Exec
    Public LastShares As String
    Public ExecID As String
    Public LastPx As String
  End Class

  ''' <summary>
  ''' Allocation entry holding an account and its share quantity, both as raw strings.
  ''' </summary>
  Public Class Alloc
    Public AllocAccount As String
    Public AllocShares As String
  End Class

#End Region 'SUBCLASSES

End Class
