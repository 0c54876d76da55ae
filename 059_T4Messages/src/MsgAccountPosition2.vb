' Reports one account's position in one market as a versioned Message: counts, profit and loss,
' margin, previous-session values and price totals. Most values sit in private fields behind
' properties whose setters raise the public Changed flag only when the value really differs. This
' lets a holder tell whether anything moved since the last parse. Prices are stored twice, as
' nullable Price values and as obsolete tick doubles, and each Price setter updates both so
' readers that know only ticks still receive them. BuildMessageBytes always writes the full
' version-12 layout, and ParseMessageBytes reads the same order, defaulting every block the
' sender's version lacked.
Imports System.IO
Imports System.Text

Public Class MsgAccountPosition2
    Inherits Message

    ''' <summary>
    ''' Each version increase appended fields to the end of the byte layout. ParseMessageBytes tests
    ''' MessageVersion &gt; n for the block added in version n + 1.
    ''' </summary>
    Private Const mciMessageVersion As Int16 = 12

#Region "Data"
    ''' <summary>
    ''' AccountID and MarketID are plain fields, so assigning them never touches Changed.
    ''' </summary>
    Public AccountID As String              ' Account
    Public MarketID As String               ' MarketID
    Private miBuys As Int32
    Private miSells As Int32
    Private miWorkingBuys As Int32
    Private miWorkingSells As Int32
    Private mdblRPL As Double
    Private mdblOvernightUPL As Double
    Private mdblMargin As Double
    Private mdblMP As Double
    ''' <summary>
    ''' Tick fields keep their original places on the wire. Each is rewritten whenever its matching
    ''' Price setter runs, which keeps the two forms consistent for readers that parse only ticks.
    ''' </summary>
    <Obsolete("Use Price Instead")>
    Private mdblAverageOpenTicks As Double
    <Obsolete("Use Price Instead")>
    Private mdblTotalBuyFillTicks As Double
    <Obsolete("Use Price Instead")>
    Private mdblTotalSellFillTicks As Double
    <Obsolete("Use Price Instead")>
    Private mdblDayTotalBuyFillTicks As Double
    <Obsolete("Use Price Instead")>
    Private mdblDayTotalSellFillTicks As Double
    Private miOvernightPosition As Int32
    Private miDayBuys As Int32
    Private miDaySells As Int32
    Private mdblCurrencyRate As Double     ' Conversion for currency denomination
    Private mdTradeDate As Date   ' Business date
    Private menRiskStatus As ContractRiskStatus
    ''' <summary>
    ''' The Premium property wraps this public field. Assigning the field directly skips the
    ''' comparison that would set Changed.
    ''' </summary>
    Public mdblPremium As Double
    <Obsolete("Use Price Instead")>
    Private mdblTotalOpenTicks As Double
    Private miTotalOpenVolume As Integer
    Private mdblLongMP As Double
    Private mdblShortMP As Double
    Private mdblFeesAndCommissions As Double
    Private miPrevPosition As Integer
    Private mdblPrevMargin As Double
    Private mdblPrevRPL As Double
    Private mdblPrevUPL As Double
    ''' <summary>
    ''' A Price field holds Nothing when it was never set or came from a sender before version 10.
    ''' In that case the Price getters fall back to converting the tick fields.
    ''' </summary>
    Private moAverageOpenPrice As Nullable(Of Price)
    Private moTotalOpenPrice As Nullable(Of Price)
    Private moTotalBuyFillPrice As Nullable(Of Price)
    Private moTotalSellFillPrice As Nullable(Of Price)
    Private moDayTotalBuyFillPrice As Nullable(Of Price)
    Private moDayTotalSellFillPrice As Nullable(Of Price)
    ''' <summary>
    ''' This price has no tick twin and no fallback. It stays Nothing until it is set or parsed from
    ''' a version-11 or later payload.
    ''' </summary>
    Private moTotalOvernightPrice As Nullable(Of Price)

    ''' <summary>
    ''' Set by any property setter whose new value differs from the stored one, and cleared at the
    ''' end of ParseMessageBytes, so a freshly parsed message reads False.
    ''' </summary>
    Public Changed As Boolean = False

    ''' <summary>
    ''' Every setter of this shape compares before storing: setting Buys from 5 to 5 leaves Changed
    ''' alone, while setting it from 5 to 6 stores the value and sets Changed True.
    ''' </summary>
    Public Property Buys As Int32
        Get
            Return miBuys
        End Get
        Set(value As Int32)
            If miBuys <> value Then
                miBuys = value
                Changed = True
            End If
        End Set
    End Property

    Public Property Sells As Int32
        Get
            Return miSells
        End Get
        Set(value As Int32)
            If miSells <> value Then
                miSells = value
                Changed = True
            End If
        End Set
    End Property

    Public Property DayBuys As Int32
        Get
            Return miDayBuys
        End Get
        Set(value As Int32)
            If miDayBuys <> value Then
                miDayBuys = value
                Changed = True
            End If
        End Set
    End Property

    Public Property DaySells As Int32
        Get
            Return miDaySells
        End Get
        Set(value As Int32)
            If miDaySells <> value Then
                miDaySells = value
                Changed = True
            End If
        End Set
    End Property


    ''' <summary>
    ''' WorkingBuys and WorkingSells travel right after Buys and Sells in the version-1 block.
    ''' </summary>
    Public Property WorkingBuys As Int32
        Get
            Return miWorkingBuys
        End Get
        Set(value As Int32)
            If miWorkingBuys <> value Then
                miWorkingBuys = value
                Changed = True
            End If
        End Set
    End Property

    Public Property WorkingSells As Int32
        Get
            Return miWorkingSells
        End Get
        Set(value As Int32)
            If miWorkingSells <> value Then
                miWorkingSells = value
                Changed = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Double setters compare with &lt;&gt;, so any difference, even 1.0 versus 1.0000000001,
    ''' counts as a change. A NaN never equals itself, so assigning NaN sets Changed on every call.
    ''' </summary>
    Public Property RPL As Double
        Get
            Return mdblRPL
        End Get
        Set(value As Double)
            If mdblRPL <> value Then
                mdblRPL = value
                Changed = True
            End If
        End Set
    End Property

    Public Property OvernightUPL As Double
        Get
            Return mdblOvernightUPL
        End Get
        Set(value As Double)
            If mdblOvernightUPL <> value Then
                mdblOvernightUPL = value
                Changed = True
            End If
        End Set
    End Property

    Public Property Margin As Double
        Get
            Return mdblMargin
        End Get
        Set(value As Double)
            If mdblMargin <> value Then
                mdblMargin = value
                Changed = True
            End If
        End Set
    End Property

    Public Property MP As Double
        Get
            Return mdblMP
        End Get
        Set(value As Double)
            If mdblMP <> value Then
                mdblMP = value
                Changed = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' LongMP and ShortMP were added together in version 6; older payloads parse both as 0.
    ''' </summary>
    Public Property LongMP As Double
        Get
            Return mdblLongMP
        End Get
        Set(value As Double)
            If mdblLongMP <> value Then
                mdblLongMP = value
                Changed = True
            End If
        End Set
    End Property

    Public Property ShortMP As Double
        Get
            Return mdblShortMP
        End Get
        Set(value As Double)
            If mdblShortMP <> value Then
                mdblShortMP = value
                Changed = True
            End If
        End Set
    End Property
    ''' <summary>
    ''' Read-only: this value changes only through the AverageOpenPrice setter or through parsing.
    ''' </summary>
    <Obsolete("Use Price Instead")>
    Public ReadOnly Property AverageOpenTicks As Double
        Get
            Return mdblAverageOpenTicks
        End Get
    End Property

    Public Property OvernightPosition As Int32
        Get
            Return miOvernightPosition
        End Get
        Set(value As Int32)
            If miOvernightPosition <> value Then
                miOvernightPosition = value
                Changed = True
            End If
        End Set
    End Property
    ''' <summary>
    ''' The buy, sell and day fill tick totals follow the same pattern, each fed by its Price
    ''' setter.
    ''' </summary>
    <Obsolete("Use Price Instead")>
    Public ReadOnly Property TotalBuyFillTicks As Double
        Get
            Return mdblTotalBuyFillTicks
        End Get
    End Property
    <Obsolete("Use Price Instead")>
    Public ReadOnly Property TotalSellFillTicks As Double
        Get
            Return mdblTotalSellFillTicks
        End Get
    End Property
    <Obsolete("Use Price Instead")>
    Public ReadOnly Property DayTotalBuyFillTicks As Double
        Get
            Return mdblDayTotalBuyFillTicks
        End Get
    End Property
    <Obsolete("Use Price Instead")>
    Public ReadOnly Property DayTotalSellFillTicks As Double
        Get
            Return mdblDayTotalSellFillTicks
        End Get
    End Property

    ''' <summary>
    ''' CurrencyRate is part of the version-1 block, written right after OvernightPosition.
    ''' </summary>
    Public Property CurrencyRate As Double
        Get
            Return mdblCurrencyRate
        End Get
        Set(value As Double)
            If mdblCurrencyRate <> value Then
                mdblCurrencyRate = value
                Changed = True
            End If
        End Set
    End Property
    ''' <summary>
    ''' Dates are compared as full values, so a change only in time of day still sets Changed. On
    ''' the wire the date travels as its tick count.
    ''' </summary>
    Public Property TradeDate As Date
        Get
            Return mdTradeDate
        End Get
        Set(value As Date)
            If mdTradeDate <> value Then
                mdTradeDate = value
                Changed = True
            End If
        End Set
    End Property
    ''' <summary>
    ''' Senders before version 12 leave this at the enum's zero value after parsing.
    ''' </summary>
    Public Property RiskStatus As ContractRiskStatus
        Get
            Return menRiskStatus
        End Get
        Set(value As ContractRiskStatus)
            If menRiskStatus <> value Then
                menRiskStatus = value
                Changed = True
            End If
        End Set
    End Property
    Public Property Premium As Double
        Get
            Return mdblPremium
        End Get
        Set(value As Double)
            If mdblPremium <> value Then
                mdblPremium = value
                Changed = True
            End If
        End Set
    End Property
    ''' <summary>
    ''' Read-only, fed by the TotalOpenPrice setter and by parsing.
    ''' </summary>
    <Obsolete("Use Price Instead")>
    Public ReadOnly Property TotalOpenTicks As Double
        Get
            Return mdblTotalOpenTicks
        End Get
    End Property
    ''' <summary>
    ''' TotalOpenVolume arrived in version 4 together with TotalOpenTicks; older payloads parse it
    ''' as 0.
    ''' </summary>
    Public Property TotalOpenVolume As Integer
        Get
            Return miTotalOpenVolume
        End Get
        Set(value As Integer)
            If miTotalOpenVolume <> value Then
                miTotalOpenVolume = value
                Changed = True
            End If
        End Set
    End Property
    ''' <summary>
    ''' Added in version 5; older payloads parse it as 0.0.
    ''' </summary>
    Public Property FeesAndCommissions As Double
        Get
            Return mdblFeesAndCommissions
        End Get
        Set(value As Double)
            If mdblFeesAndCommissions <> value Then
                mdblFeesAndCommissions = value
                Changed = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The four Prev values arrive together from version 7 onward and are zero for older senders.
    ''' </summary>
    Public Property PrevPosition As Int32
        Get
            Return miPrevPosition
        End Get
        Set(value As Int32)
            If miPrevPosition <> value Then
                miPrevPosition = value
                Changed = True
            End If
        End Set
    End Property

    Public Property PrevMargin As Double
        Get
            Return mdblPrevMargin
        End Get
        Set(value As Double)
            If mdblPrevMargin <> value Then
                mdblPrevMargin = value
                Changed = True
            End If
        End Set
    End Property

    Public Property PrevRPL As Double
        Get
            Return mdblPrevRPL
        End Get
        Set(value As Double)
            If mdblPrevRPL <> value Then
                mdblPrevRPL = value
                Changed = True
            End If
        End Set
    End Property

    Public Property PrevUPL As Double
        Get
            Return mdblPrevUPL
        End Get
        Set(value As Double)
            If mdblPrevUPL <> value Then
                mdblPrevUPL = value
                Changed = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' As the Default property, msg(market) reads or writes the average open price. poMarket is
    ''' used only to build a Price from ticks when none is stored, and to turn a new Price into
    ''' ticks when setting.
    ''' </summary>
    Default Public Property AverageOpenPrice(poMarket As Price.IMarketConversion) As Price
        Get
            ' A stored Price takes precedence. For a message parsed from a sender before version
            ' 10 none is stored, so the value is rebuilt from mdblAverageOpenTicks with
            ' Price.FromTicks.
            If moAverageOpenPrice.HasValue Then Return moAverageOpenPrice.Value
            Return Price.FromTicks(poMarket, mdblAverageOpenTicks)
        End Get
        Set(value As Price)
            ' value widens to Nullable(Of Price). Equals returns False while nothing is stored, so
            ' the first assignment always stores the value and sets Changed.
            If Not moAverageOpenPrice.Equals(value) Then
                moAverageOpenPrice = value
                ' Keeps the obsolete tick field in step with the new Price, so the same value
                ' reaches readers that parse only ticks.
                mdblAverageOpenTicks = value.ToTicksDouble(poMarket)
                Changed = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same two-form storage as AverageOpenPrice, backed by mdblTotalOpenTicks.
    ''' </summary>
    Public Property TotalOpenPrice(poMarket As Price.IMarketConversion) As Price
        Get
            If moTotalOpenPrice.HasValue Then Return moTotalOpenPrice.Value
            Return Price.FromTicks(poMarket, mdblTotalOpenTicks)
        End Get
        Set(value As Price)
            If Not moTotalOpenPrice.Equals(value) Then
                moTotalOpenPrice = value
                mdblTotalOpenTicks = value.ToTicksDouble(poMarket)
                Changed = True
            End If
        End Set
    End Property
    ''' <summary>
    ''' The buy and sell fill totals and their day-only counterparts below use the same scheme: the
    ''' stored Price comes first, the tick field is the fallback, and the setter updates the tick
    ''' field.
    ''' </summary>
    Public Property TotalBuyFillPrice(poMarket As Price.IMarketConversion) As Price
        Get
            If moTotalBuyFillPrice.HasValue Then Return moTotalBuyFillPrice.Value
            Return Price.FromTicks(poMarket, mdblTotalBuyFillTicks)
        End Get
        Set(value As Price)
            If Not moTotalBuyFillPrice.Equals(value) Then
                moTotalBuyFillPrice = value
                mdblTotalBuyFillTicks = value.ToTicksDouble(poMarket)
                Changed = True
            End If
        End Set
    End Property
    Public Property TotalSellFillPrice(poMarket As Price.IMarketConversion) As Price
        Get
            If moTotalSellFillPrice.HasValue Then Return moTotalSellFillPrice.Value
            Return Price.FromTicks(poMarket, mdblTotalSellFillTicks)
        End Get
        Set(value As Price)
            If Not moTotalSellFillPrice.Equals(value) Then
                moTotalSellFillPrice = value
                mdblTotalSellFillTicks = value.ToTicksDouble(poMarket)
                Changed = True
            End If
        End Set
    End Property
    Public Property DayTotalBuyFillPrice(poMarket As Price.IMarketConversion) As Price
        Get
            If moDayTotalBuyFillPrice.HasValue Then Return moDayTotalBuyFillPrice.Value
            Return Price.FromTicks(poMarket, mdblDayTotalBuyFillTicks)
        End Get
        Set(value As Price)
            If Not moDayTotalBuyFillPrice.Equals(value) Then
                moDayTotalBuyFillPrice = value
                mdblDayTotalBuyFillTicks = value.ToTicksDouble(poMarket)
                Changed = True
            End If
        End Set
    End Property
    Public Property DayTotalSellFillPrice(poMarket As Price.IMarketConversion) As Price
        Get
            If moDayTotalSellFillPrice.HasValue Then Return moDayTotalSellFillPrice.Value
            Return Price.FromTicks(poMarket, mdblDayTotalSellFillTicks)
        End Get
        Set(value As Price)
            If Not moDayTotalSellFillPrice.Equals(value) Then
                moDayTotalSellFillPrice = value
                mdblDayTotalSellFillTicks = value.ToTicksDouble(poMarket)
                Changed = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Exposed as Nullable, so callers may assign Nothing. Two Nothing values compare equal, and
    ''' assigning Nothing over Nothing leaves Changed alone.
    ''' </summary>
    Public Property TotalOvernightPrice As Nullable(Of Price)
        Get
            Return moTotalOvernightPrice
        End Get
        Set(value As Nullable(Of Price))
            If Not moTotalOvernightPrice.Equals(value) Then
                moTotalOvernightPrice = value
                Changed = True
            End If
        End Set
    End Property

#End Region

#Region "Constructors"
    'This constructor is used to build a MsgAccountPosition2 to be sent
    Public Sub New()
        MyBase.New(MessageType.AccountPosition2, MessageCategory.Account, mciMessageVersion)
    End Sub

    'This constructor is used to parse a MsgAccountPosition2 from an incoming message
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        ' The sender's version travels alongside the local one, and MessageVersion later decides
        ' which trailing blocks ParseMessageBytes reads.
        MyBase.New(MessageType.AccountPosition2, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub
#End Region

    ''' <summary>
    ''' Only the two ID strings are assigned here; counts, amounts, prices and Changed keep their
    ''' current values.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        AccountID = ""
        MarketID = ""
    End Sub

    'This function writes the data for this message into memory and returns it as a Byte array.
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loBytes As New MemoryStream
        Dim loWriter As New BinaryWriter(loBytes, Encoding.UTF8)

        ' The IDs go through the Message short-string helpers, so the receiving side must read
        ' them with ReadShortString in the same order.
        Message.WriteShortString(loWriter, AccountID)
        Message.WriteShortString(loWriter, MarketID)

        ' No field carries a tag, so this write order must match ParseMessageBytes exactly. The
        ' block from Buys through TradeDate has been present since version 1.
        loWriter.Write(miBuys)
        loWriter.Write(miSells)
        loWriter.Write(miWorkingBuys)
        loWriter.Write(miWorkingSells)
        loWriter.Write(mdblRPL)
        loWriter.Write(mdblOvernightUPL)
        loWriter.Write(mdblMargin)
        loWriter.Write(mdblAverageOpenTicks)
        loWriter.Write(miOvernightPosition)
        loWriter.Write(mdblCurrencyRate)
        loWriter.Write(mdblTotalBuyFillTicks)
        loWriter.Write(mdblTotalSellFillTicks)
        ' The date is sent as its Int64 tick count. Parsing rebuilds it with New Date(ticks),
        ' which yields DateTimeKind.Unspecified whatever Kind it had here.
        loWriter.Write(mdTradeDate.Ticks)
        ' Each later group is a version addition in parse order: MP (2), Premium (3),
        ' TotalOpenTicks and TotalOpenVolume (4), fees (5), LongMP and ShortMP (6), Prev values
        ' (7), day counts (8) and day fill ticks (9).
        loWriter.Write(mdblMP)
        loWriter.Write(mdblPremium)
        loWriter.Write(mdblTotalOpenTicks)
        loWriter.Write(miTotalOpenVolume)
        loWriter.Write(mdblFeesAndCommissions)
        loWriter.Write(mdblLongMP)
        loWriter.Write(mdblShortMP)
        loWriter.Write(miPrevPosition)
        loWriter.Write(mdblPrevMargin)
        loWriter.Write(mdblPrevRPL)
        loWriter.Write(mdblPrevUPL)
        loWriter.Write(miDayBuys)
        loWriter.Write(miDaySells)
        loWriter.Write(mdblDayTotalBuyFillTicks)
        loWriter.Write(mdblDayTotalSellFillTicks)
        ' The version-10 block holds six nullable prices written with WritePrice, which ReadPrice
        ' mirrors one for one.
        Message.WritePrice(loWriter, moAverageOpenPrice)
        Message.WritePrice(loWriter, moTotalOpenPrice)
        Message.WritePrice(loWriter, moTotalBuyFillPrice)
        Message.WritePrice(loWriter, moTotalSellFillPrice)
        Message.WritePrice(loWriter, moDayTotalBuyFillPrice)
        Message.WritePrice(loWriter, moDayTotalSellFillPrice)
        ' The version-11 block starts with a 7-bit integer, written here as 0, before the
        ' overnight price; ParseMessageBytes reads and discards it.
        Message.Write7BitInt(loWriter, 0)
        Message.WritePrice(loWriter, moTotalOvernightPrice)
        ' Version 12 appends the risk status as the 7-bit encoding of its enum value.
        Message.Write7BitInt(loWriter, CInt(menRiskStatus))

        Return loBytes.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim loBytes As New MemoryStream(pbData)
        Dim loReader As New BinaryReader(loBytes, Encoding.UTF8)

        ' AccountID is upper-cased on receipt, while MarketID keeps the case it was sent with.
        AccountID = UCase(Message.ReadShortString(loReader))
        MarketID = Message.ReadShortString(loReader)

        miBuys = loReader.ReadInt32
        miSells = loReader.ReadInt32
        miWorkingBuys = loReader.ReadInt32
        miWorkingSells = loReader.ReadInt32
        mdblRPL = loReader.ReadDouble
        mdblOvernightUPL = loReader.ReadDouble
        mdblMargin = loReader.ReadDouble
        mdblAverageOpenTicks = loReader.ReadDouble
        miOvernightPosition = loReader.ReadInt32
        mdblCurrencyRate = loReader.ReadDouble
        mdblTotalBuyFillTicks = loReader.ReadDouble
        mdblTotalSellFillTicks = loReader.ReadDouble
        ' New Date(Int64) throws ArgumentOutOfRangeException for a tick count outside the Date
        ' range.
        mdTradeDate = New Date(loReader.ReadInt64)
        ' Take a version-5 payload as an example. It is read through FeesAndCommissions, then
        ' every later block takes its Else branch, so LongMP, ShortMP, the Prev values, day counts
        ' and day fill ticks are 0, and the six Price fields are Nothing.
        If MessageVersion > 1 Then
            mdblMP = loReader.ReadDouble
        Else
            mdblMP = 0.0
        End If
        If MessageVersion > 2 Then
            mdblPremium = loReader.ReadDouble
        Else
            mdblPremium = 0.0
        End If

        ' TotalOpenTicks and TotalOpenVolume form one block, so both are read or both are zeroed.
        If MessageVersion > 3 Then
            mdblTotalOpenTicks = loReader.ReadDouble
            miTotalOpenVolume = loReader.ReadInt32
        Else
            mdblTotalOpenTicks = 0.0
            miTotalOpenVolume = 0
        End If

        If MessageVersion > 4 Then
            mdblFeesAndCommissions = loReader.ReadDouble
        Else
            mdblFeesAndCommissions = 0.0
        End If

        If MessageVersion > 5 Then
            mdblLongMP = loReader.ReadDouble
            mdblShortMP = loReader.ReadDouble
        Else
            mdblLongMP = 0.0
            mdblShortMP = 0.0
        End If

        If MessageVersion > 6 Then
            miPrevPosition = loReader.ReadInt32
            mdblPrevMargin = loReader.ReadDouble
            mdblPrevRPL = loReader.ReadDouble
            mdblPrevUPL = loReader.ReadDouble
        Else
            miPrevPosition = 0
            mdblPrevMargin = 0.0
            mdblPrevRPL = 0.0
            mdblPrevUPL = 0.0
        End If

        If MessageVersion > 7 Then
            miDayBuys = loReader.ReadInt32
            miDaySells = loReader.ReadInt32
        Else
            miDayBuys = 0
            miDaySells = 0
        End If

        If MessageVersion > 8 Then
            mdblDayTotalBuyFillTicks = loReader.ReadDouble
            mdblDayTotalSellFillTicks = loReader.ReadDouble
        Else
            mdblDayTotalBuyFillTicks = 0
            mdblDayTotalSellFillTicks = 0
        End If

        ' Before version 10 the Price fields become Nothing, which makes the Price getters fall
        ' back to the tick fields read above.
        If MessageVersion > 9 Then
            moAverageOpenPrice = Message.ReadPrice(loReader)
            moTotalOpenPrice = Message.ReadPrice(loReader)
            moTotalBuyFillPrice = Message.ReadPrice(loReader)
            moTotalSellFillPrice = Message.ReadPrice(loReader)
            moDayTotalBuyFillPrice = Message.ReadPrice(loReader)
            moDayTotalSellFillPrice = Message.ReadPrice(loReader)
        Else
            moAverageOpenPrice = Nothing
            moTotalOpenPrice = Nothing
            moTotalBuyFillPrice = Nothing
            moTotalSellFillPrice = Nothing
            moDayTotalBuyFillPrice = Nothing
            moDayTotalSellFillPrice = Nothing
        End If

        ' The 7-bit integer at the start of this block is read only to step past it to the
        ' overnight price.
        If MessageVersion > 10 Then
            ' PLACEHOLDER
            Message.Read7BitInt(loReader)
            moTotalOvernightPrice = Message.ReadPrice(loReader)
        End If

        If MessageVersion > 11 Then
            menRiskStatus = CType(Message.Read7BitInt(loReader), ContractRiskStatus)
        Else
            ' Older senders have no risk status, so the enum's zero value is used.
            menRiskStatus = CType(0, ContractRiskStatus)
        End If

        ' Parsing assigns fields directly rather than through the setters, and this reset makes a
        ' freshly parsed message report no changes.
        Changed = False
    End Sub

    ''' <summary>
    ''' Attributes take raw field values, including the obsolete tick doubles and the nullable
    ''' prices. How each type is formatted depends on the XMLUtil.SaveAttribute overload chosen.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim loDoc As New Xml.XmlDocument
        Dim loNode As Xml.XmlNode
        loNode = loDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        loDoc.AppendChild(loNode)

        XMLUtil.SaveAttribute(loNode, "AccountID", AccountID)
        XMLUtil.SaveAttribute(loNode, "MarketID", MarketID)
        XMLUtil.SaveAttribute(loNode, "Buys", miBuys)
        XMLUtil.SaveAttribute(loNode, "Sells", miSells)
        XMLUtil.SaveAttribute(loNode, "WorkingBuys", miWorkingBuys)
        XMLUtil.SaveAttribute(loNode, "WorkingSells", miWorkingSells)
        XMLUtil.SaveAttribute(loNode, "RPL", mdblRPL)
        XMLUtil.SaveAttribute(loNode, "OvernightUPL", mdblOvernightUPL)
        XMLUtil.SaveAttribute(loNode, "Margin", mdblMargin)

        XMLUtil.SaveAttribute(loNode, "MP", mdblMP)
        XMLUtil.SaveAttribute(loNode, "LongMP", mdblLongMP)
        XMLUtil.SaveAttribute(loNode, "ShortMP", mdblShortMP)
        XMLUtil.SaveAttribute(loNode, "AverageOpenTicks", mdblAverageOpenTicks)
        XMLUtil.SaveAttribute(loNode, "OvernightPosition", miOvernightPosition)
        XMLUtil.SaveAttribute(loNode, "TotalOvernightPrice", moTotalOvernightPrice)
        XMLUtil.SaveAttribute(loNode, "CurrencyRate", mdblCurrencyRate)
        XMLUtil.SaveAttribute(loNode, "TotalBuyFillTicks", mdblTotalBuyFillTicks)
        XMLUtil.SaveAttribute(loNode, "TotalSellFillTicks", mdblTotalSellFillTicks)
        XMLUtil.SaveAttribute(loNode, "TradeDate", mdTradeDate)
        ' The risk status is written as its integer value, the same number the binary form sends.
        XMLUtil.SaveAttribute(loNode, "RiskStatus", CInt(menRiskStatus))

        XMLUtil.SaveAttribute(loNode, "Premium", mdblPremium)
        XMLUtil.SaveAttribute(loNode, "TotalOpenTicks", mdblTotalOpenTicks)
        XMLUtil.SaveAttribute(loNode, "TotalOpenVolume", miTotalOpenVolume)
        XMLUtil.SaveAttribute(loNode, "FeesAndCommissions", mdblFeesAndCommissions)

        XMLUtil.SaveAttribute(loNode, "PrevPosition", miPrevPosition)
        XMLUtil.SaveAttribute(loNode, "PrevMargin", mdblPrevMargin)
        XMLUtil.SaveAttribute(loNode, "PrevRPL", mdblPrevRPL)
        XMLUtil.SaveAttribute(loNode, "PrevUPL", mdblPrevUPL)

        XMLUtil.SaveAttribute(loNode, "DayBuys", miDayBuys)
        XMLUtil.SaveAttribute(loNode, "DaySells", miDaySells)
        XMLUtil.SaveAttribute(loNode, "DayTotalBuyFillTicks", mdblDayTotalBuyFillTicks)
        XMLUtil.SaveAttribute(loNode, "DayTotalSellFillTicks", mdblDayTotalSellFillTicks)

        XMLUtil.SaveAttribute(loNode, "AverageOpenPrice", moAverageOpenPrice)
        XMLUtil.SaveAttribute(loNode, "TotalOpenPrice", moTotalOpenPrice)
        XMLUtil.SaveAttribute(loNode, "TotalBuyFillPrice", moTotalBuyFillPrice)
        XMLUtil.SaveAttribute(loNode, "TotalSellFillPrice", moTotalSellFillPrice)
        XMLUtil.SaveAttribute(loNode, "DayTotalBuyFillPrice", moDayTotalBuyFillPrice)
        XMLUtil.SaveAttribute(loNode, "DayTotalSellFillPrice", moDayTotalSellFillPrice)
        Return loNode.OuterXml
    End Function
End Class
