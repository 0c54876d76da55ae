' Converts a full market-by-order book snapshot to and from a compact binary form and renders it
' as XML for display. BuildMessageBytes and ParseMessageBytes must read and write fields in the
' same order: market identity, time, mode, connection flag, a count-prefixed order list, then the
' trailing GapRecovery and LastSequence fields. ParseMessageBytes reads the trailing fields only
' when MessageVersion allows them. The nested Order type can be built from, and refreshed by, a
' MsgMarketByOrderUpdate.Update. It also defines a sort order that BuildMessageXML uses to list
' orders by side, then price, then priority.
Imports T4.Messages
Imports System.IO
Imports System.Text

Namespace Global.T4.Messages
Public Class MsgMarketByOrderSnapshot
    Inherits MsgMarketBase

#Region "Message Class Data"

    ''' <summary>
    ''' Messages built by this class are tagged with this version, and BuildMessageBytes always
    ''' writes both trailing fields that the version-3 layout defines.
    ''' </summary>
    Private Const mciMessageVersion As Int16 = 3

    Public Time As DateTime
    Public Mode As MarketMode
    Public LastSequence As ULong
    Public DueToConnection As Boolean
    Public Orders As List(Of Order)
    Public GapRecovery As Boolean

    ''' <summary>
    ''' One resting order in the book. Its fields mirror the add-or-update payload of
    ''' MsgMarketByOrderUpdate.Update, so a book held as Orders can be kept current from update
    ''' messages.
    ''' </summary>
    Public Class Order
        Implements IComparable(Of Order)

        Public OrderID As UInt64
        Public BidOffer As BidOffer
        Public Price As Price
        Public Volume As Int32
        Public Priority As UInt64

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Copies every field of the update, including OrderID, so the new order is keyed the same
        ''' way as the update that created it.
        ''' </summary>
        Public Sub New(ByVal poUpdate As MsgMarketByOrderUpdate.Update)

            OrderID = poUpdate.OrderID
            BidOffer = poUpdate.BidOffer
            Price = poUpdate.Price
            Volume = poUpdate.Volume
            Priority = poUpdate.Priority

        End Sub

        ''' <summary>
        ''' Leaves OrderID unchanged, so it suits applying an update to an order already found by
        ''' that ID.
        ''' </summary>
        Public Sub Update(ByVal poUpdate As MsgMarketByOrderUpdate.Update)

            BidOffer = poUpdate.BidOffer
            Price = poUpdate.Price
            Volume = poUpdate.Volume
            Priority = poUpdate.Priority

        End Sub

        ''' <summary>
        ''' Orders by side first, by the numeric value of BidOffer, so all orders of one side sort
        ''' together. Within a side, the order whose Price multiplied by BidOffer is larger sorts
        ''' first. The sign of the side value therefore decides whether higher or lower prices lead.
        ''' Equal prices fall back to ascending Priority.
        ''' </summary>
        Public Function CompareTo(ByVal other As Order) As Integer Implements IComparable(Of Order).CompareTo
            If Me.BidOffer <> other.BidOffer Then
                Return Me.BidOffer - other.BidOffer
            Else
                If Me.Price <> other.Price Then
                    If Me.Price * Me.BidOffer > other.Price * other.BidOffer Then
                        Return -1
                    Else
                        Return 1
                    End If
                Else
                    Return Priority.CompareTo(other.Priority)
                End If
            End If
        End Function
    End Class

#End Region

#Region " Initialisation "

    Public Sub New()
        MyBase.New(MessageType.MarketByOrderSnapshot, MessageCategory.Depth, mciMessageVersion)
    End Sub

    ''' <summary>
    ''' Rebuilds a message from received bytes. Both the sender's version and this class's version
    ''' go to the base, and ParseMessageBytes checks MessageVersion to decide which trailing fields
    ''' are present.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.MarketByOrderSnapshot, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    ''' <summary>
    ''' Gives a freshly built message an empty order list, so BuildMessageBytes can write a count of
    ''' zero without a null check.
    ''' </summary>
    Protected Overrides Sub InitMessageData()

        Orders = New List(Of Order)

    End Sub

#End Region

#Region " Message Parsing "

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim loStream As New MemoryStream
        Dim loWriter As New BinaryWriter(loStream, Encoding.UTF8)

        ' A nonzero MarketIdent stands for the market on its own. The MarketID string follows only
        ' when the ident is 0, and ParseMessageBytes mirrors this choice.
        Write7BitInt(loWriter, MarketIdent)
        If MarketIdent = 0 Then WriteShortString(loWriter, MarketID)

        Write7BitDatetime(loWriter, Time)
        Write7BitInt(loWriter, Mode)
        WriteBoolean(loWriter, DueToConnection)

        ' The count prefix tells the reader how many five-field order records follow.
        Write7BitInt(loWriter, Orders.Count)
        For Each loOrder As Order In Orders
            Write7BitULong(loWriter, loOrder.OrderID)
            Write7BitInt(loWriter, loOrder.BidOffer)
            Write7BitPrice(loWriter, loOrder.Price)
            Write7BitInt(loWriter, loOrder.Volume)
            Write7BitULong(loWriter, loOrder.Priority)
        Next
        ' These fields come after the order list, so a reader can stop before them for messages
        ' whose version lacks them.
        WriteBoolean(loWriter, GapRecovery)
        Write7BitULong(loWriter, LastSequence)

        Return loStream.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim loStream As New MemoryStream(pbData)
        Dim loReader As New BinaryReader(loStream, Encoding.UTF8)

        MarketIdent = Read7BitInt(loReader)
        If MarketIdent = 0 Then MarketID = ReadShortString(loReader)

        Time = Read7BitDatetime(loReader)
        Mode = Read7BitInt(loReader)
        DueToConnection = ReadBoolean(loReader)

        Orders = New List(Of Order)
        ' The For bounds are evaluated once, so the count is read a single time before any orders.
        ' A count of 0 gives a bound of -1, and no orders are read.
        For loCount As Int32 = 0 To Read7BitInt(loReader) - 1
            Dim loOrder As New Order
            loOrder.OrderID = Read7BitULong(loReader)
            loOrder.BidOffer = Read7BitInt(loReader)
            loOrder.Price = Read7BitPrice(loReader)
            loOrder.Volume = Read7BitInt(loReader)
            loOrder.Priority = Read7BitULong(loReader)
            Orders.Add(loOrder)
        Next

        ' GapRecovery is present only from version 2 and LastSequence only from version 3. For a
        ' version-1 message both keep their defaults, False and 0.
        If MessageVersion > 1 Then
            GapRecovery = ReadBoolean(loReader)
        End If

        If MessageVersion >= 3 Then
            LastSequence = Read7BitULong(loReader)
        End If

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim loDoc As New Xml.XmlDocument
        Dim loRoot As Xml.XmlNode = loDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        loDoc.AppendChild(loRoot)

        XMLUtil.SaveAttribute(loRoot, "MarketID", MarketID)
        XMLUtil.SaveAttribute(loRoot, "MarketIdent", MarketIdent)
        XMLUtil.SaveAttribute(loRoot, "Time", Time.ToString)
        XMLUtil.SaveAttribute(loRoot, "Mode", Mode.ToString)
        XMLUtil.SaveAttribute(loRoot, "LastSequence", LastSequence.ToString)
        XMLUtil.SaveAttribute(loRoot, "DueToConnection", DueToConnection)
        XMLUtil.SaveAttribute(loRoot, "GapRecovery", GapRecovery)

        ' Sorts a copy, so the XML lists orders in CompareTo order while Orders itself keeps its
        ' received sequence.
        Dim loOrderSequence As New List(Of Order)(Me.Orders)
        loOrderSequence.Sort()
        For Each loOrder In loOrderSequence
            Dim loNode As Xml.XmlNode = loRoot.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "Order", "")
            loRoot.AppendChild(loNode)

            XMLUtil.SaveAttribute(loNode, "OrderID", loOrder.OrderID)
            XMLUtil.SaveAttribute(loNode, "BidOffer", loOrder.BidOffer.ToString)
            XMLUtil.SaveAttribute(loNode, "Price", loOrder.Price)
            XMLUtil.SaveAttribute(loNode, "Volume", loOrder.Volume)
            XMLUtil.SaveAttribute(loNode, "Priority", loOrder.Priority)
        Next

        Return loRoot.OuterXml

    End Function

#End Region

End Class
End Namespace
