' Defines two RTD messages: a list of markets (ID and description) for one exchange, contract and
' strategy type, and the request that names those three keys. Each class writes its fields to a
' byte payload with a BinaryWriter using UTF-8, reads the same layout back in ParseMessageBytes,
' and renders an XML element named after its MessageType. In the list message each market is held
' twice: in a List that fixes wire and enumeration order, and in a Dictionary keyed by MarketID
' for lookup. Add and ParseMessageBytes are the code that fills both collections.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.IO
Imports System.Text

Public Class MsgRTDMarketList : Inherits Message
    Implements IEnumerable(Of MsgRTDMarketList.Market)

    Private Const mciMessageVersion As Short = 1

    ''' <summary>
    ''' One market entry. It writes and reads its own two strings, so the outer message can stream a
    ''' whole list through one BinaryWriter or BinaryReader.
    ''' </summary>
    Public Class Market

        Private msMarketID As String = ""
        Private msDescription As String = ""

        Public Sub New()
        End Sub

        Public Sub New(marketID As String, description As String)
            msMarketID = marketID
            msDescription = description
        End Sub

        Public ReadOnly Property MarketID() As String
            Get
                Return msMarketID
            End Get
        End Property

        Public ReadOnly Property Description() As String
            Get
                Return msDescription
            End Get
        End Property

        ''' <summary>
        ''' Writes MarketID and then Description, each as a BinaryWriter length-prefixed string, and
        ''' ParseMessageBytes must read them in that order. If the two-argument constructor was
        ''' given Nothing, BinaryWriter.Write throws ArgumentNullException here.
        ''' </summary>
        Friend Sub BuildMessageBytes(ByVal poWriter As BinaryWriter)
            poWriter.Write(Me.msMarketID)
            poWriter.Write(Me.msDescription)
        End Sub

        ''' <summary>
        ''' Moves the shared reader past exactly two strings, which leaves it at the start of the
        ''' next market's data.
        ''' </summary>
        Friend Sub ParseMessageBytes(ByVal poReader As BinaryReader)
            Me.msMarketID = poReader.ReadString()
            Me.msDescription = poReader.ReadString()
        End Sub

        ''' <summary>
        ''' Appends a Market child element to the given node instead of returning markup, so the
        ''' caller decides where the entries go.
        ''' </summary>
        Public Sub BuildMessageXML(ByVal poNode As Xml.XmlNode)
            Dim loNode As Xml.XmlNode = poNode.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "Market", "")
            poNode.AppendChild(loNode)

            XMLUtil.SaveAttribute(loNode, "MarketID", Me.msMarketID)
            XMLUtil.SaveAttribute(loNode, "Description", Me.msDescription)

        End Sub

    End Class

    ''' <summary>
    ''' Lookup index by MarketID over the same Market objects that moMarketList holds.
    ''' </summary>
    Private moMarketDict As Dictionary(Of String, Market)
    ''' <summary>
    ''' Insertion-ordered list. Its order is the order written to bytes and to XML, and the order
    ''' that enumeration returns.
    ''' </summary>
    Private moMarketList As List(Of Market)
    Private msExchangeID As String
    Private msContractID As String
    Private meStrategyType As StrategyType

    Public ReadOnly Property ExchangeID() As String
        Get
            Return Me.msExchangeID
        End Get
    End Property

    Public ReadOnly Property ContractID() As String
        Get
            Return Me.msContractID
        End Get
    End Property

    Public ReadOnly Property StrategyType() As StrategyType
        Get
            Return Me.meStrategyType
        End Get
    End Property

    Public Sub New()
        MyBase.New(MessageType.RTDMarketList, MessageCategory.RTD, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.RTDMarketList, MessageCategory.RTD, piMessageVersion, mciMessageVersion, pbData, True)
    End Sub

    Public Sub New(exchangeID As String, contractID As String, strategyType As StrategyType)
        MyBase.New(MessageType.RTDMarketList, MessageCategory.RTD, mciMessageVersion)
        Me.msExchangeID = exchangeID
        Me.msContractID = contractID
        Me.meStrategyType = strategyType
    End Sub

    ''' <summary>
    ''' Gives each field its starting state: new empty collections, empty strings and a StrategyType
    ''' cast from -1. The request message uses 0 here instead.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        moMarketDict = New Dictionary(Of String, Market)
        moMarketList = New List(Of Market)
        msExchangeID = ""
        msContractID = ""
        meStrategyType = CType(-1, StrategyType)
    End Sub

    ''' <summary>
    ''' Returns Nothing for an unknown MarketID rather than throwing. A Nothing key makes
    ''' Dictionary.TryGetValue throw ArgumentNullException.
    ''' </summary>
    Default Public ReadOnly Property Item(MarketID As String) As Market
        Get
            Dim loReturn As Market = Nothing
            If Me.moMarketDict.TryGetValue(MarketID, loReturn) Then
                Return loReturn
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Enumerates the list, not the dictionary, so entries come back in insertion or wire order.
    ''' </summary>
    Public Function IEnumerable_GetEnumerator() As System.Collections.Generic.IEnumerator(Of Market) Implements System.Collections.Generic.IEnumerable(Of Market).GetEnumerator
        Return moMarketList.GetEnumerator
    End Function

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return IEnumerable_GetEnumerator()
    End Function

    ''' <summary>
    ''' Layout is ExchangeID and ContractID as length-prefixed UTF-8 strings, StrategyType as a
    ''' 4-byte Int32, a 4-byte market count, then each market's two strings. For example, two
    ''' markets give a count of 2 followed by four strings.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim ms As New MemoryStream()
        Dim bw As New BinaryWriter(ms, System.Text.Encoding.UTF8)

        bw.Write(Me.ExchangeID)
        bw.Write(Me.ContractID)
        bw.Write(CType(meStrategyType, Int32))


        bw.Write(moMarketList.Count)
        For Each loMarket As Market In moMarketList
            loMarket.BuildMessageBytes(bw)
        Next

        Return ms.ToArray()
    End Function

    ''' <summary>
    ''' Reads the layout that BuildMessageBytes writes, field by field, and replaces both
    ''' collections. If the payload repeats a MarketID, the list keeps every copy and the dictionary
    ''' keeps the last one read. A payload shorter than its count promises raises
    ''' EndOfStreamException.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim ms As New MemoryStream(pbData)
        Dim brData As New BinaryReader(ms, System.Text.Encoding.UTF8)
        moMarketDict = New Dictionary(Of String, Market)
        moMarketList = New List(Of Market)
        Me.msExchangeID = brData.ReadString()
        Me.msContractID = brData.ReadString()
        Me.meStrategyType = CType(brData.ReadInt32(), StrategyType)

        Dim li As Integer = brData.ReadInt32()
        moMarketList = New List(Of Market)
        For i As Integer = 0 To li - 1
            Dim loMarket As New Market
            loMarket.ParseMessageBytes(brData)
            moMarketList.Add(loMarket)
            moMarketDict(loMarket.MarketID) = loMarket

        Next

    End Sub

    ''' <summary>
    ''' Builds a root element named by the message type, with the three keys as attributes and one
    ''' Market child per list entry, and returns only that element's markup.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim loDoc As New Xml.XmlDocument
        Dim loNode As Xml.XmlNode = loDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        loDoc.AppendChild(loNode)

        XMLUtil.SaveAttribute(loNode, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(loNode, "ContractID", ContractID)
        XMLUtil.SaveAttribute(loNode, "StrategyType", CType(StrategyType, Int32))
        For Each loMarket As Market In moMarketList
            loMarket.BuildMessageXML(loNode)
        Next

        Return loNode.OuterXml
    End Function

    ''' <summary>
    ''' Ignores a MarketID that is already present, so the first description wins. Duplicates never
    ''' reach the list through this path, unlike through ParseMessageBytes. A Nothing MarketID
    ''' throws from ContainsKey.
    ''' </summary>
    Public Sub Add(ByVal MarketID As String, ByVal description As String)
        If moMarketDict.ContainsKey(MarketID) Then
            Return
        End If
        Dim loMarket As New Market(MarketID, description)

        moMarketDict(MarketID) = loMarket
        moMarketList.Add(loMarket)
    End Sub
End Class

''' <summary>
''' Asks for the market list of one exchange, contract and strategy type. Its byte layout is the
''' first three fields of MsgRTDMarketList, without the market count or entries.
''' </summary>
Public Class MsgRTDMarketListRequest : Inherits Message

    Private Const mciMessageVersion As Short = 1

    Private msExchangeID As String
    Private msContractID As String
    Private meStrategyType As StrategyType

    Public ReadOnly Property ExchangeID() As String
        Get
            Return Me.msExchangeID
        End Get
    End Property

    Public ReadOnly Property ContractID() As String
        Get
            Return Me.msContractID
        End Get
    End Property

    Public ReadOnly Property StrategyType() As StrategyType
        Get
            Return Me.meStrategyType
        End Get
    End Property

    Public Sub New()
        MyBase.New(MessageType.RTDMarketListRequest, MessageCategory.RTD, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.RTDMarketListRequest, MessageCategory.RTD, piMessageVersion, mciMessageVersion, pbData, True)
    End Sub

    Public Sub New(exchangeID As String, contractID As String, strategyType As StrategyType)
        MyBase.New(MessageType.RTDMarketListRequest, MessageCategory.RTD, mciMessageVersion)
        Me.msExchangeID = exchangeID
        Me.msContractID = contractID
        Me.meStrategyType = strategyType
    End Sub

    ''' <summary>
    ''' StrategyType starts at 0 here, whereas MsgRTDMarketList starts it at -1.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        msExchangeID = ""
        msContractID = ""
        meStrategyType = CType(0, StrategyType)
    End Sub

    ''' <summary>
    ''' Writes two length-prefixed UTF-8 strings and a 4-byte Int32, and ParseMessageBytes reads
    ''' them back in the same order.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim ms As New MemoryStream()
        Dim bw As New BinaryWriter(ms, System.Text.Encoding.UTF8)
        bw.Write(Me.ExchangeID)
        bw.Write(Me.ContractID)
        bw.Write(CType(meStrategyType, Int32))

        Return ms.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim ms As New MemoryStream(pbData)
        Dim brData As New BinaryReader(ms, System.Text.Encoding.UTF8)
        Me.msExchangeID = brData.ReadString()
        Me.msContractID = brData.ReadString()
        Me.meStrategyType = CType(brData.ReadInt32(), StrategyType)
    End Sub

    ''' <summary>
    ''' Produces a single element named by the message type, with the three keys as attributes.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim loDoc As New Xml.XmlDocument
        Dim loNode As Xml.XmlNode = loDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        loDoc.AppendChild(loNode)

        XMLUtil.SaveAttribute(loNode, "ExchangeID", Me.ExchangeID)
        XMLUtil.SaveAttribute(loNode, "ContractID", Me.ContractID)
        XMLUtil.SaveAttribute(loNode, "StrategyType", CType(StrategyType, Int32))

        Return loNode.OuterXml
    End Function

End Class
