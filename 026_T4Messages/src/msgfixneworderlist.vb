' Represents a FIX new-order-list message: list-level header fields plus a repeating group of
' MsgFIXNewOrder entries held in Orders, each of which can carry its own Allocs group. ParseTag is
' fed one tag and value at a time. It lets the base class claim its tags first, stores list fields
' directly, and sends per-order and per-allocation fields to the active entry returned by
' GetActive. BuildMessageBytes turns the same data back into ASCII tag text, and BuildMessageXML
' flattens it into attributes of one XML element. InitMessageData must run before any of these,
' because it creates the Orders list they all use.
Imports T4.Core
Imports T4.FIX
Imports T4.FIX.FIXUtil
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Xml

''' <summary>
''' Every list field is kept as raw tag text with no numeric conversion, so a count such as
''' TotNoOrders holds "3" rather than 3.
''' </summary>
Public Class MsgFIXNewOrderList
    Inherits MsgFIXBase


#Region " Members "
    Public ListID As String
    Public BidType As String
    ''' <summary>
    ''' Filled from the NoOrders tag when parsing and only reported in XML. BuildMessageBytes writes
    ''' Orders.Count instead, so this value never reaches the outgoing bytes.
    ''' </summary>
    Public TotNoOrders As String
    Public ListExecInstType As String
    Public ListExecInst As String
    Public ContingencyType As String
    Public ManualOrderIndicator As String
    Public Text As String

    ''' <summary>
    ''' Holds one MsgFIXNewOrder per repeating-group entry. Entries are obtained while parsing
    ''' through GetActive rather than added here directly.
    ''' </summary>
    Public Orders As GroupList(Of MsgFIXNewOrder)
#End Region

#Region " Construction "
    Public Sub New()
        ' Builds an empty outgoing list message of the order category, to be filled field by field
        ' before building.
        MyBase.New(MessageType.FIXNewOrderList, MessageCategory.Order)
    End Sub

    ''' <summary>
    ''' Takes a message version and raw bytes, both handed to the base class. The version later
    ''' selects the branch in BuildMessageBytes.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.FIXNewOrderList, MessageCategory.Order, piMessageVersion, pbData)
    End Sub
#End Region

#Region " Initialisation "
    Protected Overrides Sub InitMessageData()
        ' Base fields are reset before this class's own, so the two sets start from a consistent
        ' empty state.
        BaseInitMessageData()
        ' List fields start as empty strings rather than Nothing, so the tag and XML builders
        ' always receive a string from them.
        ListID = ""
        BidType = ""
        TotNoOrders = ""
        ListExecInstType = ""
        ListExecInst = ""
        ContingencyType = ""
        ManualOrderIndicator = ""
        Text = ""

        ' A fresh list replaces any earlier one, discarding orders left over from a previous use
        ' of the object.
        Orders = New GroupList(Of MsgFIXNewOrder)
    End Sub
#End Region

#Region " Message Building "
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim lsMessage As New StringBuilder

        ' Base fields always come first, so the list header and the order group follow them in the
        ' output.
        lsMessage.Append(BaseBuildMessage)

        ' Only the DALLEDEX message version writes a list body. Any other version sends just the
        ' base fields.
        Select Case CType(Me.MessageVersion, FIXUtil.FixMessageVersion)

            ' Only the T4 version adds the list header and orders; for any other version the
            ' Select matches nothing and the bytes hold only the base fields.
            Case FixMessageVersion.T4
                'Header
                AddTag(lsMessage, FixTag.ListID, ListID)
                ' ListID and ContingencyType are added without the trailing True argument, unlike
                ' the other header tags that follow.
                AddTag(lsMessage, FixTag.ContingencyType, ContingencyType)
                AddTag(lsMessage, FixTag.BidType, BidType, True)
                AddTag(lsMessage, FixTag.ListExecInstType, ListExecInstType, True)
                AddTag(lsMessage, FixTag.ListExecInst, ListExecInst, True)
                AddTag(lsMessage, FixTag.ManualOrderIndicator, ManualOrderIndicator, True)
                AddTag(lsMessage, FixTag.Text, Text, True)

                'Orders
                If Orders.Count > 0 Then
                    ' The count written is the live size of Orders. For example, with three orders
                    ' this writes NoOrders as 3, followed by three blocks, each starting with
                    ' ClOrdID.
                    AddTag(lsMessage, FixTag.NoOrders, Orders.Count)
                    For Each loOrder In Orders
                        ' ClOrdID comes first in each block because, in FIX repeating groups, the
                        ' first field of an entry marks where that entry begins.
                        AddTag(lsMessage, FixTag.ClOrdID, loOrder.ClOrdID)
                        AddTag(lsMessage, FixTag.Account, loOrder.Account)
                        AddTag(lsMessage, FixTag.Side, loOrder.Side)
                        AddTag(lsMessage, FixTag.OrderQty, loOrder.OrderQty)
                        AddTag(lsMessage, FixTag.SecurityID, loOrder.SecurityID)
                        AddTag(lsMessage, FixTag.Symbol, loOrder.Symbol)
                        AddTag(lsMessage, FixTag.SecurityExchange, loOrder.SecurityExchange)
                        AddTag(lsMessage, FixTag.SecurityType, loOrder.SecurityType, True)
                        AddTag(lsMessage, FixTag.SecurityDesc, loOrder.SecurityDesc, True)
                        AddTag(lsMessage, FixTag.PutOrCall, loOrder.PutOrCall, True)
                        AddTag(lsMessage, FixTag.StrikePrice, loOrder.StrikePrice, True)
                        AddTag(lsMessage, FixTag.MaturityMonthYear, loOrder.MaturityMonthYear, True)
                        AddTag(lsMessage, FixTag.MinQty, loOrder.MinQty, True)
                        AddTag(lsMessage, FixTag.MaxShow, loOrder.MaxShow, True)
                        AddTag(lsMessage, FixTag.OrdType, loOrder.OrdType)
                        AddTag(lsMessage, FixTag.Price, loOrder.Price, True)
                        AddTag(lsMessage, FixTag.StopPx, loOrder.StopPx, True)
                        AddTag(lsMessage, FixTag.TimeInForce, loOrder.TimeInForce)
                        AddTag(lsMessage, FixTag.HandlInst, loOrder.HandlInst, True)
                        AddTag(lsMessage, FixTag.TransactTime, loOrder.TransactTime, True)
                        AddTag(lsMessage, FixTag.OpenClose, loOrder.OpenClose, True)
                        AddTag(lsMessage, FixTag.CustomerOrFirm, loOrder.CustomerOrFirm, True)
                        AddTag(lsMessage, FixTag.TrailingDelta, loOrder.TrailingDelta, True)
                        AddTag(lsMessage, FixTag.TriggerPrice, loOrder.TriggerPrice, True)
                        AddTag(lsMessage, FixTag.ActivationType, loOrder.ActivationType, True)
                        AddTag(lsMessage, FixTag.ActivationValue, loOrder.ActivationValue, True)
                        AddTag(lsMessage, FixTag.TriggerStop, loOrder.TriggerStop, True)
                        ' Some order fields that ParseTag reads and XML saves are not written
                        ' here, including ClientID, the OnBehalfOf fields, the clearing fields and
                        ' the order's Allocs.
                        AddTag(lsMessage, FixTag.TriggerStopTrail, loOrder.TriggerStopTrail, True)
                    Next
                End If

        End Select
        ' ASCII encoding replaces any character outside 7-bit ASCII in a field value with '?'.
        Return System.Text.Encoding.ASCII.GetBytes(lsMessage.ToString)
    End Function
#End Region

#Region " Parser "
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
        ' A tag the base class accepts is not examined again, so a tag number handled there never
        ' reaches the cases below.
        If MyBase.ParseTag(piTag, psValue) Then Return True

        Select Case piTag
            Case FixTag.ListID
                ListID = psValue
            Case FixTag.BidType
                BidType = psValue
            Case FixTag.ListExecInstType
                ListExecInstType = psValue
            Case FixTag.ListExecInst
                ListExecInst = psValue
            Case FixTag.ContingencyType
                ContingencyType = psValue
            Case FixTag.ManualOrderIndicator
                ManualOrderIndicator = psValue
            Case FixTag.Text
                Text = psValue
            Case FixTag.NoOrders
                ' The NoOrders value is only stored as text. Order entries are not pre-created
                ' from it; they come into being as their fields arrive through GetActive.
                TotNoOrders = psValue
            Case FixTag.ClOrdID
                ' The tag number itself is passed to GetActive, so the choice of which order
                ' receives the value rests with GroupList rather than with this method.
                Orders.GetActive(piTag).ClOrdID = psValue
            Case FixTag.ClientID
                Orders.GetActive(piTag).ClientID = psValue
            Case FixTag.OnBehalfOfCompID
                Orders.GetActive(piTag).OnBehalfOfCompID = psValue
            Case FixTag.OnBehalfOfSubID
                Orders.GetActive(piTag).OnBehalfOfSubID = psValue
            Case FixTag.OnBehalfOfLocationID
                Orders.GetActive(piTag).OnBehalfOfLocationID = psValue
            Case FixTag.OriginatorUserId
                Orders.GetActive(piTag).OriginatorUserId = psValue
            Case FixTag.Account
                Orders.GetActive(piTag).Account = psValue
            Case FixTag.Side
                Orders.GetActive(piTag).Side = psValue
            Case FixTag.OrderQty
                Orders.GetActive(piTag).OrderQty = psValue
            Case FixTag.SecurityID
                Orders.GetActive(piTag).SecurityID = psValue
            Case FixTag.Symbol
                Orders.GetActive(piTag).Symbol = psValue
            Case FixTag.SecurityExchange
                Orders.GetActive(piTag).SecurityExchange = psValue
            Case FixTag.SecurityType
                Orders.GetActive(piTag).SecurityType = psValue
            Case FixTag.SecurityDesc
                Orders.GetActive(piTag).SecurityDesc = psValue
            Case FixTag.PutOrCall
                Orders.GetActive(piTag).PutOrCall = psValue
            Case FixTag.StrikePrice
                Orders.GetActive(piTag).StrikePrice = psValue
            Case FixTag.CustOrderHandlingInst
                Orders.GetActive(piTag).CustOrderHandlingInst = psValue
            Case FixTag.MaturityMonthYear
                Orders.GetActive(piTag).MaturityMonthYear = psValue
            Case FixTag.MinQty
                Orders.GetActive(piTag).MinQty = psValue
            Case FixTag.MaxShow
                Orders.GetActive(piTag).MaxShow = psValue
            Case FixTag.OrdType
                Orders.GetActive(piTag).OrdType = psValue
            Case FixTag.Price
                Orders.GetActive(piTag).Price = psValue
            Case FixTag.StopPx
                Orders.GetActive(piTag).StopPx = psValue
            Case FixTag.TimeInForce
                Orders.GetActive(piTag).TimeInForce = psValue
            Case FixTag.HandlInst
                Orders.GetActive(piTag).HandlInst = psValue
            Case FixTag.TransactTime
                Orders.GetActive(piTag).TransactTime = psValue
            Case FixTag.OpenClose
                Orders.GetActive(piTag).OpenClose = psValue
            Case FixTag.CustomerOrFirm
                Orders.GetActive(piTag).CustomerOrFirm = psValue
            Case FixTag.TrailingDelta
                Orders.GetActive(piTag).TrailingDelta = psValue
            Case FixTag.TriggerPrice
                Orders.GetActive(piTag).TriggerPrice = psValue
            Case FixTag.ActivationType
                Orders.GetActive(piTag).ActivationType = psValue
            Case FixTag.ActivationValue
                Orders.GetActive(piTag).ActivationValue = psValue
            Case FixTag.TriggerStop
                Orders.GetActive(piTag).TriggerStop = psValue
            Case FixTag.TriggerStopTrail
                Orders.GetActive(piTag).TriggerStopTrail = psValue
            Case FixTag.ClearingAccount
                Orders.GetActive(piTag).ClearingAccount = psValue
            Case FixTag.ClearingFirm
                Orders.GetActive(piTag).ClearingFirm = psValue
            Case FixTag.MemoField
                Orders.GetActive(piTag).MemoField = psValue
            Case FixTag.AccountCode
                Orders.GetActive(piTag).AccountCode = psValue
            Case FixTag.CtiCode
                Orders.GetActive(piTag).CtiCode = psValue
            Case FixTag.CustomerAccountRefId
                Orders.GetActive(piTag).CustomerAccountRefId = psValue
            Case FixTag.NumberOfAllocs
                ' The NumberOfAllocs value is dropped. Only GetActive is called, so the active
                ' order is resolved for this tag before its allocation fields arrive.
                Orders.GetActive(piTag)
            Case FixTag.AllocHandlInst
                ' Allocation values are trimmed before storing, whereas order-level and list-level
                ' values are stored exactly as received.
                Orders.GetActive(piTag).Allocs.GetActive(piTag).AllocHandlInst = Trim(psValue)
            Case FixTag.GiveUpClearingFirm
                Orders.GetActive(piTag).Allocs.GetActive(piTag).GiveUpClearingFirm = Trim(psValue)
            Case FixTag.AllocAccount
                Orders.GetActive(piTag).Allocs.GetActive(piTag).AllocAccount = Trim(psValue)
            Case FixTag.AllocQty
                Orders.GetActive(piTag).Allocs.GetActive(piTag).AllocQty = Trim(psValue)
            ' ListSeqNo and TotNoOrders have empty cases. They fall through to Return True, so
            ' their values are discarded while the tag still counts as handled. The TotNoOrders
            ' field is set only from NoOrders.
            Case FixTag.ListSeqNo
            Case FixTag.TotNoOrders

            Case Else
                ' Returning False tells the caller that neither this class nor the base recognised
                ' the tag.
                Return False

        End Select
        Return True
    End Function
#End Region

#Region " Message XML "
    Protected Overrides Function BuildMessageXML() As String
        Dim loDoc As New XmlDocument
        ' The element is named from MessageType.ToString, and every value becomes an attribute of
        ' it rather than a child element.
        Dim loMessageNode As XmlNode = loDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        loDoc.AppendChild(loMessageNode)

        SaveBaseAttributes(loMessageNode)

        ' List-level attributes are saved unconditionally, including TotNoOrders as parsed, even
        ' when it differs from Orders.Count.
        XMLUtil.SaveAttribute(loMessageNode, "ListID", ListID)
        XMLUtil.SaveAttribute(loMessageNode, "BidType", BidType)
        XMLUtil.SaveAttribute(loMessageNode, "TotNoOrders", TotNoOrders)
        XMLUtil.SaveAttribute(loMessageNode, "ListExecInstType", ListExecInstType)
        XMLUtil.SaveAttribute(loMessageNode, "ListExecInst", ListExecInst)
        XMLUtil.SaveAttribute(loMessageNode, "ContingencyType", ContingencyType)
        XMLUtil.SaveAttribute(loMessageNode, "ManualOrderIndicator", ManualOrderIndicator)
        XMLUtil.SaveAttribute(loMessageNode, "Text", Text)

        ' Each order saves its fields to the same message node under the same attribute names. No
        ' per-order element is created, and nothing is added when Orders is empty.
        For Each loOrder In Orders
            XMLUtil.SaveAttribute(loMessageNode, "ClOrdID", loOrder.ClOrdID)
            XMLUtil.SaveAttribute(loMessageNode, "Account", loOrder.Account)
            XMLUtil.SaveAttribute(loMessageNode, "ClientID", loOrder.ClientID)
            XMLUtil.SaveAttribute(loMessageNode, "OnBehalfOfCompID", loOrder.OnBehalfOfCompID)
            XMLUtil.SaveAttribute(loMessageNode, "OnBehalfOfSubID", loOrder.OnBehalfOfSubID)
            XMLUtil.SaveAttribute(loMessageNode, "OnBehalfOfLocationID", loOrder.OnBehalfOfLocationID)
            XMLUtil.SaveAttribute(loMessageNode, "OriginatorUserId", loOrder.OriginatorUserId)
            XMLUtil.SaveAttribute(loMessageNode, "Side", loOrder.Side)
            XMLUtil.SaveAttribute(loMessageNode, "OrderQty", loOrder.OrderQty)
            XMLUtil.SaveAttribute(loMessageNode, "SecurityID", loOrder.SecurityID)
            XMLUtil.SaveAttribute(loMessageNode, "Symbol", loOrder.Symbol)
            XMLUtil.SaveAttribute(loMessageNode, "SecurityExchange", loOrder.SecurityExchange)
            XMLUtil.SaveAttribute(loMessageNode, "SecurityType", loOrder.SecurityType)
            XMLUtil.SaveAttribute(loMessageNode, "SecurityDesc", loOrder.SecurityDesc)
            XMLUtil.SaveAttribute(loMessageNode, "PutOrCall", loOrder.PutOrCall)
            XMLUtil.SaveAttribute(loMessageNode, "StrikePrice", loOrder.StrikePrice)
            XMLUtil.SaveAttribute(loMessageNode, "CustOrderHandlingInst", loOrder.CustOrderHandlingInst)
            XMLUtil.SaveAttribute(loMessageNode, "MaturityMonthYear", loOrder.MaturityMonthYear)
            XMLUtil.SaveAttribute(loMessageNode, "MinQty", loOrder.MinQty)
            XMLUtil.SaveAttribute(loMessageNode, "MaxShow", loOrder.MaxShow)
            XMLUtil.SaveAttribute(loMessageNode, "OrdType", loOrder.OrdType)
            XMLUtil.SaveAttribute(loMessageNode, "Price", loOrder.Price)
            XMLUtil.SaveAttribute(loMessageNode, "StopPx", loOrder.StopPx)
            XMLUtil.SaveAttribute(loMessageNode, "TimeInForce", loOrder.TimeInForce)
            XMLUtil.SaveAttribute(loMessageNode, "HandlInst", loOrder.HandlInst)
            XMLUtil.SaveAttribute(loMessageNode, "TransactTime", loOrder.TransactTime)
            XMLUtil.SaveAttribute(loMessageNode, "OpenClose", loOrder.OpenClose)
            XMLUtil.SaveAttribute(loMessageNode, "CustomerOrFirm", loOrder.CustomerOrFirm)
            XMLUtil.SaveAttribute(loMessageNode, "TrailingDelta", loOrder.TrailingDelta)
            XMLUtil.SaveAttribute(loMessageNode, "TriggerPrice", loOrder.TriggerPrice)
            XMLUtil.SaveAttribute(loMessageNode, "TriggerStop", loOrder.TriggerStop)
            XMLUtil.SaveAttribute(loMessageNode, "TriggerStopTrail", loOrder.TriggerStopTrail)
            XMLUtil.SaveAttribute(loMessageNode, "ActivationType", loOrder.ActivationType)
            XMLUtil.SaveAttribute(loMessageNode, "ActivationValue", loOrder.ActivationValue)
            XMLUtil.SaveAttribute(loMessageNode, "ClearingAccount", loOrder.ClearingAccount)
            XMLUtil.SaveAttribute(loMessageNode, "ClearingFirm", loOrder.ClearingFirm)
            XMLUtil.SaveAttribute(loMessageNode, "MemoField", loOrder.MemoField)
            XMLUtil.SaveAttribute(loMessageNode, "AccountCode", loOrder.AccountCode)
            XMLUtil.SaveAttribute(loMessageNode, "CtiCode", loOrder.CtiCode)
            XMLUtil.SaveAttribute(loMessageNode, "CustomerAccountRefId", loOrder.CustomerAccountRefId)

            For Each loAlloc In loOrder.Allocs
                ' Each allocation writes its own XML against the message node, so this method does
                ' not need to know the allocation field layout.
                loAlloc.AddMessageXML(loMessageNode)
            Next


        Next

        ' Only the message node's markup is returned, with no XML declaration, since the document
        ' itself is not serialised.
        Return loMessageNode.OuterXml
    End Function
#End Region

End Class
