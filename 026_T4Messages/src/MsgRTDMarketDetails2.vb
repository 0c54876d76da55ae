' Carries the static description of one market as an RTD message built on MsgMarketBase:
' descriptions, exchange and contract IDs, expiry, pricing precision, order types, enabled flag,
' optional cab and strike prices, and an optional block of yield parameters. An instance is filled
' in one of three ways: by the parameter constructor, by copying an MsgRTDMarketDetails, or by
' ParseMessageBytes from a byte array. After that every value is exposed through a read-only
' property. BuildMessageBytes and ParseMessageBytes share one fixed field order, and the yield
' block travels only when YieldYears is above zero, so the two methods must always be changed
' together. BuildMessageXML renders the same values as attributes, and that XML also becomes the
' message of any exception raised while building bytes.
Option Explicit On
Option Strict On
Imports System.Runtime.Serialization
Imports System.Xml

<DataContract>
Public Class MsgRTDMarketDetails2
    Inherits MsgMarketBase

    ''' <summary>
    ''' Version passed to the base class for every instance, both when building and as the expected
    ''' version when constructed from received bytes.
    ''' </summary>
    Private Const mciMessageVersion As Short = 1

    Private msMarketDescription As String
    Private msExchangeDescription As String
    Private msContractDescription As String
    Private msMarketShortDescription As String
    Private msCurrency As String
    Private msExchangeID As String
    Private msContractID As String
    Private miExpiryDate As Integer
    Private mdLastTradingDate As DateTime
    Private msPriceCode As String
    Private miDecimals As Integer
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
    ''' Nullable, so a market without a cab or strike price carries no value rather than a zero
    ''' price; both go through WritePrice/ReadPrice, which take the nullable form.
    ''' </summary>
    Private moMinCabPrice As Nullable(Of Price)
    Private moStrikePrice As Nullable(Of Price)

    'Yield
    Private miYieldYears As Integer
    Private mdblYieldParValue As Double
    Private mdblYieldRate As Double
    Private miYieldValueDenominator As Integer
    Private mdblYieldRedemption As Double
    Private mdblYieldPaymentsPerYear As Double
    Private miYieldBasis As Integer

    ''' <summary>
    ''' Empty message; field defaults are whatever InitMessageData assigns, and the yield fields
    ''' stay at their type defaults (zero).
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.RTDMarketDetails2, MessageCategory.RTD, mciMessageVersion)
    End Sub

    ''' <summary>
    ''' Rebuilds a received message: the caller's piMessageVersion and the data are handed to the
    ''' base constructor together with this class's own version.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.RTDMarketDetails2, MessageCategory.RTD, piMessageVersion, _
         mciMessageVersion, pbData, True, True)
    End Sub
    ''' <summary>
    ''' Assigns each argument straight to its field with no validation, so Nothing strings are
    ''' accepted here but make BuildMessageBytes fail later, because BinaryWriter.Write(String)
    ''' rejects Nothing.
    ''' </summary>
    Public Sub New(MarketID As String, _
                   MarketIdent As Integer, _
                    ExchangeDescription As String, _
                    ContractDescription As String, _
                    MarketDescription As String, _
                    MarketShortDescription As String, _
                    Currency As String, _
                    Enabled As Boolean, _
                    ExchangeID As String, _
                    ContractID As String, _
                    ExpiryDate As Integer, _
                    LastTradingDate As Date, _
                    PointValue As Decimal, _
                    PriceCode As String, _
                    OrderTypes As Integer, _
                    ContractType As ContractType, _
                    StrategyType As StrategyType, _
                    RealDecimals As Integer, _
                    VTT As String, _
                    DisplayDecimals As Integer, _
                    ClearingDecimals As Integer, _
                    MinCabPrice As Nullable(Of Price), _
                    StrikePrice As Nullable(Of Price), _
                    Decimals As Integer, _
                    MinPriceIncrement As Price, _
                    YieldYears As Integer, _
                    YieldParValue As Double, _
                    YieldRate As Double, _
                    YieldValueDenominator As Integer, _
                    YieldRedemption As Double, _
                    YieldPaymentsPerYear As Double, _
                    YieldBasis As Integer)
        MyBase.New(MessageType.RTDMarketDetails2, MessageCategory.RTD, mciMessageVersion)
        msCurrency = Currency
        miClearingDecimals = ClearingDecimals
        msContractID = contractid
        menContractType = ContractType
        msExchangeDescription = ExchangeDescription
        msContractDescription = ContractDescription
        msMarketDescription = MarketDescription
        msMarketShortDescription = MarketShortDescription
        mbEnabled = Enabled
        miDisplayDecimals = DisplayDecimals
        msExchangeID = ExchangeID
        miExpiryDate = ExpiryDate
        mdLastTradingDate = LastTradingDate

        ' MarketID and MarketIdent live in MsgMarketBase, so they are set through its members
        ' rather than through private fields of this class.
        Me.MarketID = MarketID
        Me.MarketIdent = MarketIdent
        miOrderTypes = OrderTypes
        miRealDecimals = RealDecimals
        menStrategyType = StrategyType
        msPriceCode = PriceCode
        mdPointValue = PointValue
        miDecimals = Decimals
        moMinPriceIncrement = MinPriceIncrement
        msVTT = VTT
        moMinCabPrice = MinCabPrice
        moStrikePrice = StrikePrice
        moMinPriceIncrement = MinPriceIncrement

        miYieldYears = YieldYears
        miYieldBasis = YieldBasis
        mdblYieldParValue = YieldParValue
        mdblYieldRate = YieldRate
        miYieldValueDenominator = YieldValueDenominator
        mdblYieldRedemption = YieldRedemption
        mdblYieldPaymentsPerYear = YieldPaymentsPerYear
    End Sub

    ''' <summary>
    ''' Converts the older MsgRTDMarketDetails into this message type by copying every value one for
    ''' one.
    ''' </summary>
    Public Sub New(msg As MsgRTDMarketDetails)
        MyBase.New(MessageType.RTDMarketDetails2, MessageCategory.RTD, mciMessageVersion)
        ' A Nothing source is tolerated: all copying is skipped and the instance keeps its initial
        ' values.
        If msg IsNot Nothing Then
            With msg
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

                MarketID = .MarketID
                MarketIdent = .MarketIdent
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

    ''' <summary>
    ''' Override hook that sets the defaults: empty strings for every text field so they can be
    ''' written without failing, and Enabled = True.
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
        ' Decimals starts at -1 until a constructor, ParseMessageBytes or InitPriceDetails
        ' replaces it.
        miDecimals = -1
    End Sub

    ''' <summary>
    ''' Sets a minimal price setup of zero Decimals and a minimum increment of Price(1), overwriting
    ''' whatever values were there before.
    ''' </summary>
    Public Sub InitPriceDetails()
        moMinPriceIncrement = New Price(1)
        miDecimals = 0
    End Sub

    <DataMember>
    Public ReadOnly Property ExchangeDescription() As String
        Get
            Return msExchangeDescription
        End Get
    End Property

    <DataMember>
    Public ReadOnly Property ContractDescription() As String
        Get
            Return msContractDescription
        End Get
    End Property

    <DataMember>
    Public ReadOnly Property MarketDescription() As String
        Get
            Return msMarketDescription
        End Get
    End Property
    <DataMember>
    Public ReadOnly Property MarketShortDescription() As String
        Get
            Return msMarketShortDescription
        End Get
    End Property

    <DataMember>
    Public ReadOnly Property Currency() As String
        Get
            Return msCurrency
        End Get
    End Property

    <DataMember>
    Public ReadOnly Property ExchangeID() As String
        Get
            Return msExchangeID
        End Get
    End Property

    <DataMember>
    Public ReadOnly Property ContractID() As String
        Get
            Return msContractID
        End Get
    End Property

    <DataMember>
    Public ReadOnly Property ExpiryDate() As Integer
        Get
            Return miExpiryDate
        End Get
    End Property

    <DataMember>
    Public ReadOnly Property LastTradingDate() As Date
        Get
            Return mdLastTradingDate
        End Get
    End Property
    <DataMember>
    Public ReadOnly Property PriceCode() As String
        Get
            Return msPriceCode
        End Get
    End Property
    <DataMember>
    Public ReadOnly Property OrderTypes() As Integer
        Get
            Return miOrderTypes
        End Get
    End Property
    <DataMember>
    Public ReadOnly Property ContractType() As ContractType
        Get
            Return menContractType
        End Get
    End Property
    <DataMember>
    Public ReadOnly Property StrategyType() As StrategyType
        Get
            Return menStrategyType
        End Get
    End Property
    <DataMember>
    Public ReadOnly Property RealDecimals() As Integer
        Get
            Return miRealDecimals
        End Get
    End Property
    <DataMember>
    Public ReadOnly Property DisplayDecimals() As Integer
        Get
            Return miDisplayDecimals
        End Get
    End Property
    <DataMember>
    Public ReadOnly Property ClearingDecimals() As Integer
        Get
            Return miClearingDecimals
        End Get
    End Property

    <DataMember>
    Public ReadOnly Property Enabled() As Boolean
        Get
            Return mbEnabled
        End Get
    End Property
    <DataMember>
    Public ReadOnly Property VTT() As String
        Get
            Return msVTT
        End Get
    End Property
    <DataMember>
    Public ReadOnly Property MinCabPrice() As Nullable(Of Price)
        Get
            Return moMinCabPrice
        End Get
    End Property
    <DataMember>
    Public ReadOnly Property StrikePrice() As Nullable(Of Price)
        Get
            Return moStrikePrice
        End Get
    End Property
    <DataMember>
    Public ReadOnly Property Decimals() As Integer
        Get
            Return miDecimals
        End Get
    End Property
    <DataMember>
    Public ReadOnly Property MinPriceIncrement() As Price
        Get
            Return moMinPriceIncrement
        End Get
    End Property
    <DataMember>
    Public ReadOnly Property PointValue() As Decimal
        Get
            Return mdPointValue
        End Get
    End Property
    <DataMember>
    Public ReadOnly Property YieldYears() As Integer
        Get
            Return miYieldYears
        End Get
    End Property
    <DataMember>
    Public ReadOnly Property YieldBasis() As Integer
        Get
            Return miYieldBasis
        End Get
    End Property
    <DataMember>
    Public ReadOnly Property YieldParValue() As Double
        Get
            Return mdblYieldParValue
        End Get
    End Property
    <DataMember>
    Public ReadOnly Property YieldRate() As Double
        Get
            Return mdblYieldRate
        End Get
    End Property
    <DataMember>
    Public ReadOnly Property YieldValueDenominator() As Integer
        Get
            Return miYieldValueDenominator
        End Get
    End Property
    <DataMember>
    Public ReadOnly Property YieldRedemption() As Double
        Get
            Return mdblYieldRedemption
        End Get
    End Property
    <DataMember>
    Public ReadOnly Property YieldPaymentsPerYear() As Double
        Get
            Return mdblYieldPaymentsPerYear
        End Get
    End Property

    ''' <summary>
    ''' Serialises the fields in a fixed order that ParseMessageBytes reads back step for step;
    ''' inserting, removing or reordering a write without the matching read misaligns every later
    ''' field.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim objStream As IO.MemoryStream
        Dim objWriter As IO.BinaryWriter
        Dim abData() As Byte

        objStream = New IO.MemoryStream
        ' UTF8 is the encoding of the length-prefixed strings; the reader in ParseMessageBytes
        ' must use the same encoding.
        objWriter = New IO.BinaryWriter(objStream, System.Text.Encoding.UTF8)
        Try

            ' Of the two base identifiers only MarketID is written; MarketIdent has no place in
            ' this binary layout.
            objWriter.Write(MarketID)
            objWriter.Write(msExchangeDescription)
            objWriter.Write(msContractDescription)
            objWriter.Write(msMarketDescription)
            objWriter.Write(msMarketShortDescription)
            objWriter.Write(msCurrency)
            objWriter.Write(msExchangeID)
            objWriter.Write(msContractID)
            objWriter.Write(miExpiryDate)
            ' Only the tick count is written, so the date comes back with the same instant but
            ' with DateTimeKind Unspecified.
            objWriter.Write(mdLastTradingDate.Ticks)
            objWriter.Write(msPriceCode)
            objWriter.Write(mdPointValue)
            objWriter.Write(miOrderTypes)
            ' Both enums are converted to Int32 and written with IntSize.Byte through WriteInt;
            ' ParseMessageBytes reads them with the same size and casts them back.
            WriteInt(objWriter, Convert.ToInt32(menContractType), IntSize.Byte)
            WriteInt(objWriter, Convert.ToInt32(menStrategyType), IntSize.Byte)
            objWriter.Write(miRealDecimals)
            WriteBoolean(objWriter, mbEnabled)
            objWriter.Write(msVTT)
            objWriter.Write(miDisplayDecimals)
            objWriter.Write(miClearingDecimals)
            ' Both nullable prices use the WritePrice form, while Decimals and MinPriceIncrement
            ' below use the 7-bit helpers; each pairs with the Read method of the same name.
            WritePrice(objWriter, moMinCabPrice)
            WritePrice(objWriter, moStrikePrice)
            Write7BitInt(objWriter, miDecimals)
            Write7BitPrice(objWriter, moMinPriceIncrement)
            ' YieldYears is written first and acts as the switch for the rest of the block. For
            ' example, a value of 0 ends the message right here. A value of 5 is followed by four
            ' doubles and two Int32 values, which is 4×8 + 2×4 = 40 more bytes.
            WriteInt(objWriter, miYieldYears, IntSize.Byte)
            If miYieldYears > 0 Then
                objWriter.Write(mdblYieldParValue)
                objWriter.Write(mdblYieldRate)
                objWriter.Write(miYieldValueDenominator)
                objWriter.Write(mdblYieldRedemption)
                objWriter.Write(mdblYieldPaymentsPerYear)
                objWriter.Write(miYieldBasis)
            End If

            ' The data is taken only after every write has succeeded, so a partly written message
            ' is never returned.
            abData = objStream.ToArray

        Catch ex As Exception
            ' Any write failure is rethrown with this message's XML as the text and the original
            ' exception as InnerException; this works because BuildMessageXML catches its own
            ' errors.
            Throw New Exception(ToXML, ex)
        End Try
        Return abData

    End Function

    ''' <summary>
    ''' Reads the fields back in exactly the order BuildMessageBytes wrote them, with matching
    ''' encoding and helper methods.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim objStream As IO.MemoryStream
        Dim objReader As IO.BinaryReader

        objStream = New IO.MemoryStream(pbData)
        objReader = New IO.BinaryReader(objStream, System.Text.Encoding.UTF8)

        MarketID = objReader.ReadString
        msExchangeDescription = objReader.ReadString
        msContractDescription = objReader.ReadString
        msMarketDescription = objReader.ReadString
        msMarketShortDescription = objReader.ReadString
        msCurrency = objReader.ReadString
        msExchangeID = objReader.ReadString
        msContractID = objReader.ReadString
        miExpiryDate = objReader.ReadInt32
        ' Rebuilds the date from the tick count written by BuildMessageBytes.
        mdLastTradingDate = New DateTime(objReader.ReadInt64)
        msPriceCode = objReader.ReadString
        mdPointValue = objReader.ReadDecimal
        miOrderTypes = objReader.ReadInt32
        ' The byte-sized value is cast to the enum without a range check, so a number the enum
        ' does not define is kept as it is.
        menContractType = CType(ReadInt(objReader, IntSize.Byte), ContractType)
        menStrategyType = CType(ReadInt(objReader, IntSize.Byte), StrategyType)
        miRealDecimals = objReader.ReadInt32
        mbEnabled = ReadBoolean(objReader)
        msVTT = objReader.ReadString
        miDisplayDecimals = objReader.ReadInt32
        miClearingDecimals = objReader.ReadInt32
        moMinCabPrice = ReadPrice(objReader)
        moStrikePrice = ReadPrice(objReader)
        miDecimals = Read7BitInt(objReader)
        moMinPriceIncrement = Read7BitPrice(objReader)
        ' Mirrors the writer's switch: with YieldYears of zero (or less) the six yield fields are
        ' not read and keep their previous values.
        miYieldYears = ReadInt(objReader, IntSize.Byte)
        If miYieldYears > 0 Then
            mdblYieldParValue = objReader.ReadDouble
            mdblYieldRate = objReader.ReadDouble
            miYieldValueDenominator = objReader.ReadInt32
            mdblYieldRedemption = objReader.ReadDouble
            mdblYieldPaymentsPerYear = objReader.ReadDouble
            miYieldBasis = objReader.ReadInt32
        End If

    End Sub

    ''' <summary>
    ''' Builds a single element named after the message type, with one attribute per field.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As System.Xml.XmlDocument
        Dim oRoot As XmlNode
        Dim oChild As XmlNode


        oDoc = New System.Xml.XmlDocument
        oRoot = oDoc.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString, "")
        oDoc.AppendChild(oRoot)
        Try
            XMLUtil.SaveAttribute(oRoot, "MarketID", MarketID)
            XMLUtil.SaveAttribute(oRoot, "MarketIdent", MarketIdent)
            XMLUtil.SaveAttribute(oRoot, "ExchangeDescription", ExchangeDescription)
            XMLUtil.SaveAttribute(oRoot, "ContractDescription", ContractDescription)
            XMLUtil.SaveAttribute(oRoot, "MarketDescription", MarketDescription)
            XMLUtil.SaveAttribute(oRoot, "MarketShortDescription", MarketShortDescription)
            XMLUtil.SaveAttribute(oRoot, "Currency", Currency)
            XMLUtil.SaveAttribute(oRoot, "ExchangeID", ExchangeID)
            XMLUtil.SaveAttribute(oRoot, "ContractID", ContractID)
            XMLUtil.SaveAttribute(oRoot, "ExpiryDate", ExpiryDate)
            XMLUtil.SaveAttribute(oRoot, "LastTradingDate", LastTradingDate)
            XMLUtil.SaveAttribute(oRoot, "PriceCode", PriceCode)
            XMLUtil.SaveAttribute(oRoot, "PointValue", PointValue)
            XMLUtil.SaveAttribute(oRoot, "OrderTypes", OrderTypes)
            ' The enums are stored as their integer values, which matches the numbers carried in
            ' the binary form.
            XMLUtil.SaveAttribute(oRoot, "ContractType", CInt(ContractType))
            XMLUtil.SaveAttribute(oRoot, "StrategyType", CInt(StrategyType))
            XMLUtil.SaveAttribute(oRoot, "RealDecimals", RealDecimals)
            XMLUtil.SaveAttribute(oRoot, "DisplayDecimals", DisplayDecimals)
            XMLUtil.SaveAttribute(oRoot, "ClearingDecimals", ClearingDecimals)
            XMLUtil.SaveAttribute(oRoot, "Enabled", Enabled)
            XMLUtil.SaveAttribute(oRoot, "VTT", VTT)
            XMLUtil.SaveAttribute(oRoot, "MinCabPrice", MinCabPrice)
            XMLUtil.SaveAttribute(oRoot, "StrikePrice", StrikePrice)
            XMLUtil.SaveAttribute(oRoot, "Decimals", Decimals)
            XMLUtil.SaveAttribute(oRoot, "MinPriceIncrement", MinPriceIncrement)
            ' The yield attributes follow the same rule as the binary form and appear only when
            ' YieldYears is above zero.
            If miYieldYears > 0 Then
                XMLUtil.SaveAttribute(oRoot, "YieldYears", YieldYears)
                XMLUtil.SaveAttribute(oRoot, "YieldParValue", YieldParValue)
                XMLUtil.SaveAttribute(oRoot, "YieldRate", YieldRate)
                XMLUtil.SaveAttribute(oRoot, "YieldValueDenominator", YieldValueDenominator)
                XMLUtil.SaveAttribute(oRoot, "YieldRedemption", YieldRedemption)
                XMLUtil.SaveAttribute(oRoot, "YieldPaymentsPerYear", YieldPaymentsPerYear)
                XMLUtil.SaveAttribute(oRoot, "YieldBasis", YieldBasis)
            End If
        Catch ex As Exception
            ' A failure while adding attributes is recorded as a child Exception element instead
            ' of being thrown, so the attributes saved so far are still returned.
            oChild = oDoc.CreateNode(XmlNodeType.Element, "Exception", "")
            oRoot.AppendChild(oChild)
            XMLUtil.SaveAttribute(oChild, "Exception", ex.ToString)
        End Try

        Return oRoot.OuterXml
    End Function

End Class
