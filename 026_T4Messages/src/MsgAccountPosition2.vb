' Holds one account's position figures for a single market and contract, turns them into a
' versioned binary payload and an XML element, and rebuilds them from bytes written at any earlier
' payload version. Every property setter compares the new value with the stored one and raises the
' shared Changed flag only on a real difference, so a caller can tell whether anything moved.
' BuildMessageBytes always writes the newest layout, while ParseMessageBytes reads as much of it
' as MessageVersion covers, fills defaults for the rest, then clears Changed. The field order in
' those two methods must stay in step.
Imports System.IO
Imports System.Text

Public Class MsgAccountPosition2
    Inherits Message

    ''' <summary>
    ''' Version stamped on locally built messages and the layout BuildMessageBytes writes; each
    ''' parser block guarded by "MessageVersion &gt; n" is read only from payloads of version n+1 or
    ''' later, so a new field is appended to both methods under a new guard together with a raise of
    ''' this constant.
    ''' </summary>
    Private Const mciMessageVersion As Int16 = 16

    ''' <summary>
    ''' These identifiers are plain public fields, so assigning them never sets Changed;
    ''' ParseMessageBytes uppercases AccountID, while the builder writes whatever case it holds.
    ''' </summary>
    Public AccountID As String
    Public ExchangeID As String
    Public ContractID As String
    Public MarketID As String
    ''' <summary>
    ''' Backing fields are written straight to the stream and assigned straight from it, bypassing
    ''' the setters so that parsing never trips Changed.
    ''' </summary>
    Private miBuys As Int32
    Private miSells As Int32
    Private miWorkingBuys As Int32
    Private miWorkingSells As Int32
    Private mdblRPL As Double
    Private mdblOvernightUPL As Double
    Private mdblMargin As Double
    Private mdblMP As Double
    Private miOvernightPosition As Int32
    Private miDayBuys As Int32
    Private miDaySells As Int32
    Private mdblCurrencyRate As Double
    Private mdTradeDate As Date
    Private menRiskStatus As ContractRiskStatus
    ''' <summary>
    ''' Unlike its neighbours this backing field is public, so writing it directly skips the Premium
    ''' setter and leaves Changed as it was.
    ''' </summary>
    Public mdblPremium As Double
    Private miTotalOpenVolume As Int32
    Private mdblLongMP As Double
    Private mdblShortMP As Double
    Private mdblFeesAndCommissions As Double
    Private miPrevPosition As Int32
    Private mdblPrevMargin As Double
    Private mdblPrevRPL As Double
    Private mdblPrevUPL As Double

    ''' <summary>
    ''' Nullable so that a price never stored can be told apart from a stored zero; payloads below
    ''' version 10 leave the six fill and open prices at Nothing.
    ''' </summary>
    Private moAverageOpenPrice As Price?
    Private moTotalOpenPrice As Price?
    Private moTotalBuyFillPrice As Price?
    Private moTotalSellFillPrice As Price?
    Private moDayTotalBuyFillPrice As Price?
    Private moDayTotalSellFillPrice As Price?
    Private moTotalOvernightPrice As Price?
    Private mdMarginTime As Date
    Private mdblAlertingMargin As Double
    Private mdAlertingTime As Date
    Private mdecDayMargin As Decimal
    Private mdecFullMargin As Decimal
    Private mdecPreTradeMargin As Decimal
    Private msMarginDetails As String


    '! We use this flag to know whether a message
    '! has changed or not.
    Public Changed As Boolean = False

#Region "Properties"
    ''' <summary>
    ''' Same pattern as every setter below: assigning Buys = 5 when it already holds 5 does nothing,
    ''' while assigning 6 stores it and sets Changed to True; no setter ever resets Changed to
    ''' False.
    ''' </summary>
    Public Property Buys() As Integer
        Get
            Return miBuys
        End Get
        Set(ByVal piNewVal As Integer)
            If miBuys <> piNewVal Then
                miBuys = piNewVal
                Changed = True
            End If
        End Set
    End Property

    Public Property Sells() As Integer
        Get
            Return miSells
        End Get
        Set(ByVal piNewVal As Integer)
            If miSells <> piNewVal Then
                miSells = piNewVal
                Changed = True
            End If
        End Set
    End Property

    Public Property DayBuys() As Integer
        Get
            Return miDayBuys
        End Get
        Set(ByVal piNewVal As Integer)
            If miDayBuys <> piNewVal Then
                miDayBuys = piNewVal
                Changed = True
            End If
        End Set
    End Property

    Public Property DaySells() As Integer
        Get
            Return miDaySells
        End Get
        Set(ByVal piNewVal As Integer)
            If miDaySells <> piNewVal Then
                miDaySells = piNewVal
                Changed = True
            End If
        End Set
    End Property

    Public Property WorkingBuys() As Integer
        Get
            Return miWorkingBuys
        End Get
        Set(ByVal pVal As Integer)
            If miWorkingBuys <> pVal Then
                miWorkingBuys = pVal
                Changed = True
            End If
        End Set
    End Property

    Public Property WorkingSells() As Integer
        Get
            Return miWorkingSells
        End Get
        Set(ByVal pVal As Integer)
            If miWorkingSells <> pVal Then
                miWorkingSells = pVal
                Changed = True
            End If
        End Set
    End Property

    Public Property RPL() As Double
        Get
            Return mdblRPL
        End Get
        Set(ByVal pVal As Double)
            ' Doubles are compared with <>, so only an exactly equal value avoids raising Changed;
            ' NaN never equals itself and sets Changed on every assignment.
            If mdblRPL <> pVal Then
                mdblRPL = pVal
                Changed = True
            End If
        End Set
    End Property

    Public Property OvernightUPL() As Double
        Get
            Return mdblOvernightUPL
        End Get
        Set(ByVal pVal As Double)
            If mdblOvernightUPL <> pVal Then
                mdblOvernightUPL = pVal
                Changed = True
            End If
        End Set
    End Property

    Public Property Margin() As Double
        Get
            Return mdblMargin
        End Get
        Set(ByVal pVal As Double)
            If mdblMargin <> pVal Then
                mdblMargin = pVal
                Changed = True
            End If
        End Set
    End Property

    Public Property MarginDetails() As String
        Get
            Return msMarginDetails
        End Get
        Set(ByVal pVal As String)
            ' Nothing is turned into an empty string before comparing, so the field keeps a real
            ' string for the BinaryWriter.Write call in BuildMessageBytes, which throws on a null
            ' string.
            If pVal Is Nothing Then
                pVal = ""
            End If
            If msMarginDetails <> pVal Then
                msMarginDetails = pVal
                Changed = True
            End If
        End Set
    End Property

    Public Property MP() As Double
        Get
            Return mdblMP
        End Get
        Set(ByVal pVal As Double)
            If mdblMP <> pVal Then
                mdblMP = pVal
                Changed = True
            End If
        End Set
    End Property

    Public Property LongMP() As Double
        Get
            Return mdblLongMP
        End Get
        Set(ByVal pVal As Double)
            If mdblLongMP <> pVal Then
                mdblLongMP = pVal
                Changed = True
            End If
        End Set
    End Property

    Public Property ShortMP() As Double
        Get
            Return mdblShortMP
        End Get
        Set(ByVal pVal As Double)
            If mdblShortMP <> pVal Then
                mdblShortMP = pVal
                Changed = True
            End If
        End Set
    End Property

    Public Property OvernightPosition() As Integer
        Get
            Return miOvernightPosition
        End Get
        Set(ByVal pVal As Integer)
            If miOvernightPosition <> pVal Then
                miOvernightPosition = pVal
                Changed = True
            End If
        End Set
    End Property

    Public Property CurrencyRate() As Double
        Get
            Return mdblCurrencyRate
        End Get
        Set(ByVal pVal As Double)
            If mdblCurrencyRate <> pVal Then
                mdblCurrencyRate = pVal
                Changed = True
            End If
        End Set
    End Property

    Public Property TradeDate() As Date
        Get
            Return mdTradeDate
        End Get
        Set(ByVal pVal As Date)
            ' Date comparison looks at ticks only, so an equal date that differs just in Kind does
            ' not set Changed.
            If mdTradeDate <> pVal Then
                mdTradeDate = pVal
                Changed = True
            End If
        End Set
    End Property

    Public Property RiskStatus() As ContractRiskStatus
        Get
            Return menRiskStatus
        End Get
        Set(ByVal pVal As ContractRiskStatus)
            If menRiskStatus <> pVal Then
                menRiskStatus = pVal
                Changed = True
            End If
        End Set
    End Property

    Public Property Premium() As Double
        Get
            Return mdblPremium
        End Get
        Set(ByVal pVal As Double)
            If mdblPremium <> pVal Then
                mdblPremium = pVal
                Changed = True
            End If
        End Set
    End Property

    Public Property TotalOpenVolume() As Int32
        Get
            Return miTotalOpenVolume
        End Get
        Set(ByVal pVal As Int32)
            If miTotalOpenVolume <> pVal Then
                miTotalOpenVolume = pVal
                Changed = True
            End If
        End Set
    End Property

    Public Property FeesAndCommissions() As Double
        Get
            Return mdblFeesAndCommissions
        End Get
        Set(ByVal pVal As Double)
            If mdblFeesAndCommissions <> pVal Then
                mdblFeesAndCommissions = pVal
                Changed = True
            End If
        End Set
    End Property

    Public Property PrevPosition() As Int32
        Get
            Return miPrevPosition
        End Get
        Set(ByVal pVal As Int32)
            If miPrevPosition <> pVal Then
                miPrevPosition = pVal
                Changed = True
            End If
        End Set
    End Property


    Public Property PrevMargin() As Double
        Get
            Return mdblPrevMargin
        End Get
        Set(ByVal pVal As Double)
            If mdblPrevMargin <> pVal Then
                mdblPrevMargin = pVal
                Changed = True
            End If
        End Set
    End Property

    Public Property PrevRPL() As Double
        Get
            Return mdblPrevRPL
        End Get
        Set(ByVal pVal As Double)
            If mdblPrevRPL <> pVal Then
                mdblPrevRPL = pVal
                Changed = True
            End If
        End Set
    End Property

    Public Property PrevUPL() As Double
        Get
            Return mdblPrevUPL
        End Get
        Set(ByVal pVal As Double)
            If mdblPrevUPL <> pVal Then
                mdblPrevUPL = pVal
                Changed = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The getter returns Price.Zero when nothing is stored, so through this property an unset
    ''' price looks the same as a stored zero; the setter wraps the value, so after any assignment
    ''' HasValue is True.
    ''' </summary>
    Default Public Property AverageOpenPrice(ByVal poMarket As Price.IMarketConversion) As Price
        Get
            If moAverageOpenPrice.HasValue Then Return moAverageOpenPrice.Value Else Return Price.Zero
        End Get
        Set(ByVal pValue As Price)
            ' Nullable Equals returns False when nothing is stored yet and a real price arrives,
            ' so the first assignment always sets Changed, even for Price.Zero.
            If Not moAverageOpenPrice.Equals(pValue) Then
                moAverageOpenPrice = pValue
                Changed = True
            End If
        End Set
    End Property

    Public Property TotalOpenPrice(ByVal poMarket As Price.IMarketConversion) As Price
        Get
            If moTotalOpenPrice.HasValue Then Return moTotalOpenPrice.Value Else Return Price.Zero
        End Get
        Set(ByVal pVal As Price)
            If Not moTotalOpenPrice.Equals(pVal) Then
                moTotalOpenPrice = pVal
                Changed = True
            End If
        End Set
    End Property

    Public Property TotalBuyFillPrice(ByVal poMarket As Price.IMarketConversion) As Price
        Get
            If moTotalBuyFillPrice.HasValue Then Return moTotalBuyFillPrice.Value Else Return Price.Zero
        End Get
        Set(ByVal pVal As Price)
            If Not moTotalBuyFillPrice.Equals(pVal) Then
                moTotalBuyFillPrice = pVal
                Changed = True
            End If
        End Set
    End Property


    Public Property TotalSellFillPrice(ByVal poMarket As Price.IMarketConversion) As Price
        Get
            If moTotalSellFillPrice.HasValue Then Return moTotalSellFillPrice.Value Else Return Price.Zero
        End Get
        Set(ByVal pVal As Price)
            If Not moTotalSellFillPrice.Equals(pVal) Then
                moTotalSellFillPrice = pVal
                Changed = True
            End If
        End Set
    End Property


    Public Property DayTotalBuyFillPrice(ByVal poMarket As Price.IMarketConversion) As Price
        Get
            If moDayTotalBuyFillPrice.HasValue Then Return moDayTotalBuyFillPrice.Value Else Return Price.Zero
        End Get
        Set(ByVal pVal As Price)
            If Not moDayTotalBuyFillPrice.Equals(pVal) Then
                moDayTotalBuyFillPrice = pVal
                Changed = True
            End If
        End Set
    End Property


    Public Property DayTotalSellFillPrice(ByVal poMarket As Price.IMarketConversion) As Price
        Get
            If moDayTotalSellFillPrice.HasValue Then Return moDayTotalSellFillPrice.Value Else Return Price.Zero
        End Get
        Set(ByVal pVal As Price)
            If Not moDayTotalSellFillPrice.Equals(pVal) Then
                moDayTotalSellFillPrice = pVal
                Changed = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other prices this one exposes the nullable directly, so readers see Nothing
    ''' rather than Price.Zero and can assign Nothing to clear it.
    ''' </summary>
    Public Property TotalOvernightPrice() As Price?
        Get
            Return moTotalOvernightPrice
        End Get
        Set(ByVal pVal As Price?)
            If Not moTotalOvernightPrice.Equals(pVal) Then
                moTotalOvernightPrice = pVal
                Changed = True
            End If
        End Set
    End Property

    Public Property MarginTime() As Date
        Get
            Return mdMarginTime
        End Get
        Set(ByVal pVal As Date)
            If mdMarginTime <> pVal Then
                mdMarginTime = pVal
                Changed = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Both T500 properties read and write the same backing fields as AlertingMargin and
    ''' AlertingTime, so a value set through one name is seen through the other.
    ''' </summary>
    <Obsolete("T500 Decommissioned - Use AlertingMargin")>
    Public Property T500AlertingMargin() As Double
        Get
            Return mdblAlertingMargin
        End Get
        Set(ByVal pVal As Double)
            If mdblAlertingMargin <> pVal Then
                mdblAlertingMargin = pVal
                Changed = True
            End If
        End Set
    End Property

    <Obsolete("T500 Decommissioned - Use AlertingTime")>
    Public Property T500AlertingTime() As Date
        Get
            Return mdAlertingTime
        End Get
        Set(ByVal pVal As Date)
            If mdAlertingTime <> pVal Then
                mdAlertingTime = pVal
                Changed = True
            End If
        End Set
    End Property

    Public Property AlertingMargin() As Double
        Get
            Return mdblAlertingMargin
        End Get
        Set(ByVal pVal As Double)
            If mdblAlertingMargin <> pVal Then
                mdblAlertingMargin = pVal
                Changed = True
            End If
        End Set
    End Property

    Public Property AlertingTime() As Date
        Get
            Return mdAlertingTime
        End Get
        Set(ByVal pVal As Date)
            If mdAlertingTime <> pVal Then
                mdAlertingTime = pVal
                Changed = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The three Decimal margins go out through Write7BitDecimal and are read back only from
    ''' payloads of version 15 or later.
    ''' </summary>
    Public Property DayMargin() As Decimal
        Get
            Return mdecDayMargin
        End Get
        Set(ByVal pVal As Decimal)
            If mdecDayMargin <> pVal Then
                mdecDayMargin = pVal
                Changed = True
            End If
        End Set
    End Property

    Public Property FullMargin() As Decimal
        Get
            Return mdecFullMargin
        End Get
        Set(ByVal pVal As Decimal)
            If mdecFullMargin <> pVal Then
                mdecFullMargin = pVal
                Changed = True
            End If
        End Set
    End Property

    Public Property PreTradeMargin() As Decimal
        Get
            Return mdecPreTradeMargin
        End Get
        Set(ByVal pVal As Decimal)
            If mdecPreTradeMargin <> pVal Then
                mdecPreTradeMargin = pVal
                Changed = True
            End If
        End Set
    End Property

#End Region

#Region "Constructors"
    ''' <summary>
    ''' Outbound constructor: tags the message as AccountPosition2 in the Account category at the
    ''' current version 16.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.AccountPosition2, MessageCategory.Account, mciMessageVersion)
    End Sub

    ''' <summary>
    ''' Inbound constructor: the sender's version is passed alongside the current one so that the
    ''' bytes can be decoded with the layout they were written in.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.AccountPosition2, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True)
    End Sub

    ''' <summary>
    ''' Strings start empty rather than Nothing because BinaryWriter.Write(String) throws on
    ''' Nothing, and ExchangeID, ContractID and MarginDetails all pass through it in
    ''' BuildMessageBytes.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        ' default all strings to empty string
        AccountID = ""
        ExchangeID = ""
        ContractID = ""
        MarketID = ""
        msMarginDetails = ""
    End Sub
#End Region

#Region "ToBinary and ParseMessageData"
    ''' <summary>
    ''' Always emits the full version-16 layout in one fixed order that ParseMessageBytes reads
    ''' back; adding, removing or moving any write without the matching read shifts every later
    ''' field, and the UTF8 encoding must match the reader's.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemoryStream As New MemoryStream
        Dim oBWriter As New BinaryWriter(oMemoryStream, System.Text.Encoding.UTF8)
        ' AccountID and MarketID use the WriteShortString and ReadShortString pair, while the
        ' trailing strings use BinaryWriter's own length-prefixed format; each must be read back
        ' with its matching call.
        WriteShortString(oBWriter, AccountID)
        WriteShortString(oBWriter, MarketID)

        oBWriter.Write(miBuys)
        oBWriter.Write(miSells)
        oBWriter.Write(miWorkingBuys)
        oBWriter.Write(miWorkingSells)
        oBWriter.Write(mdblRPL)
        oBWriter.Write(mdblOvernightUPL)
        oBWriter.Write(mdblMargin)
        ' Each literal zero double fills a slot that the parser reads with a bare ReadDouble and
        ' throws away, keeping the offsets of all later fields in line with the reader.
        oBWriter.Write(CDbl(0))
        oBWriter.Write(miOvernightPosition)
        oBWriter.Write(mdblCurrencyRate)
        oBWriter.Write(CDbl(0))
        oBWriter.Write(CDbl(0))
        ' TradeDate is stored as raw Int64 ticks and rebuilt with New Date(ticks), so its Kind
        ' comes back as Unspecified.
        oBWriter.Write(mdTradeDate.Ticks)
        oBWriter.Write(mdblMP)
        oBWriter.Write(mdblPremium)
        ' Pairs with the ReadDouble that comes before TotalOpenVolume in the version-4 block.
        oBWriter.Write(CDbl(0))
        oBWriter.Write(miTotalOpenVolume)
        oBWriter.Write(mdblFeesAndCommissions)
        oBWriter.Write(mdblLongMP)
        oBWriter.Write(mdblShortMP)
        oBWriter.Write(miPrevPosition)
        oBWriter.Write(mdblPrevMargin)
        oBWriter.Write(mdblPrevRPL)
        oBWriter.Write(mdblPrevUPL)
        oBWriter.Write(miDayBuys)
        oBWriter.Write(miDaySells)
        ' Pairs with the two doubles the parser skips for payloads above version 8.
        oBWriter.Write(CDbl(0))
        oBWriter.Write(CDbl(0))

        ' The six prices match the version-10 block; the zero 7-bit integer and
        ' TotalOvernightPrice after them match the version-11 block.
        WritePrice(oBWriter, moAverageOpenPrice)
        WritePrice(oBWriter, moTotalOpenPrice)
        WritePrice(oBWriter, moTotalBuyFillPrice)
        WritePrice(oBWriter, moTotalSellFillPrice)
        WritePrice(oBWriter, moDayTotalBuyFillPrice)
        WritePrice(oBWriter, moDayTotalSellFillPrice)
        Write7BitInt(oBWriter, 0) '! Was miUnderlyingDecimals
        WritePrice(oBWriter, moTotalOvernightPrice)
        ' The enum goes out as a 7-bit integer of its underlying value and is cast back from
        ' Read7BitInt in the version-12 block.
        Write7BitInt(oBWriter, menRiskStatus)

        ' This group matches the version-13 block, and ExchangeID and ContractID after it match
        ' the version-14 block.
        Write7BitDatetime(oBWriter, mdMarginTime)
        oBWriter.Write(mdblAlertingMargin)
        Write7BitDatetime(oBWriter, mdAlertingTime)
        oBWriter.Write(ExchangeID)
        oBWriter.Write(ContractID)

        ' Version-15 block; MarginDetails comes last and is read only from version 16 onward.
        Write7BitDecimal(oBWriter, mdecDayMargin)
        Write7BitDecimal(oBWriter, mdecFullMargin)
        Write7BitDecimal(oBWriter, mdecPreTradeMargin)
        oBWriter.Write(MarginDetails)

        ' ToArray copies the whole stream content regardless of the current position.
        Dim bData() As Byte = oMemoryStream.ToArray
        Return bData
    End Function

    ''' <summary>
    ''' Reads fields in the builder's order and stops at the first block that the payload's
    ''' MessageVersion does not cover. For a version 9 payload, reading runs through DayBuys,
    ''' DaySells and the two skipped doubles; the six prices become Nothing, RiskStatus its zero
    ''' value, ExchangeID, ContractID and MarginDetails empty, and no bytes past that point are
    ''' read.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim oMemoryStream As New MemoryStream(pbData)
        Dim oBReader As New BinaryReader(oMemoryStream, System.Text.Encoding.UTF8)

        ' Uppercasing happens only here, so an ID set locally in lower case is sent as it is and
        ' comes back in upper case.
        AccountID = UCase(ReadShortString(oBReader))
        MarketID = ReadShortString(oBReader)

        miBuys = oBReader.ReadInt32
        miSells = oBReader.ReadInt32
        miWorkingBuys = oBReader.ReadInt32
        miWorkingSells = oBReader.ReadInt32
        mdblRPL = oBReader.ReadDouble
        mdblOvernightUPL = oBReader.ReadDouble
        mdblMargin = oBReader.ReadDouble
        ' The value is discarded, but the read must still happen to move the stream past the eight
        ' bytes the builder wrote as zero.
        oBReader.ReadDouble()
        miOvernightPosition = oBReader.ReadInt32
        mdblCurrencyRate = oBReader.ReadDouble
        oBReader.ReadDouble()
        oBReader.ReadDouble()
        mdTradeDate = New Date(oBReader.ReadInt64)
        If MessageVersion > 1 Then
            mdblMP = oBReader.ReadDouble
        Else
            mdblMP = 0
        End If
        If MessageVersion > 2 Then
            mdblPremium = oBReader.ReadDouble
        Else
            mdblPremium = 0
        End If

        If MessageVersion > 3 Then
            ' Skips the zero double that sits before TotalOpenVolume in the version-4 layout.
            oBReader.ReadDouble()
            miTotalOpenVolume = oBReader.ReadInt32
        Else
            miTotalOpenVolume = 0
        End If

        If MessageVersion > 4 Then
            mdblFeesAndCommissions = oBReader.ReadDouble
        Else
            mdblFeesAndCommissions = 0
        End If

        If MessageVersion > 5 Then
            mdblLongMP = oBReader.ReadDouble
            mdblShortMP = oBReader.ReadDouble
        Else
            mdblLongMP = 0
            mdblShortMP = 0
        End If

        If MessageVersion > 6 Then
            miPrevPosition = oBReader.ReadInt32
            mdblPrevMargin = oBReader.ReadDouble
            mdblPrevRPL = oBReader.ReadDouble
            mdblPrevUPL = oBReader.ReadDouble
        Else
            miPrevPosition = 0
            mdblPrevMargin = 0
            mdblPrevRPL = 0
            mdblPrevUPL = 0
        End If

        If MessageVersion > 7 Then
            miDayBuys = oBReader.ReadInt32
            miDaySells = oBReader.ReadInt32
        Else
            miDayBuys = 0
            miDaySells = 0
        End If


        If MessageVersion > 8 Then
            oBReader.ReadDouble() 'deprecated Last Sale
            oBReader.ReadDouble() 'deprecated Last Op
        End If

        If MessageVersion > 9 Then
            moAverageOpenPrice = ReadPrice(oBReader)
            moTotalOpenPrice = ReadPrice(oBReader)
            moTotalBuyFillPrice = ReadPrice(oBReader)
            moTotalSellFillPrice = ReadPrice(oBReader)
            moDayTotalBuyFillPrice = ReadPrice(oBReader)
            moDayTotalSellFillPrice = ReadPrice(oBReader)
        Else

            ' Assigning Nothing to a Price? leaves it without a value, so the getters report
            ' Price.Zero.
            moAverageOpenPrice = Nothing
            moTotalOpenPrice = Nothing
            moTotalBuyFillPrice = Nothing
            moTotalSellFillPrice = Nothing
            moDayTotalBuyFillPrice = Nothing
            moDayTotalSellFillPrice = Nothing
        End If

        ' Reads and drops the 7-bit integer that the builder always writes as 0, then the
        ' overnight price; below version 11 TotalOvernightPrice is not assigned here.
        If MessageVersion > 10 Then
            Read7BitInt(oBReader) 'miUnderlyingDecimals
            moTotalOvernightPrice = ReadPrice(oBReader)
        End If

        If MessageVersion > 11 Then
            menRiskStatus = Read7BitInt(oBReader)
        Else
            ' Assigning Nothing to an enum gives its zero value, not a null.
            menRiskStatus = Nothing
        End If

        If MessageVersion > 12 Then
            mdMarginTime = Read7BitDatetime(oBReader)
            Dim dblAlertingMargin = oBReader.ReadDouble
            mdblAlertingMargin = dblAlertingMargin
            mdAlertingTime = Read7BitDatetime(oBReader)
        End If

        ' These use BinaryReader.ReadString, the length-prefixed format that
        ' BinaryWriter.Write(String) produces.
        If MessageVersion > 13 Then
            ExchangeID = oBReader.ReadString()
            ContractID = oBReader.ReadString()
        Else
            ExchangeID = ""
            ContractID = ""
        End If

        If MessageVersion > 14 Then
            mdecDayMargin = Read7BitDecimal(oBReader)
            mdecFullMargin = Read7BitDecimal(oBReader)
            mdecPreTradeMargin = Read7BitDecimal(oBReader)
        End If

        If MessageVersion > 15 Then
            msMarginDetails = oBReader.ReadString
        Else
            msMarginDetails = ""
        End If
        ' When parsing, these values are not changed, and changed should remain false
        Changed = False
    End Sub
#End Region

#Region "ToXML and ParseXML"
    ''' <summary>
    ''' Produces a single element named after MessageType with one attribute per field, in an order
    ''' unrelated to the binary layout and without the zero placeholders; RiskStatus goes out as its
    ''' integer value.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String

        Dim oXML As New System.Xml.XmlDocument
        Dim oRoot As System.Xml.XmlNode

        ' The root is attached to a throwaway document only so that attributes can be added; just
        ' its OuterXml is returned.
        oRoot = oXML.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        oXML.AppendChild(oRoot)

        XMLUtil.SaveAttribute(oRoot, "AccountID", AccountID)
        XMLUtil.SaveAttribute(oRoot, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(oRoot, "ContractID", ContractID)
        XMLUtil.SaveAttribute(oRoot, "MarketID", MarketID)
        XMLUtil.SaveAttribute(oRoot, "Buys", miBuys)
        XMLUtil.SaveAttribute(oRoot, "Sells", miSells)
        XMLUtil.SaveAttribute(oRoot, "WorkingBuys", miWorkingBuys)
        XMLUtil.SaveAttribute(oRoot, "WorkingSells", miWorkingSells)
        XMLUtil.SaveAttribute(oRoot, "RPL", mdblRPL)
        XMLUtil.SaveAttribute(oRoot, "OvernightUPL", mdblOvernightUPL)
        XMLUtil.SaveAttribute(oRoot, "Margin", mdblMargin)
        XMLUtil.SaveAttribute(oRoot, "MP", mdblMP)
        XMLUtil.SaveAttribute(oRoot, "LongMP", mdblLongMP)
        XMLUtil.SaveAttribute(oRoot, "ShortMP", mdblShortMP)
        XMLUtil.SaveAttribute(oRoot, "OvernightPosition", miOvernightPosition)
        XMLUtil.SaveAttribute(oRoot, "TotalOvernightPrice", moTotalOvernightPrice)
        XMLUtil.SaveAttribute(oRoot, "CurrencyRate", mdblCurrencyRate)
        XMLUtil.SaveAttribute(oRoot, "TradeDate", mdTradeDate)
        XMLUtil.SaveAttribute(oRoot, "RiskStatus", CInt(menRiskStatus))
        XMLUtil.SaveAttribute(oRoot, "Premium", mdblPremium)
        XMLUtil.SaveAttribute(oRoot, "TotalOpenVolume", miTotalOpenVolume)
        XMLUtil.SaveAttribute(oRoot, "FeesAndCommissions", mdblFeesAndCommissions)
        XMLUtil.SaveAttribute(oRoot, "PrevPosition", miPrevPosition)
        XMLUtil.SaveAttribute(oRoot, "PrevMargin", mdblPrevMargin)
        XMLUtil.SaveAttribute(oRoot, "PrevRPL", mdblPrevRPL)
        XMLUtil.SaveAttribute(oRoot, "PrevUPL", mdblPrevUPL)
        XMLUtil.SaveAttribute(oRoot, "DayBuys", miDayBuys)
        XMLUtil.SaveAttribute(oRoot, "DaySells", miDaySells)
        XMLUtil.SaveAttribute(oRoot, "AverageOpenPrice", moAverageOpenPrice)
        XMLUtil.SaveAttribute(oRoot, "TotalOpenPrice", moTotalOpenPrice)
        XMLUtil.SaveAttribute(oRoot, "TotalBuyFillPrice", moTotalBuyFillPrice)
        XMLUtil.SaveAttribute(oRoot, "TotalSellFillPrice", moTotalSellFillPrice)
        XMLUtil.SaveAttribute(oRoot, "DayTotalBuyFillPrice", moDayTotalBuyFillPrice)
        XMLUtil.SaveAttribute(oRoot, "DayTotalSellFillPrice", moDayTotalSellFillPrice)
        XMLUtil.SaveAttribute(oRoot, "MarginTime", mdMarginTime)
        XMLUtil.SaveAttribute(oRoot, "AlertingMargin", mdblAlertingMargin)
        XMLUtil.SaveAttribute(oRoot, "AlertingTime", mdAlertingTime)
        XMLUtil.SaveAttribute(oRoot, "DayMargin", mdecDayMargin)
        XMLUtil.SaveAttribute(oRoot, "FullMargin", mdecFullMargin)
        XMLUtil.SaveAttribute(oRoot, "PreTradeMargin", mdecPreTradeMargin)
        XMLUtil.SaveAttribute(oRoot, "MarginDetails", msMarginDetails)
        Return oRoot.OuterXml
    End Function
#End Region

End Class
