' Carries a submission of one or more orders for an account, together with the user, session,
' routing and regulatory details shared by all of them, and converts it to and from a versioned
' binary form and to XML. Callers fill the shared fields and create orders through Add, then the
' Message base class calls the overridden build or parse methods. The binary layout is a fixed
' base block followed by additions appended at the end. On read, each addition is guarded by a
' MessageVersion check, so payloads written under lower versions still parse. Per-order data is
' split across several passes over the order list, interleaved with message-level fields, and
' every pass must cover the same orders in the same order.
Imports System.IO
Imports System.Text
Imports System.Xml

Partial Public Class MsgOrderSubmission2
    Inherits Message

    ''' <summary>
    ''' ParseMessageBytes handles every version up to this one; its highest guard is MessageVersion
    ''' &gt; 10. A new field must be appended at the end of both BuildMessageBytes and
    ''' ParseMessageBytes, with this constant raised and the read guarded by the next comparison.
    ''' </summary>
    Private Const mciMessageVersion As Short = 11

    'Base Message Data
    Public AccountID As String
    Public ExchangeID As String
    Public MarketID As String
    Public ExchangeLoginID As String
    Public ExecutingLoginID As String
    Public ExchangeLocation As String
    Public UserID As String
    Public UserName As String
    Public UserAddress As String
    Public SessionID As String
    Public AppID As String
    Public AppName As String
    Public UserRoles As String
    Public Time As DateTime
    Public TradeDate As DateTime
    Public AccountNumber As String
    Public CTI As CTI
    Public Origin As Origin
    Public AccountCode As AccountCode
    Public MemberAllocation As String
    Public TraderAllocation As String
    Public CustomerReference As String
    Public CustOrderHandlingInst As CustOrderHandlingInstType
    Public AvgPriceIndicator As AvgPriceIndicatorType
    Public AvgPriceGroupID As String
    Public ClearingTradePriceType As ClearingTradePriceType
    Public BillingFee As BillingFee
    Public OmnibusAccount As String
    Public ExecutingGroupID As String
    Public InstructionExtra As Dictionary(Of String, String)
    Public OrderLink As OrderLink
    Public OrdersLinked As String
    Public UserSvr As String
    Public PrimaryUser As PrimaryUserType
    Public RoutingUserID As String
    Public RoutingUserName As String
    Public OrderSource As OrderSource
    Public OrderSourceMethod As OrderSourceMethod
    Public AppType As ApplicationType
    Public AutoPull As AutoPullType
    Public MasterType As MasterType
    Public SMPID As String
    Public ATSRegulatoryID As String
    Public AuthorizedTraderID As String
    Public HasDecimalPrices As Boolean

    'This collection holds the actual orders that are submitted
    Private moOrders As List(Of Order)

    'Routing Order
    Public RoutingOrder As Boolean


    ''' <summary>
    ''' Used for an outgoing message, stamped with the current version mciMessageVersion.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.OrderSubmission2, MessageCategory.Order, mciMessageVersion)
    End Sub

    ''' <summary>
    ''' Used for received bytes. Both the supplied version and the current version go to the base
    ''' class, and the version guards in ParseMessageBytes compare against MessageVersion.
    ''' </summary>
    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.OrderSubmission2, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' HasDecimalPrices, Time, TradeDate, RoutingOrder and the one-byte enum fields such as CTI,
    ''' Origin and AutoPull are not assigned here.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        AccountID = ""
        ExchangeID = ""
        MarketID = ""
        ExchangeLoginID = ""
        ExecutingLoginID = ""
        ExchangeLocation = ""
        UserID = ""
        UserName = ""
        UserAddress = ""
        SessionID = ""
        AppID = ""
        AppName = ""
        AccountNumber = ""
        MemberAllocation = ""
        TraderAllocation = ""
        CustomerReference = ""
        CustOrderHandlingInst = 0
        AvgPriceIndicator = 0
        AvgPriceGroupID = ""
        ClearingTradePriceType = ClearingTradePriceType.NA
        OmnibusAccount = ""
        ExecutingGroupID = ""
        OrderLink = 0
        OrdersLinked = ""
        UserSvr = ""
        RoutingUserID = ""
        RoutingUserName = ""
        UserRoles = ""
        OrderSource = OrderSource.UnKnown
        OrderSourceMethod = OrderSourceMethod.None
        SMPID = ""
        moOrders = New List(Of Order)
        ATSRegulatoryID = ""
        AuthorizedTraderID = ""
        InstructionExtra = New Dictionary(Of String, String)
    End Sub

    ''' <summary>
    ''' Order's constructor is Friend, so this is how outside code creates orders. The new order is
    ''' appended with Send True, so it will be serialized unless the caller clears Send.
    ''' </summary>
    Public Function Add() As Order
        Dim oOrder As New Order()
        moOrders.Add(oOrder)
        Return oOrder
    End Function

    ''' <summary>
    ''' The index is zero-based over all orders, including those whose Send is False. An index
    ''' outside the list makes List(Of T) throw ArgumentOutOfRangeException.
    ''' </summary>
    Default Public ReadOnly Property Item(index As Integer) As Order
        Get
            Item = moOrders(index)
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Count = moOrders.Count
        End Get
    End Property

    ''' <summary>
    ''' Having a GetEnumerator method lets VB's For Each run over the message itself. The enumerator
    ''' is non-generic, so items come out typed as Object.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator
        GetEnumerator = moOrders.GetEnumerator
    End Function

    ''' <summary>
    ''' Later orders move down one index, so code holding an index past the removed one must adjust
    ''' it.
    ''' </summary>
    Public Sub Remove(index As Integer)
        moOrders.RemoveAt(index)
    End Sub

    Public Sub Clear()
        moOrders.Clear()
    End Sub

    ''' <summary>
    ''' The count of orders to send is taken first, because it precedes the orders in the stream.
    ''' Example: three orders where the middle one has Send False give lCount 2. Each of the four
    ''' per-order passes below then writes orders 0 and 2 only, so the reader's positional
    ''' Item(lPtr) lookups pair each extension with the right order.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemStream As New MemoryStream
        Dim oWriter As New BinaryWriter(oMemStream, Encoding.UTF8)
        Dim lCount As Integer = 0
        For Each oOrder In moOrders
            If oOrder.Send Then
                lCount += 1
            End If
        Next

        WriteShortString(oWriter, AccountID)
        WriteShortString(oWriter, ExchangeID)
        WriteShortString(oWriter, MarketID)
        WriteShortString(oWriter, ExchangeLoginID)
        WriteShortString(oWriter, UserID)
        WriteShortString(oWriter, UserName)
        WriteShortString(oWriter, UserAddress)
        oWriter.Write(Time.Ticks)
        oWriter.Write(TradeDate.Ticks)
        WriteShortString(oWriter, AccountNumber)
        WriteInt(oWriter, CTI, IntSize.Byte)
        WriteInt(oWriter, Origin, IntSize.Byte)
        WriteInt(oWriter, AccountCode, IntSize.Byte)
        WriteShortString(oWriter, MemberAllocation)
        WriteShortString(oWriter, TraderAllocation)
        WriteShortString(oWriter, CustomerReference)
        WriteInt(oWriter, BillingFee, IntSize.Byte)
        WriteShortString(oWriter, OmnibusAccount)
        WriteShortString(oWriter, ExecutingGroupID)
        WriteInt(oWriter, OrderLink, IntSize.Byte)
        WriteShortString(oWriter, ExecutingLoginID)
        WriteShortString(oWriter, SessionID)
        WriteShortString(oWriter, AppID)
        WriteShortString(oWriter, AppName)
        WriteShortString(oWriter, UserSvr)
        WriteInt(oWriter, PrimaryUser, IntSize.Byte)
        WriteShortString(oWriter, RoutingUserID)
        WriteShortString(oWriter, RoutingUserName)
        WriteShortString(oWriter, ExchangeLocation)
        WriteShortString(oWriter, OrdersLinked)
        WriteShortString(oWriter, UserRoles)
        WriteInt(oWriter, OrderSource, IntSize.Byte)
        WriteInt(oWriter, AppType, IntSize.Byte)
        WriteInt(oWriter, MasterType, IntSize.Byte)
        WriteInt(oWriter, OrderSourceMethod, IntSize.Byte)
        WriteInt(oWriter, AutoPull, IntSize.Byte)
        ' This count must equal the number of orders written by each of the four per-order passes
        ' below, or the reader falls out of step.
        oWriter.Write(lCount)

        Dim lLoopTo As Integer = moOrders.Count - 1
        For lPtr As Integer = 0 To lLoopTo
            Dim oOrder As Order = moOrders.Item(lPtr)
            If oOrder.Send = True Then
                oOrder.BuildMessageBytes(oWriter)
            End If
        Next

        ' From here on, each field is a later addition. The write order must match the read
        ' guards: SMPID above 1, ATSRegulatoryID above 2, MaxVolume per order above 3,
        ' AuthorizedTraderID above 4, prices above 5, InstructionExtra above 6, ActivationDetails
        ' above 7, and so on.
        WriteShortString(oWriter, SMPID)
        WriteShortString(oWriter, ATSRegulatoryID)

        Dim lLoopTo4 As Integer = moOrders.Count - 1
        For lPtr As Integer = 0 To lLoopTo4
            Dim oOrder As Order = moOrders.Item(lPtr)
            If oOrder.Send Then
                oOrder.BuildMessageBytes4(oWriter)
            End If
        Next

        WriteShortString(oWriter, AuthorizedTraderID)
        WriteBoolean(oWriter, HasDecimalPrices)

        ' The prices are written in the same block as HasDecimalPrices, because the reader takes
        ' both together under MessageVersion > 5.
        Dim lLoopTo6 As Integer = moOrders.Count - 1
        For lPtr As Integer = 0 To lLoopTo6
            Dim oOrder As Order = moOrders.Item(lPtr)
            If oOrder.Send Then
                oOrder.BuildMessageBytes6(oWriter)
            End If
        Next

        WriteStringDictionary(oWriter, InstructionExtra)


        Dim lLoopTo8 As Integer = moOrders.Count - 1
        For lPtr As Integer = 0 To lLoopTo8
            Dim oOrder As Order = moOrders.Item(lPtr)
            If oOrder.Send Then
                oOrder.BuildMessageBytes8(oWriter)
            End If
        Next
        ' These enums use a variable-length 7-bit encoding rather than the one-byte WriteInt used
        ' for the base enums, so they must be read with Read7BitInt.
        Write7BitInt(oWriter, CustOrderHandlingInst)
        Write7BitInt(oWriter, AvgPriceIndicator)
        WriteShortString(oWriter, AvgPriceGroupID)
        Write7BitInt(oWriter, ClearingTradePriceType)
        WriteBoolean(oWriter, RoutingOrder)

        ' ToArray returns only the bytes written, regardless of the stream's internal buffer
        ' capacity.
        Return oMemStream.ToArray()

    End Function

    ''' <summary>
    ''' Fields are read in exactly the order BuildMessageBytes writes them. A read out of order
    ''' misaligns every later field, and the per-order extensions are matched to orders purely by
    ''' position.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData As Byte())
        Dim oMemStream As New MemoryStream(pbData)
        Dim oReader As New BinaryReader(oMemStream, Encoding.UTF8)

        ' A fresh list keeps the orders from an earlier parse or earlier Add calls from mixing
        ' with the parsed ones.
        moOrders = New List(Of Order)
        ' AccountID, UserID, ExecutingGroupID, SessionID and AppID are upper-cased on read but not
        ' on write, so their case is normalized by a round trip.
        AccountID = UCase(ReadShortString(oReader))
        ExchangeID = ReadShortString(oReader)
        MarketID = ReadShortString(oReader)
        ExchangeLoginID = ReadShortString(oReader)
        UserID = UCase(ReadShortString(oReader))
        UserName = ReadShortString(oReader)
        UserAddress = ReadShortString(oReader)
        ' Ticks restore the same instant value, but DateTimeKind is not carried, so the parsed
        ' dates have Kind Unspecified.
        Time = New Date(oReader.ReadInt64)
        TradeDate = New Date(oReader.ReadInt64)
        AccountNumber = ReadShortString(oReader)
        CTI = ReadInt(oReader, IntSize.Byte)
        Origin = ReadInt(oReader, IntSize.Byte)
        AccountCode = ReadInt(oReader, IntSize.Byte)
        MemberAllocation = ReadShortString(oReader)
        TraderAllocation = ReadShortString(oReader)
        CustomerReference = ReadShortString(oReader)
        BillingFee = ReadInt(oReader, IntSize.Byte)
        OmnibusAccount = ReadShortString(oReader)
        ExecutingGroupID = UCase(ReadShortString(oReader))
        OrderLink = ReadInt(oReader, IntSize.Byte)
        ExecutingLoginID = ReadShortString(oReader)
        SessionID = UCase(ReadShortString(oReader))
        AppID = UCase(ReadShortString(oReader))
        AppName = ReadShortString(oReader)
        UserSvr = ReadShortString(oReader)
        PrimaryUser = ReadInt(oReader, IntSize.Byte)
        RoutingUserID = ReadShortString(oReader)
        RoutingUserName = ReadShortString(oReader)
        ExchangeLocation = ReadShortString(oReader)
        OrdersLinked = ReadShortString(oReader)
        UserRoles = ReadShortString(oReader)
        OrderSource = ReadInt(oReader, IntSize.Byte)
        AppType = ReadInt(oReader, IntSize.Byte)
        MasterType = ReadInt(oReader, IntSize.Byte)
        OrderSourceMethod = ReadInt(oReader, IntSize.Byte)
        AutoPull = ReadInt(oReader, IntSize.Byte)

        ' lCount drives the base pass and each later per-order pass. The later passes fetch orders
        ' by index through Item, relying on the base pass having added them in stream order.
        Dim lCount As Integer = oReader.ReadInt32

        For lPtr As Integer = 0 To lCount - 1
            Dim oTicket As Order = Add()
            oTicket.ParseMessageBytes(oReader)
        Next

        ' Example: a version 5 payload reads SMPID, ATSRegulatoryID, MaxVolume for each order and
        ' AuthorizedTraderID. HasDecimalPrices and the prices are then not read, so the prices
        ' stay Nothing on the newly created orders. The later fields take the defaults set in the
        ' Else branches.
        If (MessageVersion > 1) Then
            SMPID = ReadShortString(oReader)
        Else
            SMPID = ""
        End If

        If (MessageVersion > 2) Then
            ATSRegulatoryID = ReadShortString(oReader)
        Else
            ATSRegulatoryID = ""
        End If

        If (MessageVersion > 3) Then
            For lPtr As Integer = 0 To lCount - 1
                Dim oOrder As Order = Item(lPtr)
                oOrder.ParseMessageBytes4(oReader)
            Next
        End If

        If (MessageVersion > 4) Then
            AuthorizedTraderID = ReadShortString(oReader)
        Else
            AuthorizedTraderID = ""
        End If

        ' HasDecimalPrices is assigned only inside this branch; there is no Else, so for versions
        ' 5 and below it keeps whatever value it already had.
        If (MessageVersion > 5) Then
            HasDecimalPrices = ReadBoolean(oReader)

            For lPtr As Integer = 0 To lCount - 1
                Dim oOrder As Order = Item(lPtr)
                oOrder.ParseMessageBytes6(oReader)
            Next
        End If
        ' Older payloads get an empty dictionary rather than Nothing, so BuildMessageXML and other
        ' callers can enumerate it directly.
        If (MessageVersion > 6) Then
            InstructionExtra = ReadStringDictionary(oReader)

        Else
            InstructionExtra = New Dictionary(Of String, String)
        End If


        ' There is no Else here, so for versions 7 and below each order keeps ActivationDetails as
        ' "", its field initializer.
        If (MessageVersion > 7) Then

            For lPtr As Integer = 0 To lCount - 1
                Dim oOrder As Order = Item(lPtr)
                oOrder.ParseMessageBytes8(oReader)
            Next
        End If

        If (MessageVersion > 8) Then
            CustOrderHandlingInst = Read7BitInt(oReader)
        Else
            CustOrderHandlingInst = 0
        End If

        If (MessageVersion > 9) Then
            AvgPriceIndicator = Read7BitInt(oReader)
            AvgPriceGroupID = ReadShortString(oReader)
            ClearingTradePriceType = Read7BitInt(oReader)
        Else
            AvgPriceIndicator = 0
            AvgPriceGroupID = ""
            ClearingTradePriceType = ClearingTradePriceType.NA
        End If

        ' Version 11 is the current mciMessageVersion, so this is the last section any supported
        ' payload carries.
        If (MessageVersion > 10) Then
            RoutingOrder = ReadBoolean(oReader)
        Else
            RoutingOrder = False
        End If
    End Sub

    ''' <summary>
    ''' The root element is named after MessageType. Its Count attribute counts every order in the
    ''' list, including those with Send False, whereas the binary count includes only orders to
    ''' send.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc = New XMLDocument
        Dim oRoot As XmlNode
        Dim oInstruction As XmlNode

        oRoot = oDoc.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")
        oDoc.AppendChild(oRoot)

        XMLUtil.SaveAttribute(oRoot, "RoutingOrder", RoutingOrder)
        XMLUtil.SaveAttribute(oRoot, "AccountID", AccountID)
        XMLUtil.SaveAttribute(oRoot, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(oRoot, "ExchangeLoginID", ExchangeLoginID)
        XMLUtil.SaveAttribute(oRoot, "UserID", UserID)
        XMLUtil.SaveAttribute(oRoot, "UserName", UserName)
        XMLUtil.SaveAttribute(oRoot, "UserAddress", UserAddress)
        XMLUtil.SaveAttribute(oRoot, "MarketID", MarketID)
        XMLUtil.SaveAttribute(oRoot, "Time", Time.ToString)
        XMLUtil.SaveAttribute(oRoot, "TradeDate", TradeDate.ToString)
        XMLUtil.SaveAttribute(oRoot, "AccountNumber", AccountNumber)
        XMLUtil.SaveAttribute(oRoot, "CTI", CTI.ToString)
        XMLUtil.SaveAttribute(oRoot, "Origin", Origin.ToString)
        XMLUtil.SaveAttribute(oRoot, "AccountCode", AccountCode.ToString)
        XMLUtil.SaveAttribute(oRoot, "MemberAllocation", MemberAllocation)
        XMLUtil.SaveAttribute(oRoot, "TraderAllocation", TraderAllocation)
        XMLUtil.SaveAttribute(oRoot, "CustomerReference", CustomerReference)
        XMLUtil.SaveAttribute(oRoot, "BillingFee", BillingFee.ToString)
        XMLUtil.SaveAttribute(oRoot, "OmnibusAccount", OmnibusAccount)
        XMLUtil.SaveAttribute(oRoot, "ExecutingGroupID", ExecutingGroupID)
        XMLUtil.SaveAttribute(oRoot, "OrderLink", OrderLink.ToString)
        XMLUtil.SaveAttribute(oRoot, "ExecutingLoginID", ExecutingLoginID)
        XMLUtil.SaveAttribute(oRoot, "SessionID", SessionID)
        XMLUtil.SaveAttribute(oRoot, "AppID", AppID)
        XMLUtil.SaveAttribute(oRoot, "AppName", AppName)
        XMLUtil.SaveAttribute(oRoot, "UserSvr", UserSvr)
        XMLUtil.SaveAttribute(oRoot, "PrimaryUser", PrimaryUser.ToString)
        XMLUtil.SaveAttribute(oRoot, "RoutingUserID", RoutingUserID)
        XMLUtil.SaveAttribute(oRoot, "RoutingUserName", RoutingUserName)
        XMLUtil.SaveAttribute(oRoot, "ExchangeLocation", ExchangeLocation)
        XMLUtil.SaveAttribute(oRoot, "OrdersLinked", OrdersLinked)
        XMLUtil.SaveAttribute(oRoot, "UserRoles", UserRoles)
        XMLUtil.SaveAttribute(oRoot, "OrderSource", OrderSource.ToString)
        XMLUtil.SaveAttribute(oRoot, "OrderSourceMethod", OrderSourceMethod.ToString)
        XMLUtil.SaveAttribute(oRoot, "AppType", AppType.ToString)
        XMLUtil.SaveAttribute(oRoot, "AutoPull", AutoPull.ToString)
        XMLUtil.SaveAttribute(oRoot, "MasterType", MasterType.ToString)
        XMLUtil.SaveAttribute(oRoot, "SMPID", SMPID)
        XMLUtil.SaveAttribute(oRoot, "ATSRegulatoryID", ATSRegulatoryID)
        XMLUtil.SaveAttribute(oRoot, "AuthorizedTraderID", AuthorizedTraderID)
        XMLUtil.SaveAttribute(oRoot, "HasDecimalPrices", HasDecimalPrices)
        ' These three enums are stored as numbers through CInt, while the other enums above are
        ' stored by name.
        XMLUtil.SaveAttribute(oRoot, "CustOrderHandlingInst", CInt(CustOrderHandlingInst))
        XMLUtil.SaveAttribute(oRoot, "AvgPriceIndicator", CInt(AvgPriceIndicator))
        XMLUtil.SaveAttribute(oRoot, "AvgPriceGroupID", AvgPriceGroupID)
        XMLUtil.SaveAttribute(oRoot, "ClearingTradePriceType", CInt(ClearingTradePriceType))
        XMLUtil.SaveAttribute(oRoot, "Count", moOrders.Count.ToString)
        ' The InstructionExtra element is always added, even when the dictionary is empty, with
        ' one Detail child holding Key and Value for each entry.
        oInstruction = oDoc.CreateNode(XmlNodeType.Element, "InstructionExtra", "")
        oRoot.AppendChild(oInstruction)

        For Each pair In InstructionExtra
            Dim Node = oDoc.CreateNode(XmlNodeType.Element, "Detail", "")
            oInstruction.AppendChild(Node)
            XMLUtil.SaveAttribute(Node, "Key", pair.Key)
            XMLUtil.SaveAttribute(Node, "Value", pair.Value)
        Next

        ' Orders are appended after InstructionExtra, each as its own Order child of the root.
        For Each oOrder In moOrders
            oOrder.BuildMessageXML(oRoot)
        Next
        ' Only the root element's markup is returned, with no XML declaration.
        Return oRoot.OuterXml

    End Function

End Class
