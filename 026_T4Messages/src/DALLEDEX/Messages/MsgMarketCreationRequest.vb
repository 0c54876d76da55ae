' Describes a request to create a market, usually a strategy built from legs, and converts it to
' and from bytes and XML. BuildMessageBytes mostly uses BinaryWriter's own primitives:
' length-prefixed strings, Int32 enum values, and dates as Int64 ticks. The leg identifiers are
' the exception and use the short-string helpers. ParseMessageBytes reads the same sequence back.
' Legs live in a LegList keyed by integer index, and the byte and XML loops walk indices 0 to
' Count-1. They therefore depend on those keys being contiguous, which LegList.Validate checks.
Imports T4.Messages
Imports System.IO
Imports System.Text
Imports System.Collections.Generic

Namespace Global.T4.Messages
Public Class MsgMarketCreationRequest
    Inherits Message

#Region " Initialisation "

    Private Const mciMessageVersion As Int16 = 2

    Public RequestID As String
    Public MarketID As String
    Public ExpiryDate As Int32
    Public LastTradingDate As Date
    Public ContractType As ContractType
    Public StrategyType As StrategyType
    Public CreationTime As Date
    ''' <summary>
    ''' Private and filled either through LegList.Add or by ParseMessageBytes, which writes to the
    ''' underlying dictionary by position.
    ''' </summary>
    Private moLegs As LegList

    Public Sub New()
        MyBase.New(MessageType.MarketCreationRequest, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.MarketCreationRequest, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    ''' <summary>
    ''' The strings start empty rather than Nothing, and the leg list starts empty, so a new request
    ''' serialises without null checks.
    ''' </summary>
    Protected Overrides Sub InitMessageData()

        RequestID = ""
        MarketID = ""
        moLegs = New LegList

    End Sub

#End Region

#Region " Message Parsing "

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim loStream As New MemoryStream
        Dim loWriter As New BinaryWriter(loStream, Encoding.UTF8)

        ' BinaryWriter.Write(String) throws on Nothing, so null strings are written as empty
        ' strings. Each one reads back as "" instead of Nothing.
        loWriter.Write(IfNull(RequestID, ""))
        loWriter.Write(IfNull(MarketID, ""))
        loWriter.Write(ExpiryDate)

        ' Dates go out as raw tick counts, and ParseMessageBytes rebuilds them with New
        ' Date(ticks).
        loWriter.Write(LastTradingDate.Ticks)
        loWriter.Write(Convert.ToInt32(ContractType))
        loWriter.Write(Convert.ToInt32(StrategyType))
        loWriter.Write(CreationTime.Ticks)

        ' Count is written as a plain Int32, matching loReader.ReadInt32 in ParseMessageBytes.
        loWriter.Write(moLegs.Count)
        Dim loIndex As Int32
        For loIndex = 0 To moLegs.Count - 1
            Dim loLeg As LegItem = moLegs(loIndex)
            ' The three leg identifiers use the short-string helpers, while the description fields
            ' below use BinaryWriter's length-prefixed strings. The reader must use the same
            ' helper for each field.
            WriteShortString(loWriter, loLeg.MarketID)
            WriteShortString(loWriter, loLeg.ContractID)
            WriteShortString(loWriter, loLeg.ExchangeID)

            loWriter.Write(IfNull(loLeg.MarketIDSource, ""))
            loWriter.Write(IfNull(loLeg.MarketIDDescription, ""))
            loWriter.Write(loLeg.RatioQuantity)
            loWriter.Write(Convert.ToInt32(loLeg.Side))
            loWriter.Write(loLeg.Price)
            loWriter.Write(loLeg.OptionDelta)
        Next

        Return loStream.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim loStream As New MemoryStream(pbData)
        Dim loReader As New BinaryReader(loStream, Encoding.UTF8)

        RequestID = loReader.ReadString
        MarketID = loReader.ReadString
        ExpiryDate = loReader.ReadInt32

        LastTradingDate = New Date(loReader.ReadInt64)
        ContractType = CType(loReader.ReadInt32, ContractType)
        StrategyType = CType(loReader.ReadInt32, StrategyType)
        CreationTime = New Date(loReader.ReadInt64)

        Dim loIndex As Int32
        ' The bound is read once, before the first leg. A count of 0 reads no legs.
        For loIndex = 0 To loReader.ReadInt32 - 1
            Dim loLeg As New LegItem
            loLeg.MarketID = ReadShortString(loReader)
            loLeg.ContractID = ReadShortString(loReader)
            loLeg.ExchangeID = ReadShortString(loReader)
            loLeg.MarketIDSource = loReader.ReadString
            loLeg.MarketIDDescription = loReader.ReadString
            loLeg.RatioQuantity = loReader.ReadInt32
            loLeg.Side = CType(loReader.ReadInt32, BuySell)
            loLeg.Price = loReader.ReadInt32
            loLeg.OptionDelta = loReader.ReadDouble
            ' Legs are keyed by their position in the stream, so a parsed list always has
            ' contiguous keys starting at 0.
            moLegs.Items(loIndex) = loLeg
        Next

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim loDoc As New Xml.XmlDocument
        Dim loRoot As Xml.XmlNode = loDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        loDoc.AppendChild(loRoot)

        XMLUtil.SaveAttribute(loRoot, "RequestID", RequestID)
        XMLUtil.SaveAttribute(loRoot, "MarketID", MarketID)
        XMLUtil.SaveAttribute(loRoot, "ExpiryDate", ExpiryDate)

        XMLUtil.SaveAttribute(loRoot, "LastTradingDate", LastTradingDate.ToString)
        XMLUtil.SaveAttribute(loRoot, "ContractType", ContractType.ToString)
        XMLUtil.SaveAttribute(loRoot, "StrategyType", StrategyType.ToString)
        XMLUtil.SaveAttribute(loRoot, "CreationTime", CreationTime.ToString)

        Dim loIndex As Int32
        For loIndex = 0 To moLegs.Count - 1
            ' Dictionary indexing throws when a key is missing, so this loop expects Validate's
            ' contiguity rule to hold.
            moLegs.Items(loIndex).BuildMessageXML(loRoot)
        Next

        Return loRoot.OuterXml

    End Function

#End Region

#Region "LegItem"
    ''' <summary>
    ''' One leg of a requested market. New legs default to a ratio of 1 with zero side, price and
    ''' delta.
    ''' </summary>
    Public Class LegItem

        Public MarketID As String
        Public MarketIDSource As String
        Public MarketIDDescription As String
        Public ContractID As String
        Public ExchangeID As String
        Public RatioQuantity As Int32
        Public Side As BuySell
        Public Price As Int32
        Public OptionDelta As Double

        Public Sub New(ByVal psMarketID As String, ByVal psContractID As String, ByVal psExchangeID As String)
            Me.New()
            MarketID = psMarketID
            ContractID = psContractID
            ExchangeID = psExchangeID
        End Sub

        Public Sub New()
            InitMessageData()
        End Sub

        Public Sub InitMessageData()
            MarketID = ""
            MarketIDSource = ""
            MarketIDDescription = ""
            ContractID = ""
            ExchangeID = ""
            ' A ratio of 1 means a leg added through LegList.Add counts once unless the caller
            ' changes it.
            RatioQuantity = 1
            Side = 0
            Price = 0
            OptionDelta = 0
        End Sub

        Public Sub BuildMessageXML(ByVal poRoot As Xml.XmlNode)

            Dim loNode As Xml.XmlNode = poRoot.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "Leg", "")
            poRoot.AppendChild(loNode)

            XMLUtil.SaveAttribute(loNode, "MarketID", MarketID)
            XMLUtil.SaveAttribute(loNode, "MarketIDSource", MarketIDSource)
            XMLUtil.SaveAttribute(loNode, "MarketIDDescription", MarketIDDescription)
            XMLUtil.SaveAttribute(loNode, "ContractID", ContractID)
            XMLUtil.SaveAttribute(loNode, "ExchangeID", ExchangeID)
            XMLUtil.SaveAttribute(loNode, "RatioQuantity", RatioQuantity)
            ' Side is written as its integer value, not its enum name.
            XMLUtil.SaveAttribute(loNode, "Side", CInt(Side))
            XMLUtil.SaveAttribute(loNode, "Price", Price)
            XMLUtil.SaveAttribute(loNode, "OptionDelta", OptionDelta)

        End Sub

    End Class
#End Region

#Region " Collection "

    ''' <summary>
    ''' Keys legs by caller-chosen index, not by insertion order, so gaps are possible until
    ''' Validate is run.
    ''' </summary>
    Public Class LegList

        Private moCol As New Dictionary(Of Int32, LegItem)

        Friend Sub New()
        End Sub

        ''' <summary>
        ''' A leg already at this index is replaced only when one of its three identifiers differs.
        ''' Otherwise it is kept, along with any ratio, side, price or delta already set on it. For
        ''' example, calling Add twice with identical arguments leaves the first leg untouched.
        ''' </summary>
        Public Sub Add(ByVal piIndex As Int32, ByVal psMarketID As String, ByVal psContractID As String, ByVal psExchangeID As String)
            Dim loP As LegItem = Nothing
            If moCol.TryGetValue(piIndex, loP) Then
                If loP.MarketID <> psMarketID OrElse _
                    loP.ContractID <> psContractID OrElse _
                    loP.ExchangeID <> psExchangeID Then
                    moCol(piIndex) = New LegItem(psMarketID, psContractID, psExchangeID)
                End If
            Else
                moCol.Add(piIndex, New LegItem(psMarketID, psContractID, psExchangeID))
            End If
        End Sub

        ''' <summary>
        ''' Returns Nothing for a missing index instead of throwing.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal index As Int32) As LegItem
            Get
                Dim loItem As LegItem = Nothing
                moCol.TryGetValue(index, loItem)
                Return loItem
            End Get
        End Property

        Public ReadOnly Property Count() As Int32
            Get
                Return moCol.Count
            End Get
        End Property

        ''' <summary>
        ''' Exposes the live dictionary, so writes through it bypass Add's replace-only-when-changed
        ''' rule.
        ''' </summary>
        Public ReadOnly Property Items() As Dictionary(Of Int32, LegItem)
            Get
                Return moCol
            End Get
        End Property

        ''' <summary>
        ''' Steps through keys from 0 upward until one is missing. It succeeds only if that first
        ''' gap equals Count, meaning the keys are exactly 0 to Count-1.
        ''' </summary>
        Public Function Validate() As String
            Dim loIndex As Int32
            Do
                Dim loLeg As LegItem = Nothing
                If moCol.TryGetValue(loIndex, loLeg) Then
                    loIndex += 1
                Else
                    ' Example: with keys {0,1,2}, the walk stops at 3, which equals Count, so the
                    ' method returns Nothing. With keys {0,2}, it stops at 1, which is not 2, so
                    ' it returns "Index 1 returned no item, Leg count: 2".
                    If loIndex = moCol.Count Then
                        Return Nothing
                    Else
                        Return String.Format("Index {0} returned no item, Leg count: {1}", loIndex, moCol.Count)
                    End If
                End If
            Loop
        End Function

    End Class
#End Region

End Class
End Namespace
