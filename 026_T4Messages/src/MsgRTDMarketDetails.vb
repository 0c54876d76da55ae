' Carries the full description of one market as an RTD market-details message: names, identifiers,
' dates, price grid and optional yield terms. The class writes the values to a flat binary record,
' reads them back from one, and renders them as XML. It is filled in one of four ways: left empty
' for the caller, parsed from bytes through the base constructor, given every value directly, or
' copied from a MsgRTDMarketDetails2. BuildMessageBytes and ParseMessageBytes walk the same field
' sequence listed under Message Versions, and the yield block is present only when YieldYears is
' above zero.
#Region "Usings"

Imports System.Text
Imports System.IO
Imports T4.Utils
#End Region

Public Class MsgRTDMarketDetails
    Inherits MsgMarketBase


    'Market Details Message.

#Region " Message Versions "

    'version 1:
    '-MarketID string
    '-ExchangeDescription string
    '-ContractDescription string
    '-MarketDescription string
    '-MarketShortDescription string
    '-Currency string
    '-ExchangeID string
    '-ContractID string
    '-ExpiryDate int
    '-LastTradingDate long (ticks)
    '-PriceCode string
    '-PointValue decimal
    '-OrderTypes int
    '-ContractType byte
    '-StrategyType byte
    '-RealDecimals int
    '-Enabled bool
    '-VTT string
    '-DisplayDecimals int
    '-ClearingDecimals int
    '-MinCabPrice Nullable(Of Price)
    '-StrikePrice Nullable(Of Price)
    '-Decimals 7 bit int
    '-MinPriceIncrement 7 bit price
    '-YieldYears byte
    'when YieldYears > 0:
    '-YieldParValue double
    '-YieldRate double
    '-YieldValueDenominator int
    '-YieldRedemption double
    '-YieldPaymentsPerYear double
    '-YieldBasis int

#End Region

#Region " Constants "

    ''' <summary>
    ''' Version stamped on messages built here. The byte constructor also passes it to the base next
    ''' to the version read from the wire. Any change to the field sequence has to be made in both
    ''' the builder and the parser at the same position.
    ''' </summary>
    Private Const mciMessageVersion As Short = 1
#End Region

#Region " Members "
    ''' <summary>
    ''' Backing fields for the read-only properties. MarketID and MarketIdent live in the base. Each
    ''' of these fields is set only by the constructors, InitMessageData, InitPriceDetails or
    ''' ParseMessageBytes.
    ''' </summary>
    Private msMarketDescription As String
    Private msExchangeDescription As String
    Private msContractDescription As String
    Private msMarketShortDescription As String
    Private msCurrency As String
    Private msExchangeID As String
    Private msContractID As String
    Private miExpiryDate As Integer
    Private mdLastTradingDate As Date
    Private msPriceCode As String
    ''' <summary>
    ''' Starts at -1 after InitMessageData, becomes 0 after InitPriceDetails, and otherwise holds
    ''' the supplied or parsed value.
    ''' </summary>
    Private miDecimals As Integer
    ''' <summary>
    ''' Paired with miDecimals: InitPriceDetails resets both together, and both travel through the
    ''' 7-bit helpers at the end of the fixed part.
    ''' </summary>
    Private moMinPriceIncrement As Price
    Private miOrderTypes As Integer
    Private menContractType As ContractType
    Private menStrategyType As StrategyType
    Private miRealDecimals As Integer
    Private mdPointValue As Decimal
    Private miDisplayDecimals As Integer
    Private miClearingDecimals As Integer
    Private mbEnabled As Boolean
    Private msVTT As String

    ''' <summary>
    ''' Kept as nullable and passed to WritePrice and from ReadPrice as is, so an absent price is
    ''' part of the record rather than a default value.
    ''' </summary>
    Private moMinCabPrice As Nullable(Of Price)
    Private moStrikePrice As Nullable(Of Price)

    ''' <summary>
    ''' Gates the six yield fields below. Only a value above zero puts them in the bytes and in the
    ''' XML; at zero or below they are neither written nor read.
    ''' </summary>
    Private miYieldYears As Integer
    Private mdblYieldParValue As Double
    Private mdblYieldRate As Double
    Private miYieldValueDenominator As Integer
    Private mdblYieldRedemption As Double
    Private mdblYieldPaymentsPerYear As Double
    Private miYieldBasis As Integer
#End Region

#Region " Constructors "

    'Instantiate an empty message, to be populated by the caller and then serialized.
    Public Sub New()
        ' Empty message stamped with this class's version, for a caller that fills it and then
        ' serializes it.
        MyBase.New(MessageType.RTDMarketDetails, MessageCategory.RTD, mciMessageVersion)
    End Sub

    'parse an RTD Market details message from the given bytes.
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        ' Hands the received version, this class's own version and the raw bytes to the base
        ' constructor. Field values come from ParseMessageBytes, not from this body.
        MyBase.New(MessageType.RTDMarketDetails, MessageCategory.RTD, piMessageVersion, mciMessageVersion, pbData, True, True)
    End Sub

    'Create an RTD MarketDetails message using the given values:
    Public Sub New(ByVal marketid As String, _
                   ByVal marketident As Integer, _
                   ByVal exchangedescription As String, _
                   ByVal contractdescription As String, _
                   ByVal marketdescription As String, _
                   ByVal marketshortdescription As String, _
                   ByVal currency As String, _
                   ByVal enabled As Boolean, _
                   ByVal exchangeid As String, _
                   ByVal contractid As String, _
                   ByVal expirydate As Integer, _
                   ByVal lasttradingdate As Date, _
                   ByVal pointvalue As Decimal, _
                   ByVal pricecode As String, _
                   ByVal ordertypes As Integer, _
                   ByVal contracttype As ContractType, _
                   ByVal strategytype As StrategyType, _
                   ByVal realdecimals As Integer, _
                   ByVal vtt As String, _
                   ByVal displaydecimals As Integer, _
                   ByVal clearingdecimals As Integer, _
                   ByVal mincabprice As Nullable(Of Price), _
                   ByVal strikeprice As Nullable(Of Price), _
                   ByVal decimals As Integer, _
                   ByVal minpriceincrement As Price, _
                   ByVal yieldyears As Integer, _
                   ByVal yieldparvalue As Double, _
                   ByVal yieldrate As Double, _
                   ByVal yieldvaluedenominator As Integer, _
                   ByVal yieldredemption As Double, _
                   ByVal yieldpaymentsperyear As Double, _
                   ByVal yieldbasis As Integer)
        ' Stores every argument, including the yield terms, whatever yieldyears is. With
        ' yieldyears at 0 those terms are neither serialized nor shown in XML, so after a byte
        ' round trip they come back as zero.
        MyBase.New(MessageType.RTDMarketDetails, MessageCategory.RTD, mciMessageVersion)
        msCurrency = currency
        miClearingDecimals = clearingdecimals
        msContractID = contractid
        menContractType = contracttype
        msExchangeDescription = exchangedescription
        msContractDescription = contractdescription
        msMarketDescription = marketdescription
        msMarketShortDescription = marketshortdescription
        mbEnabled = enabled
        miDisplayDecimals = displaydecimals
        msExchangeID = exchangeid
        miExpiryDate = expirydate
        mdLastTradingDate = lasttradingdate
        ' MarketID and MarketIdent are set through base properties rather than fields of this
        ' class.
        Me.MarketID = marketid
        Me.MarketIdent = marketident
        miOrderTypes = ordertypes
        miRealDecimals = realdecimals
        menStrategyType = strategytype
        msPriceCode = pricecode
        mdPointValue = pointvalue
        miDecimals = decimals
        moMinPriceIncrement = minpriceincrement
        msVTT = vtt
        moMinCabPrice = mincabprice
        moStrikePrice = strikeprice
        moMinPriceIncrement = minpriceincrement

        ' Yield terms are kept even when yieldyears is not positive; only the builder and the XML
        ' step consult the gate.
        miYieldYears = yieldyears
        miYieldBasis = yieldbasis
        mdblYieldParValue = yieldparvalue
        mdblYieldRate = yieldrate
        miYieldValueDenominator = yieldvaluedenominator
        mdblYieldRedemption = yieldredemption
        mdblYieldPaymentsPerYear = yieldpaymentsperyear

    End Sub

    Public Sub New(ByVal msg As MsgRTDMarketDetails2)
        ' Converts a MsgRTDMarketDetails2 into this message type, stamped with this class's
        ' version rather than the source's.
        MyBase.New(MessageType.RTDMarketDetails, MessageCategory.RTD, mciMessageVersion)

        ' A Nothing source raises no error: the message keeps only the state left by the base
        ' constructor.
        If Not msg Is Nothing Then
            With msg
                ' Copies every field across by matching property name, yield terms included, so
                ' nothing is lost before the YieldYears gate applies at serialization.
                msCurrency = .Currency
                miClearingDecimals = .ClearingDecimals
                msContractID = .ContractID
                menContractType = .ContractType
                msExchangeDescription = .ExchangeDescription
                msContractDescription = .ContractDescription
                msMarketDescription = .MarketDescription
                msMarketShortDescription = .MarketShortDescription
                mbEnabled = .Enabled
                miDisplayDecimals = .DisplayDecimals
                msExchangeID = .ExchangeID
                miExpiryDate = .ExpiryDate
                mdLastTradingDate = .LastTradingDate
                Me.MarketID = .MarketID
                Me.MarketIdent = .MarketIdent
                miOrderTypes = .OrderTypes
                miRealDecimals = .RealDecimals
                menStrategyType = .StrategyType
                msPriceCode = .PriceCode
                mdPointValue = .PointValue
                miDecimals = .Decimals
                moMinPriceIncrement = .MinPriceIncrement
                msVTT = .VTT
                moMinCabPrice = .MinCabPrice
                moStrikePrice = .StrikePrice
                moMinPriceIncrement = .MinPriceIncrement

                miYieldYears = .YieldYears
                miYieldBasis = .YieldBasis
                mdblYieldParValue = .YieldParValue
                mdblYieldRate = .YieldRate
                miYieldValueDenominator = .YieldValueDenominator
                mdblYieldRedemption = .YieldRedemption
                mdblYieldPaymentsPerYear = .YieldPaymentsPerYear
            End With
        End If
    End Sub

#End Region

#Region " Accessors "

    ''' <summary>
    ''' Resets the string fields to empty strings rather than Nothing, so a message built without
    ''' values still writes a zero-length entry for each. Enabled starts True and Decimals starts at
    ''' -1. Numeric, date, enum and Price fields not listed here keep their type defaults.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        msExchangeDescription = ""
        msContractDescription = ""
        msMarketDescription = ""
        msMarketShortDescription = ""
        msCurrency = ""
        msExchangeID = ""
        msContractID = ""
        msPriceCode = ""
        mbEnabled = True
        msVTT = ""
        miDecimals = -1
    End Sub

    ''' <summary>
    ''' Sets a default price grid of an increment of 1 with 0 decimals, overwriting both values
    ''' together. It is not called anywhere in this class, so callers decide when it applies.
    ''' </summary>
    Public Sub InitPriceDetails()
        moMinPriceIncrement = New Price(1D)
        miDecimals = 0
    End Sub

    ''' <summary>
    ''' Each property below is a plain getter over its backing field; DebuggerStepThrough makes the
    ''' debugger step over them.
    ''' </summary>
    Public ReadOnly Property ExchangeDescription() As String
        <DebuggerStepThrough()> _
        Get
            Return msExchangeDescription
        End Get
    End Property

    Public ReadOnly Property ContractDescription() As String
        <DebuggerStepThrough()> _
        Get
            Return msContractDescription
        End Get
    End Property

    Public ReadOnly Property MarketDescription() As String
        <DebuggerStepThrough()> _
        Get
            Return msMarketDescription
        End Get
    End Property

    Public ReadOnly Property MarketShortDescription() As String
        <DebuggerStepThrough()> _
        Get
            Return msMarketShortDescription
        End Get
    End Property

    Public ReadOnly Property Currency() As String
        <DebuggerStepThrough()> _
        Get
            Return msCurrency
        End Get
    End Property

    Public ReadOnly Property ExchangeID() As String
        <DebuggerStepThrough()> _
        Get
            Return msExchangeID
        End Get
    End Property

    Public ReadOnly Property ContractID() As String
        <DebuggerStepThrough()> _
        Get
            Return msContractID
        End Get
    End Property

    Public ReadOnly Property ExpiryDate() As Integer
        <DebuggerStepThrough()> _
        Get
            Return miExpiryDate
        End Get
    End Property

    ''' <summary>
    ''' Carried on the wire as a tick count. After parsing, its Kind is Unspecified because New
    ''' Date(Long) does not restore it.
    ''' </summary>
    Public ReadOnly Property LastTradingDate() As Date
        <DebuggerStepThrough()> _
        Get
            Return mdLastTradingDate
        End Get
    End Property

    Public ReadOnly Property PriceCode() As String
        <DebuggerStepThrough()> _
        Get
            Return msPriceCode
        End Get
    End Property

    Public ReadOnly Property OrderTypes() As Integer
        <DebuggerStepThrough()> _
        Get
            Return miOrderTypes
        End Get
    End Property

    ''' <summary>
    ''' Sent as a single byte in the binary form and as its integer value in the XML.
    ''' </summary>
    Public ReadOnly Property ContractType() As ContractType
        <DebuggerStepThrough()> _
        Get
            Return menContractType
        End Get
    End Property
    Public ReadOnly Property StrategyType() As StrategyType
        <DebuggerStepThrough()> _
        Get
            Return menStrategyType
        End Get
    End Property

    Public ReadOnly Property RealDecimals() As Integer
        <DebuggerStepThrough()> _
        Get
            Return miRealDecimals
        End Get
    End Property

    Public ReadOnly Property DisplayDecimals() As Integer
        <DebuggerStepThrough()> _
        Get
            Return miDisplayDecimals
        End Get
    End Property

    Public ReadOnly Property ClearingDecimals() As Integer
        <DebuggerStepThrough()> _
        Get
            Return miClearingDecimals
        End Get
    End Property

    Public ReadOnly Property Enabled() As Boolean
        <DebuggerStepThrough()> _
        Get
            Return mbEnabled
        End Get
    End Property

    Public ReadOnly Property VTT() As String
        <DebuggerStepThrough()> _
        Get
            Return msVTT
        End Get
    End Property
    Public ReadOnly Property MinCabPrice() As Nullable(Of Price)
        <DebuggerStepThrough()> _
        Get
            Return moMinCabPrice
        End Get
    End Property

    Public ReadOnly Property StrikePrice() As Nullable(Of Price)
        <DebuggerStepThrough()> _
        Get
            Return moStrikePrice
        End Get
    End Property

    ''' <summary>
    ''' Starts at -1 after InitMessageData, so a message that is never given price details can be
    ''' told apart from one set to 0 by InitPriceDetails.
    ''' </summary>
    Public ReadOnly Property Decimals() As Integer
        <DebuggerStepThrough()> _
        Get
            Return miDecimals
        End Get
    End Property

    Public ReadOnly Property MinPriceIncrement() As Price
        <DebuggerStepThrough()> _
        Get
            Return moMinPriceIncrement
        End Get
    End Property

    Public ReadOnly Property PointValue() As Decimal
        <DebuggerStepThrough()> _
        Get
            Return mdPointValue
        End Get
    End Property

    ''' <summary>
    ''' Any value above zero switches on the six yield properties that follow in both the byte and
    ''' XML forms. At zero, values parsed from bytes stay at whatever the instance already held.
    ''' </summary>
    Public ReadOnly Property YieldYears() As Integer
        <DebuggerStepThrough()> _
        Get
            Return miYieldYears
        End Get
    End Property

    Public ReadOnly Property YieldBasis() As Integer
        <DebuggerStepThrough()> _
        Get
            Return miYieldBasis
        End Get
    End Property


    Public ReadOnly Property YieldParValue() As Double
        <DebuggerStepThrough()> _
        Get
            Return mdblYieldParValue
        End Get
    End Property

    Public ReadOnly Property YieldRate() As Double
        <DebuggerStepThrough()> _
        Get
            Return mdblYieldRate
        End Get
    End Property

    Public ReadOnly Property YieldValueDenominator() As Integer
        <DebuggerStepThrough()> _
        Get
            Return miYieldValueDenominator
        End Get
    End Property

    Public ReadOnly Property YieldRedemption() As Double
        <DebuggerStepThrough()> _
        Get
            Return mdblYieldRedemption
        End Get
    End Property
    Public ReadOnly Property YieldPaymentsPerYear() As Double
        <DebuggerStepThrough()> _
        Get
            Return mdblYieldPaymentsPerYear
        End Get
    End Property
#End Region

#Region " Builders "
    'built a byte array representing this message:
    Protected Overrides Function BuildMessageBytes() As Byte()
        ' The BinaryWriter uses UTF-8 to match the reader in ParseMessageBytes, so strings decode
        ' with the encoding they were written in.
        Dim lMS As New MemoryStream
        Dim lBW As New BinaryWriter(lMS, Encoding.UTF8)

        Try

            ' The write order here must match ParseMessageBytes field for field, because the
            ' record has no tags or lengths between values. MarketIdent is not part of the byte
            ' layout.
            WriteShortString(lBW, Me.MarketID)
            WriteShortString(lBW, msExchangeDescription)
            WriteShortString(lBW, msContractDescription)
            WriteShortString(lBW, msMarketDescription)
            WriteShortString(lBW, msMarketShortDescription)
            WriteShortString(lBW, msCurrency)
            WriteShortString(lBW, msExchangeID)
            WriteShortString(lBW, msContractID)
            ' BinaryWriter writes fixed widths: 4 bytes for each Integer and 8 bytes for the Int64
            ' tick count of the date.
            lBW.Write(miExpiryDate)
            lBW.Write(mdLastTradingDate.Ticks)
            WriteShortString(lBW, msPriceCode)
            ' A Decimal takes 16 bytes through BinaryWriter.
            lBW.Write(mdPointValue)
            lBW.Write(miOrderTypes)
            ' Each enum is converted to Int32 and then written as one byte, matching the
            ' single-byte ReadInt calls in the parser.
            WriteInt(lBW, Convert.ToInt32(menContractType), IntSize.Byte)
            WriteInt(lBW, Convert.ToInt32(menStrategyType), IntSize.Byte)
            lBW.Write(miRealDecimals)
            WriteBoolean(lBW, mbEnabled)
            WriteShortString(lBW, msVTT)
            lBW.Write(miDisplayDecimals)
            lBW.Write(miClearingDecimals)

            WritePrice(lBW, moMinCabPrice)
            WritePrice(lBW, moStrikePrice)
            ' Decimals and MinPriceIncrement use the variable-length 7-bit helpers, unlike the
            ' fixed-width fields before them.
            Write7BitInt(lBW, miDecimals)
            Write7BitPrice(lBW, moMinPriceIncrement)

            ' YieldYears is one byte. With a value of 0 the record ends here. With a value of 5,
            ' that byte is followed by four Doubles and two Integers, 4 x 8 + 2 x 4 = 40 bytes,
            ' for 41 bytes from this point.
            WriteInt(lBW, miYieldYears, IntSize.Byte)
            If miYieldYears > 0 Then
                lBW.Write(mdblYieldParValue)
                lBW.Write(mdblYieldRate)
                lBW.Write(miYieldValueDenominator)
                lBW.Write(mdblYieldRedemption)
                lBW.Write(mdblYieldPaymentsPerYear)
                lBW.Write(miYieldBasis)
            End If
            Return lMS.ToArray

        Catch lEx As Exception
            ' Any write failure is rethrown with the message's XML rendering as the exception text
            ' and the original error as the inner exception, so the log shows the values that
            ' failed to serialize.
            Throw New Exception(ToXML, lEx)
        End Try

    End Function

#End Region

#Region " Parsers "

    'parse a message from the given bytes.
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        ' Nothing checks the length here. Data that ends early makes the BinaryReader throw
        ' EndOfStreamException, which is not caught in this method. Trailing bytes past the last
        ' field are ignored.
        Dim lMS As New MemoryStream(pbData)
        Dim lBR As New BinaryReader(lMS, Encoding.UTF8)

        ' Reads in exactly the order BuildMessageBytes writes, starting with MarketID, which is
        ' stored through the base property.
        Me.MarketID = ReadShortString(lBR)
        msExchangeDescription = ReadShortString(lBR)
        msContractDescription = ReadShortString(lBR)
        msMarketDescription = ReadShortString(lBR)
        msMarketShortDescription = ReadShortString(lBR)
        msCurrency = ReadShortString(lBR)
        msExchangeID = ReadShortString(lBR)
        msContractID = ReadShortString(lBR)
        miExpiryDate = lBR.ReadInt32
        ' Rebuilds the date from its tick count; the value round-trips, but its Kind comes back
        ' Unspecified.
        mdLastTradingDate = New Date(lBR.ReadInt64)
        msPriceCode = ReadShortString(lBR)
        mdPointValue = lBR.ReadDecimal
        miOrderTypes = lBR.ReadInt32
        ' The integer from ReadInt is assigned straight into the enum field, so a byte with no
        ' matching enum member is still stored.
        menContractType = ReadInt(lBR, IntSize.Byte)
        menStrategyType = ReadInt(lBR, IntSize.Byte)
        miRealDecimals = lBR.ReadInt32
        mbEnabled = ReadBoolean(lBR)
        msVTT = ReadShortString(lBR)
        miDisplayDecimals = lBR.ReadInt32
        miClearingDecimals = lBR.ReadInt32

        moMinCabPrice = ReadPrice(lBR)
        moStrikePrice = ReadPrice(lBR)
        miDecimals = Read7BitInt(lBR)
        moMinPriceIncrement = Read7BitPrice(lBR)
        ' Mirrors the builder's gate. When the byte is 0, the six yield fields are skipped and
        ' keep their existing values, which on a new instance are zero.
        miYieldYears = ReadInt(lBR, IntSize.Byte)
        If miYieldYears > 0 Then
            mdblYieldParValue = lBR.ReadDouble
            mdblYieldRate = lBR.ReadDouble
            miYieldValueDenominator = lBR.ReadInt32
            mdblYieldRedemption = lBR.ReadDouble
            mdblYieldPaymentsPerYear = lBR.ReadDouble
            miYieldBasis = lBR.ReadInt32
        End If

    End Sub

#End Region

#Region " XMLizers "

    'build an XML Node describing the contents of this message:
    Protected Overrides Function BuildMessageXML() As String
        ' Builds a one-element XML document for diagnostics. The values go in as attributes of a
        ' root element named after the message type.
        Dim lDoc As New System.Xml.XmlDocument
        Dim lRoot As System.Xml.XmlNode = lDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        lDoc.AppendChild(lRoot)

        Try
            XMLUtil.SaveAttribute(lRoot, "MarketID", Me.MarketID)
            ' MarketIdent appears in the XML even though it is not carried in the byte form.
            XMLUtil.SaveAttribute(lRoot, "MarketIdent", Me.MarketIdent)
            XMLUtil.SaveAttribute(lRoot, "ExchangeDescription", ExchangeDescription)
            XMLUtil.SaveAttribute(lRoot, "ContractDescription", ContractDescription)
            XMLUtil.SaveAttribute(lRoot, "MarketDescription", MarketDescription)
            XMLUtil.SaveAttribute(lRoot, "MarketShortDescription", MarketShortDescription)
            XMLUtil.SaveAttribute(lRoot, "Currency", Currency)
            XMLUtil.SaveAttribute(lRoot, "ExchangeID", ExchangeID)
            XMLUtil.SaveAttribute(lRoot, "ContractID", ContractID)
            XMLUtil.SaveAttribute(lRoot, "ExpiryDate", ExpiryDate)
            XMLUtil.SaveAttribute(lRoot, "LastTradingDate", LastTradingDate)
            XMLUtil.SaveAttribute(lRoot, "PriceCode", PriceCode)
            XMLUtil.SaveAttribute(lRoot, "PointValue", PointValue)
            XMLUtil.SaveAttribute(lRoot, "OrderTypes", OrderTypes)
            ' Enums are written as integers, the same values the binary form sends as single
            ' bytes.
            XMLUtil.SaveAttribute(lRoot, "ContractType", CInt(Me.ContractType))
            XMLUtil.SaveAttribute(lRoot, "StrategyType", CInt(Me.StrategyType))
            XMLUtil.SaveAttribute(lRoot, "RealDecimals", RealDecimals)
            XMLUtil.SaveAttribute(lRoot, "DisplayDecimals", DisplayDecimals)
            XMLUtil.SaveAttribute(lRoot, "ClearingDecimals", ClearingDecimals)
            XMLUtil.SaveAttribute(lRoot, "Enabled", Enabled)
            XMLUtil.SaveAttribute(lRoot, "VTT", VTT)

            XMLUtil.SaveAttribute(lRoot, "MinCabPrice", MinCabPrice)
            XMLUtil.SaveAttribute(lRoot, "StrikePrice", StrikePrice)
            XMLUtil.SaveAttribute(lRoot, "Decimals", Decimals)
            XMLUtil.SaveAttribute(lRoot, "MinPriceIncrement", MinPriceIncrement)
            ' Uses the same gate as the byte layout, so yield attributes, YieldYears included,
            ' appear only when YieldYears is above zero.
            If miYieldYears > 0 Then
                XMLUtil.SaveAttribute(lRoot, "YieldYears", YieldYears)
                XMLUtil.SaveAttribute(lRoot, "YieldParValue", YieldParValue)
                XMLUtil.SaveAttribute(lRoot, "YieldRate", YieldRate)
                XMLUtil.SaveAttribute(lRoot, "YieldValueDenominator", YieldValueDenominator)
                XMLUtil.SaveAttribute(lRoot, "YieldRedemption", YieldRedemption)
                XMLUtil.SaveAttribute(lRoot, "YieldPaymentsPerYear", YieldPaymentsPerYear)
                XMLUtil.SaveAttribute(lRoot, "YieldBasis", YieldBasis)
            End If
        Catch lEx As Exception
            ' A failure while saving attributes does not propagate. An Exception child element
            ' records the error text, and the attributes saved before the failure are kept, so
            ' partial XML is still returned.
            Dim lElement As System.Xml.XmlNode = lDoc.CreateNode(System.Xml.XmlNodeType.Element, "Exception", "")
            lRoot.AppendChild(lElement)
            XMLUtil.SaveAttribute(lElement, "Exception", lEx.ToString)
        End Try

        ' Returns only the root element's markup, without an XML declaration.
        Return lRoot.OuterXml
    End Function

#End Region

End Class
