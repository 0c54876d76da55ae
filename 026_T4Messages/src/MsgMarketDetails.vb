' Holds the full description of one market and carries it as a message: MsgMarketBase supplies the
' message plumbing, while this class owns the field values, a binary layout and an XML rendering.
' Property setters record real differences in two flags: Changed for any difference, and
' ClientChanged for those meant for clients. BuildMessageBytes fills unset price fields with
' defaults and writes a fixed field order. ParseMessageBytes reads that order back, reading later
' fields only when MessageVersion is high enough. ApplyChanges merges a newer copy, IsDetailsNewer
' decides whether a copy is worth merging, and the nested LegItem and LegList classes hold
' strategy legs keyed by index.
Option Strict On

Imports System.IO
Imports System.Xml
Imports System.Text
Imports Newtonsoft.Json

Public Class MsgMarketDetails
    Inherits MsgMarketBase
    ''' <summary>
    ''' Version written by the parameterless constructor. ParseMessageBytes reads each trailing
    ''' field only when MessageVersion is above the step that field was added in. A new trailing
    ''' field therefore needs this raised by one, plus a matching step at the end of both byte
    ''' methods.
    ''' </summary>
    Private Const mciMessageVersion As Short = 18

#Region "Local Variables"

    ''' <summary>
    ''' Raised by any field difference. The Changed property also clears ClientChanged whenever it
    ''' is set back to False.
    ''' </summary>
    Private mbChanged As Boolean
    ''' <summary>
    ''' Raised only by differences meant for clients. Some setters, such as MarketRef, SecurityGroup
    ''' and ExchangeDelistDate, raise Changed alone and leave this untouched.
    ''' </summary>
    Private mbClientChanged As Boolean
    Private msDescription As String
    Private msExchangeID As String
    Private msContractID As String
    Private miExpiryDate As Int32
    ''' <summary>
    ''' The four Date fields travel as Int64 ticks, so the reader rebuilds them with an unspecified
    ''' DateTimeKind.
    ''' </summary>
    Private mdLastTradingDate As Date
    Private mdDelistDate As Date
    Private mdExchangeDelistDate As Date
    Private mdActivationDate As Date
    Private miNumerator As Int32
    Private miDenominator As Int32
    Private msPriceCode As String
    Private mdblTickValue As Double
    Private msRTSPriceCode As String
    Private miRTSNumerator As Int32
    Private miRTSDenominator As Int32
    Private mdblRTSTickValue As Double
    ''' <summary>
    ''' Starts at -1 from InitMessageData, meaning not yet known. BuildMessageBytes replaces any
    ''' negative value with one derived from the denominator before writing.
    ''' </summary>
    Private miDecimals As Int32
    ''' <summary>
    ''' A zero increment counts as unset and is derived from numerator and denominator at build
    ''' time. Any code that changes this field must also clear mdecPointValue.
    ''' </summary>
    Private moMinPriceIncrement As Price
    Private miOrderTypes As Int32
    Private menContractType As ContractType
    Private menStrategyType As StrategyType
    Private msMarketRef As String
    Private miRealDecimals As Int32
    Private miDisplayDecimals As Int32
    Private miClearingDecimals As Int32
    Private miVolumeIncrement As Int32
    Private mdblStrategyRatio As Double
    Private mbDisabled As Boolean
    Private msGroup As String
    Private msMarketRef2 As String
    Private msDetails As String
    Private msVTT As String
    Private msUnderlyingMarketID As String
    Private mdLastUpdateTime As Date
    Private mdLastClientUpdateTime As Date
    Private mdblMaintIntraMargin As Double
    Private mdblMaintMargin As Double
    Private mdblMaintVolScan As Double
    ''' <summary>
    ''' Nullable prices, where Nothing is a distinct value. Equality tests on them therefore go
    ''' through Nullable.Equals rather than an operator.
    ''' </summary>
    Private moMinCabPrice As System.Nullable(Of Price)
    Private moStrikePrice As System.Nullable(Of Price)
    Private msSecurityGroup As String
    ''' <summary>
    ''' Written with BinaryWriter.Write(String) as a length-prefixed string, unlike the other
    ''' strings, which go through WriteShortString. It must therefore be read back with ReadString.
    ''' </summary>
    Private msExchangeDetailsJSON As String

#End Region

    ''' <summary>
    ''' Resets the price scaling to a neutral one-to-one setup and clears the cached point value, so
    ''' PointValue is recomputed from these values. It writes the fields directly, so neither
    ''' Changed nor ClientChanged is raised.
    ''' </summary>
    Public Sub InitPriceDetails()
        miNumerator = 1
        miDenominator = 1
        mdblTickValue = 1
        moMinPriceIncrement = New Price(1D)
        mdecPointValue = Nothing
        miDecimals = 0
    End Sub

#Region "Constructors"

    ''' <summary>
    ''' Builds an empty message at the current version, ready to be filled in through the
    ''' properties.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.MarketDetails, MessageCategory.Depth, MsgMarketDetails.mciMessageVersion)
    End Sub

    ''' <summary>
    ''' Passes the received version, the current version and the raw bytes to the base.
    ''' ParseMessageBytes then reads trailing fields according to MessageVersion.
    ''' </summary>
    Public Sub New(
            piMessageVersion As Int16,
            pbData As Byte()
        )
        MyBase.New(MessageType.MarketDetails, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, True)
    End Sub

#End Region

    ''' <summary>
    ''' Gives each string field an empty value, so comparisons and WriteShortString do not meet
    ''' Nothing from these fields. It also starts a fresh LegList owned by this message, sets a
    ''' volume increment of one and marks decimals as unknown with -1. Change flags are not touched.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        msDescription = ""
        msExchangeID = ""
        msContractID = ""
        msPriceCode = ""
        msRTSPriceCode = ""
        msMarketRef = ""
        miVolumeIncrement = 1
        mbDisabled = False
        msGroup = ""
        msMarketRef2 = ""
        msDetails = ""
        msVTT = ""
        msUnderlyingMarketID = ""
        moLegs = New LegList(Me)
        miDecimals = -1
        msSecurityGroup = ""
        msExchangeDetailsJSON = ""
    End Sub

#Region "Properties"

    ''' <summary>
    ''' Setting True leaves ClientChanged as it is, which is why each setter raises mbClientChanged
    ''' itself. Setting False clears both flags, so one assignment acknowledges all pending changes.
    ''' </summary>
    Public Property Changed() As Boolean
        Get
            Return mbChanged
        End Get
        Set(Value As Boolean)
            If (mbChanged <> Value) Then
                mbChanged = Value
                If (Value = False) Then
                    mbClientChanged = False
                End If
            End If
        End Set
    End Property
    Public Property ClientChanged() As Boolean
        Get
            Return mbClientChanged
        End Get
        Set(Value As Boolean)
            mbClientChanged = Value
        End Set
    End Property

    ''' <summary>
    ''' Timestamps raise no change flag, so updating them alone never marks the details as changed.
    ''' </summary>
    Public Property LastUpdateTime() As Date
        Get
            Return mdLastUpdateTime
        End Get
        Set(Value As Date)
            If mdLastUpdateTime <> Value Then
                mdLastUpdateTime = Value
            End If
        End Set
    End Property
    Public Property LastClientUpdateTime() As Date
        Get
            Return mdLastClientUpdateTime
        End Get
        Set(Value As Date)
            If mdLastClientUpdateTime <> Value Then
                mdLastClientUpdateTime = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Pattern shared by most setters below: only a real difference writes the field and raises
    ''' both flags. Assigning the same value again, as ApplyChanges does for most fields, leaves the
    ''' flags as they were.
    ''' </summary>
    Public Property Description() As String
        Get
            Return msDescription
        End Get
        Set(Value As String)
            If (msDescription <> Value) Then
                msDescription = Value
                Changed = True
                mbClientChanged = True
            End If
        End Set
    End Property

    Public Property ExchangeID() As String
        Get
            Return msExchangeID
        End Get
        Set(Value As String)
            If (msExchangeID <> Value) Then
                msExchangeID = Value
                Changed = True
                mbClientChanged = True
            End If
        End Set
    End Property

    Public Property ContractID() As String
        Get
            Return msContractID
        End Get
        Set(Value As String)
            If (msContractID <> Value) Then
                msContractID = Value
                Changed = True
                mbClientChanged = True
            End If
        End Set
    End Property

    Public Property ExpiryDate() As Int32
        Get
            Return miExpiryDate
        End Get
        Set(Value As Int32)
            If (miExpiryDate <> Value) Then
                miExpiryDate = Value
                Changed = True
                mbClientChanged = True
            End If
        End Set
    End Property

    Public Property LastTradingDate() As Date
        Get
            Return mdLastTradingDate
        End Get
        Set(Value As Date)
            If (mdLastTradingDate <> Value) Then
                mdLastTradingDate = Value
                Changed = True
                mbClientChanged = True
            End If
        End Set
    End Property

    Public Property DelistDate() As Date
        Get
            Return mdDelistDate
        End Get
        Set(Value As Date)
            If (mdDelistDate <> Value) Then
                mdDelistDate = Value
                Changed = True
                mbClientChanged = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Unlike the neighbouring dates, a difference here raises Changed but not ClientChanged.
    ''' </summary>
    Public Property ExchangeDelistDate() As Date
        Get
            Return mdExchangeDelistDate
        End Get
        Set(Value As Date)
            If (mdExchangeDelistDate <> Value) Then
                mdExchangeDelistDate = Value
                Changed = True
            End If
        End Set
    End Property

    Public Property ActivationDate() As Date
        Get
            Return mdActivationDate
        End Get
        Set(Value As Date)
            If (mdActivationDate <> Value) Then
                mdActivationDate = Value
                Changed = True
                mbClientChanged = True
            End If
        End Set
    End Property

    Public Property VolumeIncrement() As Int32
        Get
            Return miVolumeIncrement
        End Get
        Set(Value As Int32)
            If (miVolumeIncrement <> Value) Then
                miVolumeIncrement = Value
                Changed = True
                mbClientChanged = True
            End If
        End Set
    End Property

    Public Property StrategyRatio() As Double
        Get
            Return mdblStrategyRatio
        End Get
        Set(Value As Double)
            If (mdblStrategyRatio <> Value) Then
                mdblStrategyRatio = Value
                Changed = True
                mbClientChanged = True
            End If
        End Set
    End Property

    <Obsolete("Numerator Not needed when all clients are on 4.7.15")>
    Public ReadOnly Property Numerator() As Int32
        Get
            Return miNumerator
        End Get
    End Property
    ''' <summary>
    ''' Sets the numerator and its RTS counterpart together. Comparing an Int32 with Nothing tests
    ''' for zero, so a zero RTS numerator takes the main value. Example: SetNumerator(4, 0) stores 4
    ''' in both fields, while SetNumerator(4, 8) stores 4 and 8. Each field raises the flags only if
    ''' it actually differs.
    ''' </summary>
    <Obsolete("Numerator Not needed when all clients are on 4.7.15")>
    Public Sub SetNumerator(piNumerator As Int32,
                            piRTSNumerator As Int32)
        If (miNumerator <> piNumerator) Then
            miNumerator = piNumerator
            Changed = True
            mbClientChanged = True
        End If
        Dim liRTSNumerator As Int32 = piRTSNumerator
        If liRTSNumerator = Nothing Then
            liRTSNumerator = piNumerator
        End If
        If (miRTSNumerator <> liRTSNumerator) Then
            miRTSNumerator = liRTSNumerator
            Changed = True
            mbClientChanged = True
        End If
    End Sub

    <Obsolete("Denominator Not needed when all clients are on 4.7.15")>
    Public ReadOnly Property Denominator() As Int32
        Get
            Return miDenominator
        End Get
    End Property
    ''' <summary>
    ''' Same pairing as SetNumerator: a zero RTS denominator falls back to piDenominator.
    ''' BuildMessageBytes writes the RTS block only for a positive RTS denominator, so this fallback
    ''' keeps the block present whenever the main denominator is positive.
    ''' </summary>
    <Obsolete("Denominator Not needed when all clients are on 4.7.15")>
    Public Sub SetDenominator(piDenominator As Int32,
                              piRTSDenominator As Int32)
        If (miDenominator <> piDenominator) Then
            miDenominator = piDenominator
            Changed = True
            mbClientChanged = True
        End If
        Dim liRTSDenominator As Int32 = piRTSDenominator
        If liRTSDenominator = Nothing Then
            liRTSDenominator = piDenominator
        End If
        If (miRTSDenominator <> liRTSDenominator) Then
            miRTSDenominator = liRTSDenominator
            Changed = True
            mbClientChanged = True
        End If
    End Sub

    Public ReadOnly Property PriceCode() As String
        Get
            Return msPriceCode
        End Get
    End Property
    ''' <summary>
    ''' A null, empty or whitespace RTS price code takes psPriceCode, mirroring the zero fallback of
    ''' the numeric pairs.
    ''' </summary>
    Public Sub SetPriceCode(psPriceCode As String,
                            psRTSPriceCode As String)
        If (msPriceCode <> psPriceCode) Then
            msPriceCode = psPriceCode
            Changed = True
            mbClientChanged = True
        End If
        Dim lsRTSPriceCode As String = psRTSPriceCode
        If String.IsNullOrWhiteSpace(lsRTSPriceCode) Then
            lsRTSPriceCode = psPriceCode
        End If
        If (msRTSPriceCode <> lsRTSPriceCode) Then
            msRTSPriceCode = lsRTSPriceCode
            Changed = True
            mbClientChanged = True
        End If
    End Sub

    Public ReadOnly Property TickValue() As Double
        Get
            Return mdblTickValue
        End Get
    End Property
    ''' <summary>
    ''' Only a change in the main tick value clears mdecPointValue, since PointValue is computed
    ''' from mdblTickValue and the increment alone. A zero RTS tick value takes pdblTickValue,
    ''' because comparing a Double with Nothing tests for 0.0.
    ''' </summary>
    Public Sub SetTickValue(pdblTickValue As Double,
                            pdblRTSTickValue As Double)
        If (mdblTickValue <> pdblTickValue) Then
            mdblTickValue = pdblTickValue
            mdecPointValue = Nothing
            Changed = True
            mbClientChanged = True
        End If
        Dim ldblRTSTickValue As Double = pdblRTSTickValue
        If ldblRTSTickValue = Nothing Then
            ldblRTSTickValue = pdblTickValue
        End If
        If (mdblRTSTickValue <> ldblRTSTickValue) Then
            mdblRTSTickValue = ldblRTSTickValue
            Changed = True
            mbClientChanged = True
        End If
    End Sub

    Public Property OrderTypes() As Int32
        Get
            Return miOrderTypes
        End Get
        Set(Value As Int32)
            If (miOrderTypes <> Value) Then
                miOrderTypes = Value
                Changed = True
                mbClientChanged = True
            End If
        End Set
    End Property

    Public Property ContractType() As ContractType
        Get
            Return menContractType
        End Get
        Set(Value As ContractType)
            If (menContractType <> Value) Then
                menContractType = Value
                Changed = True
                mbClientChanged = True
            End If
        End Set
    End Property

    Public Property StrategyType() As StrategyType
        Get
            Return menStrategyType
        End Get
        Set(Value As StrategyType)
            If (menStrategyType <> Value) Then
                menStrategyType = Value
                Changed = True
                mbClientChanged = True
            End If
        End Set
    End Property


    <Obsolete("RTS Not needed when all clients are on 4.7")>
    Public ReadOnly Property RTSPriceCode() As String
        Get
            Return msRTSPriceCode
        End Get
    End Property
    <Obsolete("RTS Not needed when all clients are on 4.7")>
    Public ReadOnly Property RTSNumerator() As Int32
        Get
            Return miRTSNumerator
        End Get
    End Property
    <Obsolete("RTS Not needed when all clients are on 4.7")>
    Public ReadOnly Property RTSDenominator() As Int32
        Get
            Return miRTSDenominator
        End Get
    End Property
    <Obsolete("RTS Not needed when all clients are on 4.7")>
    Public ReadOnly Property RTSTickValue() As Double
        Get
            Return mdblRTSTickValue
        End Get
    End Property

    ''' <summary>
    ''' Raises Changed only; a reference change is not flagged to clients.
    ''' </summary>
    Public Property MarketRef() As String
        Get
            Return msMarketRef
        End Get
        Set(Value As String)
            If (msMarketRef <> Value) Then
                msMarketRef = Value
                Changed = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Json.NET view of the legs. The getter hands out a new list built from the enumerator, so
    ''' Replace makes the deserializer build its own list and pass it to the setter, instead of
    ''' adding items to that throwaway copy. The setter rebuilds the LegList using list positions as
    ''' indices, so the order of the JSON array becomes the leg index. Each added leg raises both
    ''' change flags.
    ''' </summary>
    <JsonProperty(PropertyName:="legs", ObjectCreationHandling:=ObjectCreationHandling.Replace)>
    Public Property JsonLegs() As List(Of LegItem)
        Get
            Return moLegs.ToList
        End Get
        Set(value As List(Of LegItem))
            moLegs = New LegList(Me)
            For liLegNo As Int32 = 0 To value.Count - 1
                Dim loLeg As LegItem = value(liLegNo)
                moLegs.Add(liLegNo, loLeg.MarketID, loLeg.ExpiryDate, loLeg.Volume, loLeg.MarketRef, loLeg.Delta, loLeg.Price, loLeg.Group)
            Next
        End Set
    End Property
    ''' <summary>
    ''' Excluded from JSON because JsonLegs already carries the same legs.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property Legs() As LegList
        Get
            Return moLegs
        End Get
    End Property

    Public Property RealDecimals() As Int32
        Get
            Return miRealDecimals
        End Get
        Set(Value As Int32)
            If (miRealDecimals <> Value) Then
                miRealDecimals = Value
                Changed = True
                mbClientChanged = True
            End If
        End Set
    End Property

    Public Property DisplayDecimals() As Int32
        Get
            Return miDisplayDecimals
        End Get
        Set(Value As Int32)
            If (miDisplayDecimals <> Value) Then
                miDisplayDecimals = Value
                Changed = True
                mbClientChanged = True
            End If
        End Set
    End Property

    Public Property ClearingDecimals() As Int32
        Get
            Return miClearingDecimals
        End Get
        Set(Value As Int32)
            If (miClearingDecimals <> Value) Then
                miClearingDecimals = Value
                Changed = True
                mbClientChanged = True
            End If
        End Set
    End Property

    Public Property Disabled() As Boolean
        Get
            Return mbDisabled
        End Get
        Set(Value As Boolean)
            If (mbDisabled <> Value) Then
                mbDisabled = Value
                Changed = True
                mbClientChanged = True
            End If
        End Set
    End Property

    Public Property Group() As String
        Get
            Return msGroup
        End Get
        Set(Value As String)
            If (msGroup <> Value) Then
                msGroup = Value
                Changed = True
                mbClientChanged = True
            End If
        End Set
    End Property

    Public Property MarketRef2() As String
        Get
            Return msMarketRef2
        End Get
        Set(Value As String)
            If (msMarketRef2 <> Value) Then
                msMarketRef2 = Value
                Changed = True
            End If
        End Set
    End Property

    Public Property Details() As String
        Get
            Return msDetails
        End Get
        Set(Value As String)
            If (msDetails <> Value) Then
                msDetails = Value
                Changed = True
                mbClientChanged = True
            End If
        End Set
    End Property

    Public Property VTT() As String
        Get
            Return msVTT
        End Get
        Set(Value As String)
            If (msVTT <> Value) Then
                msVTT = Value
                Changed = True
                mbClientChanged = True
            End If
        End Set
    End Property

    Public Property UnderlyingMarketID() As String
        Get
            Return msUnderlyingMarketID
        End Get
        Set(Value As String)
            If (msUnderlyingMarketID <> Value) Then
                msUnderlyingMarketID = Value
                Changed = True
                mbClientChanged = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Margins accept only positive values; zero or negative assignments are ignored, so this
    ''' setter can never clear a margin once it is set. ParseMessageBytes writes the field directly
    ''' and can still store zero.
    ''' </summary>
    Public Property MaintIntraMargin() As Double
        Get
            Return mdblMaintIntraMargin
        End Get
        Set(Value As Double)
            If (mdblMaintIntraMargin <> Value) AndAlso (Value > 0) Then
                mdblMaintIntraMargin = Value
                Changed = True
                mbClientChanged = True
            End If
        End Set
    End Property

    Public Property MaintMargin() As Double
        Get
            Return mdblMaintMargin
        End Get
        Set(Value As Double)
            If (mdblMaintMargin <> Value) AndAlso (Value > 0) Then
                mdblMaintMargin = Value
                Changed = True
                mbClientChanged = True
            End If
        End Set
    End Property

    Public Property MaintVolScan() As Double
        Get
            Return mdblMaintVolScan
        End Get
        Set(Value As Double)
            If (mdblMaintVolScan <> Value) AndAlso (Value > 0) Then
                mdblMaintVolScan = Value
                Changed = True
                mbClientChanged = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nullable.Equals treats two Nothing values as equal and Nothing against a price as different.
    ''' Both clearing and setting the price therefore count as changes.
    ''' </summary>
    Public Property MinCabPrice() As System.Nullable(Of Price)
        Get
            Return moMinCabPrice
        End Get
        Set(value As System.Nullable(Of Price))
            If (moMinCabPrice.Equals(value) = False) Then
                moMinCabPrice = value
                Changed = True
                mbClientChanged = True
            End If
        End Set
    End Property

    Public Property StrikePrice() As System.Nullable(Of Price)
        Get
            Return moStrikePrice
        End Get
        Set(value As System.Nullable(Of Price))
            If (moStrikePrice.Equals(value) = False) Then
                moStrikePrice = value
                Changed = True
                mbClientChanged = True
            End If
        End Set
    End Property
    ''' <summary>
    ''' Decimals and SetDecimals have the same effect. A negative value left here is replaced at
    ''' build time by one derived from the denominator.
    ''' </summary>
    Public Property Decimals() As Int32
        Get
            Return miDecimals
        End Get
        Set(Value As Int32)
            If (miDecimals <> Value) Then
                miDecimals = Value
                Changed = True
                mbClientChanged = True
            End If
        End Set
    End Property
    Public Sub SetDecimals(piDecimals As Int32)
        If (miDecimals <> piDecimals) Then
            miDecimals = piDecimals
            Changed = True
            mbClientChanged = True
        End If
    End Sub
    ''' <summary>
    ''' Clearing mdecPointValue keeps PointValue in step with the new increment; without it,
    ''' PointValue would keep returning the value derived from the old increment.
    ''' </summary>
    Public Property MinPriceIncrement() As Price
        Get
            Return moMinPriceIncrement
        End Get
        Set(value As Price)
            If (moMinPriceIncrement.Equals(value) = False) Then
                moMinPriceIncrement = value
                mdecPointValue = Nothing
                Changed = True
                mbClientChanged = True
            End If
        End Set
    End Property
    ''' <summary>
    ''' Same effect as the MinPriceIncrement setter, but the test uses the Price inequality operator
    ''' rather than Equals.
    ''' </summary>
    Public Sub SetMinPriceIncrement(poMinPriceIncrement As Price)
        If (moMinPriceIncrement <> poMinPriceIncrement) Then
            moMinPriceIncrement = poMinPriceIncrement
            mdecPointValue = Nothing
            Changed = True
            mbClientChanged = True
        End If
    End Sub

    ''' <summary>
    ''' Cache for PointValue, where Nothing means stale. Each path in this class that changes
    ''' mdblTickValue or moMinPriceIncrement sets it back to Nothing, including the defaults applied
    ''' in BuildMessageBytes.
    ''' </summary>
    Private mdecPointValue As Decimal?
    ''' <summary>
    ''' Computed on the first read after a change, using Price.TickValueToPointValue on the tick
    ''' value and the minimum price increment. It is then served from the cache until one of those
    ''' two changes.
    ''' </summary>
    Public ReadOnly Property PointValue() As Decimal
        Get
            If mdecPointValue Is Nothing Then
                mdecPointValue = Price.TickValueToPointValue(mdblTickValue, moMinPriceIncrement)
            End If
            Return CType(mdecPointValue, Decimal)
        End Get
    End Property

    ''' <summary>
    ''' Raises Changed only, like ExchangeDetailsJSON below.
    ''' </summary>
    Public Property SecurityGroup() As String
        Get
            Return msSecurityGroup
        End Get
        Set(Value As String)
            If (msSecurityGroup <> Value) Then
                msSecurityGroup = Value
                Changed = True
            End If
        End Set
    End Property

    Public Property ExchangeDetailsJSON() As String
        Get
            Return msExchangeDetailsJSON
        End Get
        Set(Value As String)
            If (msExchangeDetailsJSON <> Value) Then
                msExchangeDetailsJSON = Value
                Changed = True
            End If
        End Set
    End Property


#End Region

#Region "Byte Messaging"

    ''' <summary>
    ''' Serializes the message into a fixed binary layout that ParseMessageBytes reads back in the
    ''' same order. Before writing, it fills unset price fields on the instance itself without
    ''' raising change flags, so building also modifies the object. The order of those fill steps
    ''' matters: numerator, denominator and tick value become 1 first, so the RTS fields copied from
    ''' them get 1 rather than 0. The increment and decimals are then derived from already corrected
    ''' values.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim lbResult As Byte()
        Dim loStream As New IO.MemoryStream
        Dim loWriter As New IO.BinaryWriter(loStream, Encoding.UTF8)
        ' Example: a numerator of 0 and a denominator of 0 become 1 and 1, so a zero increment
        ' later becomes Price.NumeratorToMinPriceIncrement(1, 1).
        If miNumerator = 0 Then
            miNumerator = 1
        End If
        If miDenominator = 0 Then
            miDenominator = 1
        End If
        ' Tick value feeds PointValue, so its cache is cleared when the default is applied.
        If mdblTickValue = 0 Then
            mdblTickValue = 1
            mdecPointValue = Nothing
        End If
        If miRTSNumerator = 0 Then
            miRTSNumerator = miNumerator
        End If
        If miRTSDenominator = 0 Then
            miRTSDenominator = miDenominator
        End If
        If mdblRTSTickValue = 0 Then
            mdblRTSTickValue = mdblTickValue
        End If
        If String.IsNullOrWhiteSpace(msRTSPriceCode) Then
            msRTSPriceCode = msPriceCode
        End If
        ' A zero Price means no increment was given. It is rebuilt from the corrected numerator
        ' and denominator, and the point value cache is dropped.
        If moMinPriceIncrement = 0L Then
            moMinPriceIncrement = Price.NumeratorToMinPriceIncrement(miNumerator, miDenominator)
            mdecPointValue = Nothing
        End If
        ' Catches the -1 set by InitMessageData, and any other negative value, before decimals are
        ' written.
        If miDecimals < 0 Then
            miDecimals = Price.DenominatorToDecimals(miDenominator)
        End If

        ' The field order here is the wire format. Everything from MarketID through VTT is read
        ' unconditionally. Each field after VTT belongs to a version step and must stay in the
        ' same order as the version tests in ParseMessageBytes.
        Try
            Message.WriteShortString(loWriter, MarketID)                                   ' MarketID

            Message.WriteShortString(loWriter, msDescription)
            Message.WriteShortString(loWriter, msExchangeID)
            Message.WriteShortString(loWriter, msContractID)
            ' Expiry is a plain Int32, while dates go out as Int64 ticks.
            loWriter.Write(miExpiryDate)
            loWriter.Write(mdLastTradingDate.Ticks)

            loWriter.Write(miNumerator)
            loWriter.Write(miDenominator)
            Message.WriteShortString(loWriter, msPriceCode)

            loWriter.Write(mdblTickValue)
            loWriter.Write(miOrderTypes)
            ' Contract and strategy types are written as one byte each, so their numeric values
            ' have to fit in a byte.
            Message.WriteInt(loWriter, CInt(menContractType), Message.IntSize.Byte)
            Message.WriteInt(loWriter, CInt(menStrategyType), Message.IntSize.Byte)

            ' The RTS denominator is written first and doubles as a presence marker. The RTS price
            ' code, numerator and tick value follow only when it is positive; otherwise the reader
            ' copies the main values.
            loWriter.Write(miRTSDenominator)
            If miRTSDenominator > 0 Then
                Message.WriteShortString(loWriter, msRTSPriceCode)
                loWriter.Write(miRTSNumerator)
                loWriter.Write(mdblRTSTickValue)
            End If

            Message.WriteShortString(loWriter, msMarketRef)

            loWriter.Write(miRealDecimals)
            ' Leg data is spread over four sections of the stream: ID, volume and reference here;
            ' delta and price after the update time; group after the exchange delist date; and
            ' expiry at the very end. Each section loops over indices 0 to Count-1, writing empty
            ' placeholders for a missing index so the sections stay the same length.
            loWriter.Write(moLegs.Count)

            For liLegNo As Int32 = 0 To moLegs.Count - 1
                ' The leg indexer returns Nothing for an index that has no entry rather than
                ' throwing, which is what lets this branch write placeholders.
                If moLegs(liLegNo) IsNot Nothing Then
                    Message.WriteShortString(loWriter, moLegs(liLegNo).MarketID)
                    loWriter.Write(moLegs(liLegNo).Volume)
                    Message.WriteShortString(loWriter, moLegs(liLegNo).MarketRef)
                Else
                    Message.WriteShortString(loWriter, "")
                    loWriter.Write(0)
                    Message.WriteShortString(loWriter, "")
                End If
            Next liLegNo
            loWriter.Write(miVolumeIncrement)
            loWriter.Write(mdblStrategyRatio)
            Message.WriteBoolean(loWriter, mbDisabled)
            Message.WriteShortString(loWriter, msGroup)
            Message.WriteShortString(loWriter, msMarketRef2)
            Message.WriteShortString(loWriter, msDetails)
            Message.WriteShortString(loWriter, msVTT)

            loWriter.Write(miDisplayDecimals)
            loWriter.Write(mdLastUpdateTime.Ticks)
            ' Second leg section, read back only when MessageVersion is above 3.
            For liLegNo As Int32 = 0 To moLegs.Count - 1
                If moLegs(liLegNo) IsNot Nothing Then
                    Message.WriteShortString(loWriter, moLegs(liLegNo).Delta)
                    Message.WritePrice(loWriter, moLegs(liLegNo).Price)
                Else
                    Message.WriteShortString(loWriter, "")
                    Message.WriteShortString(loWriter, "")
                End If
            Next
            Message.WriteShortString(loWriter, msUnderlyingMarketID)
            loWriter.Write(mdLastClientUpdateTime.Ticks)
            loWriter.Write(mdblMaintIntraMargin)
            loWriter.Write(mdblMaintMargin)
            loWriter.Write(mdActivationDate.Ticks)
            loWriter.Write(miClearingDecimals)
            loWriter.Write(mdDelistDate.Ticks)
            loWriter.Write(mdExchangeDelistDate.Ticks)
            ' Third leg section; each group is written as a single byte.
            For liLegNo As Int32 = 0 To moLegs.Count - 1
                If moLegs(liLegNo) IsNot Nothing Then
                    Message.WriteInt(loWriter, moLegs(liLegNo).Group, Message.IntSize.Byte)
                Else
                    Message.WriteInt(loWriter, 0, Message.IntSize.Byte)
                End If
            Next
            Message.WritePrice(loWriter, moMinCabPrice)
            Message.WritePrice(loWriter, moStrikePrice)
            ' Decimals and increment use the Message 7-bit writers. They are read back by
            ' Read7BitInt and Read7BitPrice when MessageVersion is above 13.
            Message.Write7BitInt(loWriter, miDecimals)
            Message.Write7BitPrice(loWriter, moMinPriceIncrement)
            Message.WriteShortString(loWriter, msSecurityGroup)
            ' Plain BinaryWriter string, length-prefixed and encoded as UTF-8 by this writer, and
            ' read back with ReadString.
            loWriter.Write(msExchangeDetailsJSON)
            loWriter.Write(mdblMaintVolScan)
            ' Fourth leg section, holding the expiry per leg, read only when MessageVersion is
            ' above 17.
            For liLegNo As Int32 = 0 To moLegs.Count - 1
                If moLegs(liLegNo) IsNot Nothing Then
                    loWriter.Write(moLegs(liLegNo).ExpiryDate)
                Else
                    loWriter.Write(0)
                End If
            Next

            lbResult = loStream.ToArray
        Catch ex As Exception
            ' The wrapping exception's message is the ToXML text of this instance, so a failed
            ' build reports the values being written.
            Throw New Exception(ToXML(), ex)
        End Try

        Return lbResult
    End Function

    ''' <summary>
    ''' Reads the layout written by BuildMessageBytes. The base block is always present; each later
    ''' field is read only when MessageVersion is above the step it was added in, and older messages
    ''' get fixed or derived defaults instead. Leg fields arrive in separate sections, so they are
    ''' gathered into arrays and turned into LegItems only after the group section. Because the leg
    ''' list starts empty, each leg added raises Changed and ClientChanged on this instance.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData As Byte())
        Dim loStream As New IO.MemoryStream(pbData)
        Dim loReader As New IO.BinaryReader(loStream, Encoding.UTF8)
        ' A fresh list is needed, since Add would otherwise compare against legs left from
        ' initialization or an earlier parse.
        moLegs = New LegList(Me)
        MarketID = Message.ReadShortString(loReader)
        msDescription = Message.ReadShortString(loReader)
        msExchangeID = Message.ReadShortString(loReader)
        msContractID = Message.ReadShortString(loReader)
        miExpiryDate = loReader.ReadInt32
        mdLastTradingDate = New Date(loReader.ReadInt64)

        miNumerator = loReader.ReadInt32
        miDenominator = loReader.ReadInt32
        msPriceCode = Message.ReadShortString(loReader)

        mdblTickValue = loReader.ReadDouble
        miOrderTypes = loReader.ReadInt32
        menContractType = CType(Message.ReadInt(loReader, Message.IntSize.Byte), ContractType)
        menStrategyType = CType(Message.ReadInt(loReader, Message.IntSize.Byte), StrategyType)

        miRTSDenominator = loReader.ReadInt32
        ' A non-positive RTS denominator means the RTS block was not written, so the RTS fields
        ' copy the main ones.
        If miRTSDenominator > 0 Then
            msRTSPriceCode = Message.ReadShortString(loReader)
            miRTSNumerator = loReader.ReadInt32
            mdblRTSTickValue = loReader.ReadDouble
        Else
            miRTSDenominator = miDenominator
            msRTSPriceCode = msPriceCode
            miRTSNumerator = miNumerator
            mdblRTSTickValue = mdblTickValue
        End If
        msMarketRef = Message.ReadShortString(loReader)

        miRealDecimals = loReader.ReadInt32

        Dim liCount As Int32 = loReader.ReadInt32
        ' Each leg takes at least the four bytes of its volume, so a count above the remaining
        ' length divided by four cannot be valid. Rejecting it here keeps a corrupt count from
        ' sizing the arrays below. Example: with 40 bytes left, at most 10 legs are accepted.
        If liCount < 0 OrElse liCount > (loStream.Length - loStream.Position) \ 4 Then
            Throw New InvalidDataException(String.Format("Invalid leg count: {0}", liCount))
        End If
        ' With a count of zero these arrays are empty, since an upper bound of -1 declares no
        ' elements, and each leg loop below is skipped.
        Dim lasLegID(liCount - 1) As String
        Dim laiLegVolume(liCount - 1) As Int32
        Dim lasLegMarketRef(liCount - 1) As String
        Dim lasLegDelta(liCount - 1) As String
        Dim laoPrice(liCount - 1) As System.Nullable(Of Price)
        Dim laiGroup(liCount - 1) As Int32

        For liLegNo As Int32 = 0 To liCount - 1
            lasLegID(liLegNo) = Message.ReadShortString(loReader)
            laiLegVolume(liLegNo) = loReader.ReadInt32
            lasLegMarketRef(liLegNo) = Message.ReadShortString(loReader)
        Next liLegNo

        miVolumeIncrement = loReader.ReadInt32
        mdblStrategyRatio = loReader.ReadDouble

        mbDisabled = Message.ReadBoolean(loReader)                                     ' Boolean
        msGroup = Message.ReadShortString(loReader)                                    ' Short String

        msMarketRef2 = Message.ReadShortString(loReader)
        msDetails = Message.ReadShortString(loReader)
        msVTT = Message.ReadShortString(loReader)

        ' From here on, each field is guarded by the version it was added in. The else branches
        ' supply the value an older writer implies.
        If MessageVersion > 1 Then
            miDisplayDecimals = loReader.ReadInt32
        Else
            miDisplayDecimals = 0
        End If
        If MessageVersion > 2 Then
            mdLastUpdateTime = New Date(loReader.ReadInt64)
        Else
            ' Messages too old to carry an update time are stamped with the current time from
            ' HighResolutionDateTime.
            mdLastUpdateTime = HighResolutionDateTime.Now
        End If
        ' For older messages, delta and price stay Nothing in their arrays and reach the legs that
        ' way.
        If MessageVersion > 3 Then
            For liLegNo As Int32 = 0 To liCount - 1
                lasLegDelta(liLegNo) = Message.ReadShortString(loReader)
                laoPrice(liLegNo) = Message.ReadPrice(loReader)
            Next liLegNo
        End If

        If MessageVersion > 4 Then
            msUnderlyingMarketID = Message.ReadShortString(loReader)
        Else
            msUnderlyingMarketID = ""
        End If

        If MessageVersion > 5 Then
            mdLastClientUpdateTime = New Date(loReader.ReadInt64)
        Else
            mdLastClientUpdateTime = HighResolutionDateTime.Now
        End If
        If MessageVersion > 6 Then
            mdblMaintIntraMargin = loReader.ReadDouble
            mdblMaintMargin = loReader.ReadDouble
        Else
            mdblMaintIntraMargin = 0
            mdblMaintMargin = 0
        End If

        If MessageVersion > 7 Then
            mdActivationDate = New Date(loReader.ReadInt64)
        Else
            ' Defaults to the minimum Date, built from 0 ticks.
            mdActivationDate = New Date(0)
        End If

        If MessageVersion > 8 Then
            miClearingDecimals = loReader.ReadInt32
        Else
            miClearingDecimals = 0
        End If

        If MessageVersion > 9 Then
            mdDelistDate = New Date(loReader.ReadInt64)
            mdExchangeDelistDate = New Date(loReader.ReadInt64)
        Else
            ' Without stored delist dates, both fall back to the last trading date.
            mdDelistDate = mdLastTradingDate
            mdExchangeDelistDate = mdLastTradingDate
        End If

        If MessageVersion > 10 Then
            For liLegNo As Int32 = 0 To liCount - 1
                laiGroup(liLegNo) = Message.ReadInt(loReader, Message.IntSize.Byte)
            Next liLegNo
        End If

        ' Legs are added only now, after the group section, so each LegItem is built once with all
        ' its fields. Expiry is passed as 0 here and set at the end if present.
        For liLegNo As Int32 = 0 To liCount - 1
            moLegs.Add(liLegNo, lasLegID(liLegNo), 0, laiLegVolume(liLegNo),
                       lasLegMarketRef(liLegNo), lasLegDelta(liLegNo), laoPrice(liLegNo), laiGroup(liLegNo))
        Next
        ' When absent from older messages, MinCabPrice and StrikePrice keep whatever value the
        ' instance already had.
        If MessageVersion > 11 Then
            moMinCabPrice = Message.ReadPrice(loReader)
        End If
        If MessageVersion > 12 Then
            moStrikePrice = Message.ReadPrice(loReader)
        End If
        If MessageVersion > 13 Then
            miDecimals = Message.Read7BitInt(loReader)
            moMinPriceIncrement = Message.Read7BitPrice(loReader)
        Else
            ' Older messages carry no decimals or increment, so both are derived from the
            ' numerator and denominator just read, as BuildMessageBytes would fill them.
            miDecimals = Price.DenominatorToDecimals(miDenominator)
            moMinPriceIncrement = Price.NumeratorToMinPriceIncrement(miNumerator, miDenominator)
        End If
        If MessageVersion > 14 Then
            msSecurityGroup = Message.ReadShortString(loReader)
        Else
            msSecurityGroup = ""
        End If
        If MessageVersion > 15 Then
            msExchangeDetailsJSON = loReader.ReadString
        Else
            msExchangeDetailsJSON = ""
        End If
        If MessageVersion > 16 Then
            mdblMaintVolScan = loReader.ReadDouble
        Else
            ' Nothing assigned to a Double is 0.0.
            mdblMaintVolScan = Nothing
        End If
        If MessageVersion > 17 Then
            ' Expiry is written straight onto the LegItems already added, bypassing LegList.Add,
            ' so it raises no change flag. Indices 0 to Count-1 all exist because the loop above
            ' added them consecutively.
            For liLegNo As Int32 = 0 To moLegs.Count - 1
                moLegs(liLegNo).ExpiryDate = loReader.ReadInt32
            Next
        End If

    End Sub

#End Region

#Region "XML Messaging"

    ''' <summary>
    ''' Renders each field as an attribute of one element named after the message type, with a Leg
    ''' child for each index. Numerator and denominator come straight from the fields rather than
    ''' the obsolete properties. As in the binary layout, RTS attributes are written only when the
    ''' RTS denominator is positive. If an attribute throws, an Exception child records the error,
    ''' and the XML built so far is still returned.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim loXMLDoc As New XmlDocument()
        Dim loXMLData As XmlNode = loXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")

        loXMLDoc.AppendChild(loXMLData)
        Try
            XMLUtil.SaveAttribute(loXMLData, "MarketID", MarketID)
            XMLUtil.SaveAttribute(loXMLData, "Description", Description)
            XMLUtil.SaveAttribute(loXMLData, "ExchangeID", ExchangeID)
            XMLUtil.SaveAttribute(loXMLData, "ContractID", ContractID)
            XMLUtil.SaveAttribute(loXMLData, "ExpiryDate", ExpiryDate)
            XMLUtil.SaveAttribute(loXMLData, "LastTradingDate", LastTradingDate)
            XMLUtil.SaveAttribute(loXMLData, "DelistDate", DelistDate)
            XMLUtil.SaveAttribute(loXMLData, "ExchangeDelistDate", ExchangeDelistDate)
            XMLUtil.SaveAttribute(loXMLData, "ActivationDate", ActivationDate)
            XMLUtil.SaveAttribute(loXMLData, "Numerator", miNumerator)
            XMLUtil.SaveAttribute(loXMLData, "Denominator", miDenominator)
            XMLUtil.SaveAttribute(loXMLData, "PriceCode", PriceCode)
            XMLUtil.SaveAttribute(loXMLData, "TickValue", TickValue)
            XMLUtil.SaveAttribute(loXMLData, "OrderTypes", OrderTypes)
            XMLUtil.SaveAttribute(loXMLData, "ContractType", CInt(ContractType))
            XMLUtil.SaveAttribute(loXMLData, "StrategyType", CInt(StrategyType))
            If (miRTSDenominator > 0) Then
                XMLUtil.SaveAttribute(loXMLData, "RTSPriceCode", msRTSPriceCode)
                XMLUtil.SaveAttribute(loXMLData, "RTSNumerator", miRTSNumerator)
                XMLUtil.SaveAttribute(loXMLData, "RTSDenominator", miRTSDenominator)
                XMLUtil.SaveAttribute(loXMLData, "RTSTickValue", mdblRTSTickValue)
            End If
            XMLUtil.SaveAttribute(loXMLData, "MarketRef", MarketRef)
            XMLUtil.SaveAttribute(loXMLData, "RealDecimals", RealDecimals)
            XMLUtil.SaveAttribute(loXMLData, "DisplayDecimals", DisplayDecimals)
            XMLUtil.SaveAttribute(loXMLData, "ClearingDecimals", ClearingDecimals)
            XMLUtil.SaveAttribute(loXMLData, "VolumeIncrement", VolumeIncrement)
            XMLUtil.SaveAttribute(loXMLData, "StrategyRatio", StrategyRatio)
            XMLUtil.SaveAttribute(loXMLData, "Disabled", Disabled)
            XMLUtil.SaveAttribute(loXMLData, "Group", Group)
            XMLUtil.SaveAttribute(loXMLData, "MarketRef2", MarketRef2)
            XMLUtil.SaveAttribute(loXMLData, "Details", Details)
            XMLUtil.SaveAttribute(loXMLData, "VTT", VTT)
            XMLUtil.SaveAttribute(loXMLData, "UnderlyingMarketID", UnderlyingMarketID)
            XMLUtil.SaveAttribute(loXMLData, "MaintIntraMargin", MaintIntraMargin)
            XMLUtil.SaveAttribute(loXMLData, "MaintMargin", MaintMargin)
            XMLUtil.SaveAttribute(loXMLData, "MaintVolScan", MaintVolScan)
            XMLUtil.SaveAttribute(loXMLData, "LastUpdateTime", LastUpdateTime)
            XMLUtil.SaveAttribute(loXMLData, "LastClientUpdateTime", LastClientUpdateTime)
            XMLUtil.SaveAttribute(loXMLData, "MinCabPrice", MinCabPrice)
            XMLUtil.SaveAttribute(loXMLData, "StrikePrice", StrikePrice)
            XMLUtil.SaveAttribute(loXMLData, "Decimals", Decimals)
            XMLUtil.SaveAttribute(loXMLData, "MinPriceIncrement", MinPriceIncrement)
            XMLUtil.SaveAttribute(loXMLData, "SecurityGroup", SecurityGroup)
            XMLUtil.SaveAttribute(loXMLData, "ExchangeDetailsJSON", ExchangeDetailsJSON)
            ' A missing leg index still gets a Leg element, marked with a placeholder MarketID so
            ' gaps show in the output.
            For liLegNo As Int32 = 0 To moLegs.Count - 1
                Dim loLegXML As XmlNode = loXMLDoc.CreateNode(XmlNodeType.Element, "Leg", "")
                loXMLData.AppendChild(loLegXML)
                Dim loLeg As LegItem = moLegs(liLegNo)
                If loLeg IsNot Nothing Then
                    XMLUtil.SaveAttribute(loLegXML, "MarketID", loLeg.MarketID)
                    XMLUtil.SaveAttribute(loLegXML, "ExpiryDate", loLeg.ExpiryDate)
                    XMLUtil.SaveAttribute(loLegXML, "Volume", loLeg.Volume)
                    XMLUtil.SaveAttribute(loLegXML, "MarketRef", loLeg.MarketRef)
                    XMLUtil.SaveAttribute(loLegXML, "Delta", loLeg.Delta)
                    XMLUtil.SaveAttribute(loLegXML, "Price", loLeg.Price)
                    XMLUtil.SaveAttribute(loLegXML, "Group", loLeg.Group)
                Else
                    XMLUtil.SaveAttribute(loLegXML, "MarketID", "Leg=Nothing!")
                End If
            Next liLegNo
        Catch ex As Exception
            Dim loXMLEx As XmlNode

            loXMLEx = loXMLDoc.CreateNode(XmlNodeType.Element, "Exception", "")
            loXMLData.AppendChild(loXMLEx)

            XMLUtil.SaveAttribute(loXMLEx, "Exception", ex.ToString)
        End Try

        Return loXMLData.OuterXml
    End Function

#End Region

    ''' <summary>
    ''' Most fields go through their setters, so only real differences raise Changed and
    ''' ClientChanged. Margins of zero or less leave the current margin in place. The other
    ''' price fields are copied straight into the backing fields, so a difference there raises
    ''' no flag, while decimals and the min price increment go through their setters.
    ''' </summary>
    Public Sub ApplyChanges(poNew As MsgMarketDetails)
        If poNew IsNot Nothing Then
            ActivationDate = poNew.ActivationDate
            ClearingDecimals = poNew.ClearingDecimals
            ContractID = poNew.ContractID
            ContractType = poNew.ContractType
            DelistDate = poNew.DelistDate
            Description = poNew.Description
            Details = poNew.Details
            Disabled = poNew.Disabled
            DisplayDecimals = poNew.DisplayDecimals
            ExchangeDelistDate = poNew.ExchangeDelistDate
            ExchangeID = poNew.ExchangeID
            ExpiryDate = poNew.ExpiryDate
            Group = poNew.Group
            LastTradingDate = poNew.LastTradingDate
            MaintIntraMargin = poNew.MaintIntraMargin
            MaintMargin = poNew.MaintMargin
            MaintVolScan = poNew.MaintVolScan
            MarketID = poNew.MarketID
            MarketIdent = poNew.MarketIdent
            MarketRef = poNew.MarketRef
            MarketRef2 = poNew.MarketRef2
            OrderTypes = poNew.OrderTypes
            RealDecimals = poNew.RealDecimals
            StrategyRatio = poNew.StrategyRatio
            StrategyType = poNew.StrategyType
            ' Copied field to field, bypassing the Set methods and their zero fallbacks. Zero
            ' values from poNew are therefore kept here and filled in only when this instance is
            ' next built.
            miNumerator = poNew.miNumerator    ' Numerator
            miRTSNumerator = poNew.miRTSNumerator   ' RTSNumerator
            miDenominator = poNew.miDenominator   ' Denominator
            miRTSDenominator = poNew.miRTSDenominator   ' RTSDenominator
            msPriceCode = poNew.msPriceCode   ' PriceCode
            msRTSPriceCode = poNew.msRTSPriceCode   ' RTSPriceCode
            mdblTickValue = poNew.mdblTickValue   ' TickValue
            mdblRTSTickValue = poNew.mdblRTSTickValue   ' RTSTickValue
            ' These go through the Set methods, so a difference raises both flags and a new
            ' increment clears the point value cache.
            SetDecimals(poNew.miDecimals)
            SetMinPriceIncrement(poNew.moMinPriceIncrement)
            UnderlyingMarketID = poNew.UnderlyingMarketID
            VolumeIncrement = poNew.VolumeIncrement
            VTT = poNew.VTT
            MinCabPrice = poNew.MinCabPrice
            StrikePrice = poNew.StrikePrice
            Decimals = poNew.Decimals
            MinPriceIncrement = poNew.MinPriceIncrement
            SecurityGroup = poNew.SecurityGroup
            ExchangeDetailsJSON = poNew.ExchangeDetailsJSON
            ' Needed because the tick value was copied into its field directly, bypassing
            ' SetTickValue, which is the path that would otherwise clear the cache.
            mdecPointValue = Nothing
            ' Legs are copied only when the indices in poNew run without gaps from 0, which
            ' Validate checks. Add updates or inserts by index and removes nothing, so an index
            ' present here but absent in poNew keeps its old leg.
            If String.IsNullOrWhiteSpace(poNew.Legs.Validate) Then
                For liLegNo As Int32 = 0 To poNew.Legs.Count - 1
                    Dim loLeg As LegItem = poNew.Legs(liLegNo)
                    Legs.Add(liLegNo, loLeg.MarketID, loLeg.ExpiryDate, loLeg.Volume, loLeg.MarketRef, loLeg.Delta, loLeg.Price, loLeg.Group)
                Next
            End If
            TagDataCopyFrom(poNew)
            'Update the last update time because these are the latest details from the client
            LastClientUpdateTime = poNew.LastClientUpdateTime
            ' Timestamps are taken from poNew after the fields and legs; their setters raise no
            ' flag.
            LastUpdateTime = poNew.LastUpdateTime
            ResetTagAge()
            Unprepared()
        End If
    End Sub

    ''' <summary>
    ''' Decides whether poOther should replace these details. A copy stamped more than five minutes
    ''' later always wins, and a copy not stamped later never does. In between, it wins only if some
    ''' compared field differs. Example: a copy stamped seven minutes later returns True even with
    ''' identical fields, one three minutes later with identical fields returns False, and one a
    ''' minute earlier returns False whatever its content. Leg expiry dates are not among the
    ''' compared fields.
    ''' </summary>
    Public Function IsDetailsNewer(poOther As MsgMarketDetails) As Boolean
        If poOther Is Nothing Then
            Return False
        ElseIf poOther.LastUpdateTime > LastUpdateTime.AddMinutes(5) Then
            Return True
            'Don't Compare changed flag because it is probably different because we are sorting it, but it is probably the same
        ElseIf poOther.LastUpdateTime <= LastUpdateTime Then
            Return False
        ElseIf ActivationDate <> poOther.ActivationDate Then
            Return True
        ElseIf ClearingDecimals <> poOther.ClearingDecimals Then
            Return True
        ElseIf ContractID <> poOther.ContractID Then
            Return True
        ElseIf ContractType <> poOther.ContractType Then
            Return True
        ElseIf DelistDate <> poOther.DelistDate Then
            Return True
        ElseIf miDenominator <> poOther.miDenominator Then
            Return True
        ElseIf miRTSDenominator <> poOther.miRTSDenominator Then
            Return True
        ElseIf Description <> poOther.Description Then
            Return True
        ElseIf Details <> poOther.Details Then
            Return True
        ElseIf Disabled <> poOther.Disabled Then
            Return True
        ElseIf DisplayDecimals <> poOther.DisplayDecimals Then
            Return True
        ElseIf ExchangeDelistDate <> poOther.ExchangeDelistDate Then
            Return True
        ElseIf ExchangeID <> poOther.ExchangeID Then
            Return True
        ElseIf ExpiryDate <> poOther.ExpiryDate Then
            Return True
        ElseIf Group <> poOther.Group Then
            Return True
        ElseIf LastTradingDate <> poOther.LastTradingDate Then
            Return True
        ElseIf MaintIntraMargin <> poOther.MaintIntraMargin Then
            Return True
        ElseIf MaintMargin <> poOther.MaintMargin Then
            Return True
        ElseIf MaintVolScan <> poOther.MaintVolScan Then
            Return True
        ElseIf MarketID <> poOther.MarketID Then
            Return True
        ElseIf MarketRef <> poOther.MarketRef Then
            Return True
        ElseIf MarketRef2 <> poOther.MarketRef2 Then
            Return True
        ElseIf miNumerator <> poOther.miNumerator Then
            Return True
        ElseIf miRTSNumerator <> poOther.miRTSNumerator Then
            Return True
        ElseIf OrderTypes <> poOther.OrderTypes Then
            Return True
        ElseIf PriceCode <> poOther.PriceCode Then
            Return True
        ElseIf msRTSPriceCode <> poOther.msRTSPriceCode Then
            Return True
        ElseIf RealDecimals <> poOther.RealDecimals Then
            Return True
        ElseIf StrategyRatio <> poOther.StrategyRatio Then
            Return True
        ElseIf StrategyType <> poOther.StrategyType Then
            Return True
        ElseIf TickValue <> poOther.TickValue Then
            Return True
        ElseIf mdblRTSTickValue <> poOther.mdblRTSTickValue Then
            Return True
        ElseIf UnderlyingMarketID <> poOther.UnderlyingMarketID Then
            Return True
        ElseIf VolumeIncrement <> poOther.VolumeIncrement Then
            Return True
        ElseIf VTT <> poOther.VTT Then
            Return True
        ElseIf Not MinCabPrice.Equals(poOther.MinCabPrice) Then
            Return True
        ElseIf Not StrikePrice.Equals(poOther.StrikePrice) Then
            Return True
        ElseIf Decimals <> poOther.Decimals Then
            Return True
        ElseIf Not MinPriceIncrement.Equals(poOther.MinPriceIncrement) Then
            Return True
        ElseIf SecurityGroup <> poOther.SecurityGroup Then
            Return True
        ElseIf ExchangeDetailsJSON <> poOther.ExchangeDetailsJSON Then
            Return True
        ElseIf Legs.Count <> poOther.Legs.Count Then
            Return True
        Else
            For liLegNo As Int32 = 0 To Legs.Count - 1
                Dim loLeg As LegItem = Legs(liLegNo)
                Dim loOtherLeg As LegItem = poOther.Legs(liLegNo)
                If loLeg.Delta <> loOtherLeg.Delta Then
                    Return True
                ElseIf loLeg.Group <> loOtherLeg.Group Then
                    Return True
                ElseIf loLeg.MarketID <> loOtherLeg.MarketID Then
                    Return True
                ElseIf loLeg.MarketRef <> loOtherLeg.MarketRef Then
                    Return True
                ElseIf Not loLeg.Price.Equals(loOtherLeg.Price) Then
                    Return True
                ElseIf loLeg.Volume <> loOtherLeg.Volume Then
                    Return True
                End If
            Next
            Return False
        End If
    End Function
    ''' <summary>
    ''' Plain data for one strategy leg. The public parameterless constructor lets Json.NET create
    ''' items for JsonLegs, while LegList builds its items through the Friend constructor.
    ''' </summary>
    Public Class LegItem
        Private _MarketID As String = ""
        Public Property MarketID() As String
            Get
                Return _MarketID
            End Get
            Set(value As String)
                _MarketID = value
            End Set
        End Property
        Private _ExpiryDate As Int32 = 0
        Public Property ExpiryDate() As Int32
            Get
                Return _ExpiryDate
            End Get
            Set(value As Int32)
                _ExpiryDate = value
            End Set
        End Property
        Private _MarketRef As String = ""
        Public Property MarketRef() As String
            Get
                Return _MarketRef
            End Get
            Set(value As String)
                _MarketRef = value
            End Set
        End Property
        Private _Volume As Int32 = 0
        Public Property Volume() As Int32
            Get
                Return _Volume
            End Get
            Set(value As Int32)
                _Volume = value
            End Set
        End Property
        Private _Delta As String = ""
        Public Property Delta() As String
            Get
                Return _Delta
            End Get
            Set(value As String)
                _Delta = value
            End Set
        End Property
        Private _Price As System.Nullable(Of Price) = Nothing
        Public Property Price() As System.Nullable(Of Price)
            Get
                Return _Price
            End Get
            Set(value As System.Nullable(Of Price))
                _Price = value
            End Set
        End Property
        Private _Group As Int32 = 0
        Public Property Group() As Int32
            Get
                Return _Group
            End Get
            Set(value As Int32)
                _Group = value
            End Set
        End Property
        Public Sub New()
        End Sub
        Friend Sub New(psMarketID As String, piExpiryDate As Int32, piVolume As Int32, psMarketRef As String, psDelta As String,
                       poPrice As System.Nullable(Of Price), piGroup As Int32)
            MyBase.New()
            MarketID = psMarketID
            ExpiryDate = piExpiryDate
            Volume = piVolume
            MarketRef = psMarketRef
            Delta = psDelta
            Price = poPrice
            Group = piGroup
        End Sub

        ''' <summary>
        ''' Get delta volume instead of actual volume.  This is what the exchange uses, not actual leg volume
        ''' </summary>
        ''' <returns></returns>
        ''' <param name="piVolume">Volume of the strategy</param>
        ''' <remarks></remarks>
        Public Function GetLegDeltaVolume(piVolume As Int32) As Int32
            ' With no delta, the result is the plain product of the absolute volumes. Otherwise
            ' Delta is parsed with CDbl, which follows the current culture, and the product is
            ' rounded up by adding 0.99999 before Floor. Example: Delta 0.5 with leg Volume 3 and
            ' strategy volume 1 gives 1.5 + 0.99999, floored to 2; Delta 0.5 with Volume 2 gives
            ' exactly 1.
            If String.IsNullOrWhiteSpace(Delta) Then
                Return System.Math.Abs(Volume) * System.Math.Abs(piVolume)
            Else
                Return CInt(Math.Floor(CDbl(Delta) * System.Math.Abs(Volume) * System.Math.Abs(piVolume) + 0.99999))
            End If
        End Function

        ''' <summary>
        ''' Get delta volume for a buy/sell strategy volume instead of actual volume.  This is what the exchange uses, not actual leg volume
        ''' </summary>
        ''' <returns></returns>
        ''' <param name="piVolume">Volume of the strategy</param>
        ''' <remarks></remarks>
        Public Function GetLegDeltaVolume(piVolume As Int32, penBuySell As BuySell) As Int32
            Dim liVolume As Int32

            ' Magnitude is computed exactly as in the one-argument overload.
            If String.IsNullOrWhiteSpace(Delta) Then
                liVolume = System.Math.Abs(Volume) * System.Math.Abs(piVolume)
            Else
                liVolume = CInt(Math.Floor(CDbl(Delta) * System.Math.Abs(Volume) * System.Math.Abs(piVolume) + 0.99999))
            End If
            ' The result turns negative when the BuySell value and the leg Volume have opposite
            ' signs, giving a signed quantity for the requested side.
            If (CInt(penBuySell) * Volume) < 0 Then liVolume = -liVolume

            Return liVolume
        End Function
    End Class

    ''' <summary>
    ''' Holds legs in a dictionary keyed by index, so callers choose the indices and gaps are
    ''' possible; Validate checks for them. The list reports changes to its owning message and
    ''' caches the net volume.
    ''' </summary>
    Public Class LegList
        Implements IEnumerable(Of LegItem)

        ''' <summary>
        ''' Owning message, whose Changed and ClientChanged flags Add raises.
        ''' </summary>
        Private moParent As MsgMarketDetails
        Private moCol As New Dictionary(Of Int32, LegItem)
        Friend Sub New(poParent As MsgMarketDetails)
            MyBase.New()
            moParent = poParent
        End Sub
        ''' <summary>
        ''' Overload without an expiry date; it passes 0.
        ''' </summary>
        Public Sub Add(piIndex As Int32, psMarketID As String, piVolume As Int32, psMarketRef As String, psDelta As String, poPrice As System.Nullable(Of Price), piGroup As Int32)
            Add(piIndex, psMarketID, 0, piVolume, psMarketRef, psDelta, poPrice, piGroup)
        End Sub
        ''' <summary>
        ''' An identical leg is left in place with no flag raised. A difference in ID, expiry,
        ''' volume, delta, price or group replaces the item, raises both owner flags and drops the
        ''' net volume cache. A difference in MarketRef alone replaces the item and raises only
        ''' Changed, keeping the cache since volume is the same. A new index inserts the item and
        ''' raises both flags.
        ''' </summary>
        Public Sub Add(piIndex As Int32, psMarketID As String, piExpiryDate As Int32, piVolume As Int32, psMarketRef As String, psDelta As String, poPrice As System.Nullable(Of Price), piGroup As Int32)
            Dim loItem As LegItem = Nothing

            If moCol.TryGetValue(piIndex, loItem) Then
                If loItem.MarketID <> psMarketID OrElse
                            loItem.ExpiryDate <> piExpiryDate OrElse
                            loItem.Volume <> piVolume OrElse
                            loItem.Delta <> psDelta OrElse
                            Not loItem.Price.Equals(poPrice) OrElse
                            loItem.Group <> piGroup Then
                    moCol(piIndex) = New LegItem(psMarketID, piExpiryDate, piVolume, psMarketRef, psDelta, poPrice, piGroup)
                    moParent.Changed = True
                    moParent.ClientChanged = True
                    miNetLegVolume = Nothing
                ElseIf loItem.MarketRef <> psMarketRef Then
                    moCol(piIndex) = New LegItem(psMarketID, piExpiryDate, piVolume, psMarketRef, psDelta, poPrice, piGroup)
                    moParent.Changed = True
                End If
            Else
                moCol.Add(piIndex, New LegItem(psMarketID, piExpiryDate, piVolume, psMarketRef, psDelta, poPrice, piGroup))
                moParent.Changed = True
                moParent.ClientChanged = True
                miNetLegVolume = Nothing
            End If
        End Sub
        ''' <summary>
        ''' Returns Nothing for a missing index instead of throwing. The byte and XML writers rely
        ''' on this to emit placeholders.
        ''' </summary>
        Default Public ReadOnly Property Item(index As Int32) As LegItem
            Get
                Dim loItem As LegItem = Nothing
                moCol.TryGetValue(index, loItem)
                Return loItem
            End Get
        End Property
        Public ReadOnly Property Count() As Integer
            Get
                Return moCol.Count
            End Get
        End Property
        ''' <summary>
        ''' Walks indices upward from 0 to the first missing one. The keys are exactly 0 to Count-1
        ''' only if that index equals Count, and then the empty string is returned. Example: keys 0,
        ''' 1 and 3 stop at 2 with a count of 3, which gives a message; keys 0, 1 and 2 stop at 3,
        ''' equal to the count, which gives the empty string.
        ''' </summary>
        Public Function Validate() As String
            Dim liIndex As Int32 = 0
            Do
                Dim loItem As LegItem = Nothing
                If Not moCol.TryGetValue(liIndex, loItem) Then
                    If liIndex = moCol.Count Then
                        Return ""
                    Else
                        Return String.Format("Index {0} returned no item, Leg count: {1}", liIndex, moCol.Count)
                    End If
                End If
                liIndex += 1
            Loop
        End Function
        ''' <summary>
        ''' Cached net volume, where Nothing means stale. Add resets it when a leg is inserted or
        ''' replaced for a difference beyond MarketRef.
        ''' </summary>
        Private miNetLegVolume As Int32?
        ''' <summary>
        ''' Signed sum of the leg volumes, so legs of 1 and -1 net to 0. The result is cached until
        ''' Add resets it.
        ''' </summary>
        Public Function GetNetLegVolume() As Int32
            If miNetLegVolume Is Nothing Then
                Dim liResult As Int32 = 0
                For Each loLeg As LegItem In moCol.Values
                    liResult += loLeg.Volume
                Next
                miNetLegVolume = liResult
            End If
            Return CInt(miNetLegVolume)
        End Function
        ''' <summary>
        ''' Yields the dictionary's values in the dictionary's own enumeration order, which is not
        ''' sorted by key. JsonLegs builds its list from this order.
        ''' </summary>
        Public Function IEnumerable_GetEnumerator() As System.Collections.Generic.IEnumerator(Of LegItem) Implements System.Collections.Generic.IEnumerable(Of LegItem).GetEnumerator
            Return moCol.Values.GetEnumerator
        End Function
        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return IEnumerable_GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' Replaced by a new LegList in InitMessageData, the JsonLegs setter and ParseMessageBytes.
    ''' Other leg changes go through LegList.Add or direct LegItem assignment.
    ''' </summary>
    Private moLegs As LegList

End Class
