' Holds the open, high and low prices of one market together with trade date, time and a Delayed
' flag, as an RTD message. The price setters raise per-price change flags only when a value really
' differs, and Changed combines or resets those flags. The binary form writes MarketID only when
' MarketIdent is 0, and the reader applies the same test so both stay aligned. The change flags
' live only in memory and are never serialised.
Option Explicit On
Option Strict On
Imports System.Runtime.Serialization
Imports System.Xml

<DataContract> _
Public Class MsgRTDMarketHighLow
    Inherits MsgMarketBase

    Private Const mciMessageVersion As Short = 1

    ''' <summary>
    ''' Each price is nullable so that a price with no value can be told apart from a price of zero;
    ''' they travel through Write7BitPriceN and Read7BitPriceN.
    ''' </summary>
    Private moOpenPrice As Nullable(Of Price)
    Private moHighPrice As Nullable(Of Price)
    Private moLowPrice As Nullable(Of Price)
    Private mdTradeDate As DateTime
    Private mdTime As DateTime
    ''' <summary>
    ''' Public flags raised by the matching property setters; Changed reads them all and can clear
    ''' or set them all at once.
    ''' </summary>
    Public OpenChanged As Boolean = False
    Public HighChanged As Boolean = False
    Public LowChanged As Boolean = False
    Public Delayed As Boolean

    Public Sub New()
        MyBase.New(MessageType.RTDMarketHighLow, MessageCategory.RTD, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.RTDMarketHighLow, MessageCategory.RTD, piMessageVersion, _
         mciMessageVersion, pbData, True, False)
    End Sub

    ''' <summary>
    ''' Copy constructor; poMessage must not be Nothing, since its members are read without a check.
    ''' Values are copied into the fields directly rather than through the setters, so the new
    ''' message starts with all change flags False.
    ''' </summary>
    Public Sub New(ByVal poMessage As MsgRTDMarketHighLow)
        MyBase.New(MessageType.RTDMarketHighLow, MessageCategory.RTD, mciMessageVersion)

        TagDataCopyFrom(poMessage)
        MarketID = poMessage.MarketID
        MarketIdent = poMessage.MarketIdent
        moOpenPrice = poMessage.OpenPrice
        moHighPrice = poMessage.HighPrice
        moLowPrice = poMessage.LowPrice
        mdTradeDate = poMessage.TradeDate
        mdTime = poMessage.Time
        Delayed = poMessage.Delayed
    End Sub

    ''' <summary>
    ''' Both dates start at tick 0, the minimum DateTime value.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        mdTradeDate = New DateTime(0)
        mdTime = New DateTime(0)
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim objStream As IO.MemoryStream
        Dim objWriter As IO.BinaryWriter

        objStream = New IO.MemoryStream

        objWriter = New IO.BinaryWriter(objStream, System.Text.Encoding.UTF8)

        ' MarketIdent goes first because it decides what follows. For example, MarketIdent 42 is
        ' followed directly by the trade date, while MarketIdent 0 is followed by the MarketID
        ' short string and then the trade date.
        Write7BitInt(objWriter, MarketIdent)
        If MarketIdent = 0 Then WriteShortString(objWriter, MarketID)
        Write7BitDatetime(objWriter, mdTradeDate)
        Write7BitDatetime(objWriter, mdTime)
        WriteBoolean(objWriter, Delayed)
        Write7BitPriceN(objWriter, moOpenPrice)
        Write7BitPriceN(objWriter, moHighPrice)
        Write7BitPriceN(objWriter, moLowPrice)

        Return objStream.ToArray

    End Function

    ''' <summary>
    ''' Reads the fields in the order BuildMessageBytes wrote them. MarketID is read only when
    ''' MarketIdent is 0; otherwise it keeps its previous value.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim objStream As IO.MemoryStream
        Dim objReader As IO.BinaryReader

        objStream = New IO.MemoryStream(pbData)
        objReader = New IO.BinaryReader(objStream, System.Text.Encoding.UTF8)

        MarketIdent = Read7BitInt(objReader)
        If MarketIdent = 0 Then MarketID = ReadShortString(objReader)
        mdTradeDate = Read7BitDatetime(objReader)
        mdTime = Read7BitDatetime(objReader)
        Delayed = ReadBoolean(objReader)
        moOpenPrice = Read7BitPriceN(objReader)
        moHighPrice = Read7BitPriceN(objReader)
        moLowPrice = Read7BitPriceN(objReader)

    End Sub

    ''' <summary>
    ''' Outputs every serialised value as an attribute, including MarketID even when the binary form
    ''' leaves it out.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As System.Xml.XmlDocument
        Dim oRoot As XmlNode

        oDoc = New System.Xml.XmlDocument
        oRoot = oDoc.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString, "")
        oDoc.AppendChild(oRoot)
        XMLUtil.SaveAttribute(oRoot, "MarketID", MarketID)
        XMLUtil.SaveAttribute(oRoot, "MarketIdent", MarketIdent)
        XMLUtil.SaveAttribute(oRoot, "HighPrice", moHighPrice)
        XMLUtil.SaveAttribute(oRoot, "LowPrice", moLowPrice)
        XMLUtil.SaveAttribute(oRoot, "OpenPrice", moOpenPrice)
        XMLUtil.SaveAttribute(oRoot, "TradeDate", mdTradeDate)
        XMLUtil.SaveAttribute(oRoot, "Time", mdTime)
        XMLUtil.SaveAttribute(oRoot, "Delayed", Delayed)

        Return oRoot.OuterXml
    End Function

    ''' <summary>
    ''' Reading returns True if any of the three price flags is set. Writing sets all three to the
    ''' given value, so Changed = False clears them after the changes have been handled.
    ''' </summary>
    Public Property Changed() As Boolean
        Get
            Return OpenChanged OrElse HighChanged OrElse LowChanged
        End Get
        Set(ByVal value As Boolean)
            OpenChanged = value
            HighChanged = value
            LowChanged = value
        End Set
    End Property

    Public Property OpenPrice() As Nullable(Of Price)
        Get
            Return moOpenPrice
        End Get
        Set(ByVal value As Nullable(Of Price))
            ' Nullable Equals compares presence and value, so assigning the same price, or Nothing
            ' to an empty price, leaves the flag untouched.
            If Not moOpenPrice.Equals(value) Then
                moOpenPrice = value
                OpenChanged = True
            End If
        End Set
    End Property

    Public Property HighPrice() As Nullable(Of Price)
        Get
            Return moHighPrice
        End Get
        Set(ByVal value As Nullable(Of Price))
            If Not moHighPrice.Equals(value) Then
                moHighPrice = value
                HighChanged = True
            End If
        End Set
    End Property

    Public Property LowPrice() As Nullable(Of Price)
        Get
            Return moLowPrice
        End Get
        Set(ByVal value As Nullable(Of Price))
            If Not moLowPrice.Equals(value) Then
                moLowPrice = value
                LowChanged = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Unlike the price setters, the Time and TradeDate setters raise no change flag.
    ''' </summary>
    Public Property Time() As DateTime
        Get
            Return mdTime
        End Get
        Set(ByVal value As DateTime)
            If Not mdTime = value Then mdTime = value
        End Set
    End Property

    Public Property TradeDate() As DateTime
        Get
            Return mdTradeDate
        End Get
        Set(ByVal value As DateTime)
            If Not mdTradeDate = value Then
                mdTradeDate = value
            End If
        End Set
    End Property

End Class
